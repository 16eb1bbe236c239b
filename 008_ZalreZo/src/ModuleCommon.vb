' Runs the periodic master pass of the tag runtime and holds much of the module's shared state.
' ProcessValuesMaster is a timer callback, and m_InProcessValuesMaster keeps two passes from
' overlapping. Every call does tag config, driver interface and tag property work. Every 11th call
' also handles startup checks, item adds, refreshes, the one-time runtime start and the queued
' parameter, CSV, JSON-tag and driver-interface requests. Every 101st call prunes stale web client
' nodes and pulls pending driver and tag additions from the UDI SDK. Work on client tag data is
' bracketed by handshakes: set a request flag, wait up to 10 seconds on one ManualResetEventSlim,
' do the work, then clear the flags and set a paired release event.
#Region " OPC Systems Imports "

Imports BrilaRel.Tags
Imports ZalreZo.OASHealthServiceViews

#End Region

Partial Module ModuleCommon

#Region " Private Variables "

    'Setup objects
    Friend m_OPCSystemsDatabase As New ClassOPCSystemsDatabase
    Friend m_OASFramework_45 As New ClassOASFramework_45

    'Declare variables
    Friend m_LastIndexInProcessValuesMaster As Integer
    Friend m_LastIndexInProcessValues As Integer
    Friend m_LastIndexInCheckChartPointsRefresh As Integer
    Friend m_LastIndexInGetTrendPointGroupNames As Integer
    Friend m_LastIndexInProcessValuesStep29 As Integer
    Friend m_LastIndexInProcessValuesStep23 As Integer
    Friend m_LastIndexInProcessValuesStep26 As Integer

    ''' <summary>
    ''' Finer progress marker inside the CSV import loop of ProcessValuesMaster. It is 0 before the
    ''' loop, 1 and then 2 before each import, 100 after the import, 101 after its result is stored,
    ''' and 102 after the loop.
    ''' </summary>
    Friend m_LastIndexInProcessValuesMasterStep39 As Integer

    ''' <summary>
    ''' Re-entry guard for ProcessValuesMaster. It is set near the start of a pass and cleared at
    ''' the end, or on the early exit after a failed demo check. While it is True, new timer ticks
    ''' return at once.
    ''' </summary>
    Friend m_InProcessValuesMaster As Boolean = False

    Private m_InProcessDataLoggingDeleteMaster As Boolean = False

    Friend m_ProcessAllClientRawValuesCount As Integer

    ''' <summary>
    ''' Pass counter for ProcessValuesMaster. It climbs by one per pass and drops back to 1 after
    ''' passing 10000, so it stays in the range 1 to 10001.
    ''' </summary>
    Friend m_ProcessValuesMasterCount As Integer

    Friend ProcessValuesDate As Date

    ''' <summary>
    ''' Flag for a pending host tag change. The 101-call block of ProcessValuesMaster clears it and
    ''' then calls HostTagChanged on the runtime driver interfaces.
    ''' </summary>
    Friend m_HostTagChanged As Boolean = False

    Friend DisableThreadReportingProcessAllClientRawValues As Boolean = False

#End Region

#Region " Public Variables "

    Friend m_OPCUAServer As ClassOPCUAServer
    Friend m_PrevAffinityMask As Long

    Friend StoreDataLogBufferToDiskSet As Boolean
    Friend StoreDataLogBufferPathSet As Boolean

    Friend ProcessCount As Integer
    Friend InstanceGUID As String

    Friend PreviousRouteNotLicensed As Boolean

    Friend DeleteLogTransactions As Boolean

    Friend m_LogUDITransactions As Boolean
    Friend DeleteLogUDITransactions As Boolean

    Friend m_LogRecipes As Boolean

    Friend HighestOPCClientHandleUsed As Integer

    Friend LastUsedRandomNumberFromLicenseFile As Integer
    Friend m_InSaveLicenseFile As Boolean

    'Buffering
    Friend MainDataBufferingIsActive As Boolean
    Friend DataBufferingIsActive_FromDBService As Boolean
    Friend DataBufferingIsActive_From45Service As Boolean
    Friend DataBufferingIsActive_FromLocalService As Boolean
    Friend InitialBufferTime_FromDBService As Date
    Friend InitialBufferTime_From45Service As Date
    Friend InitialBufferTime_FromLocalService As Date
    Friend LastBufferTime_FromDBService As Date
    Friend LastBufferTime_From45Service As Date
    Friend LastBufferTime_FromLocalService As Date

    'Alarm Buffering
    Friend MainAlarmBufferingIsActive As Boolean
    Friend AlarmBufferingIsActive_FromDBService As Boolean
    Friend AlarmBufferingIsActive_From45Service As Boolean
    Friend AlarmBufferingIsActive_FromLocalService As Boolean
    Friend InitialAlarmBufferTime_FromDBService As Date
    Friend InitialAlarmBufferTime_From45Service As Date
    Friend InitialAlarmBufferTime_FromLocalService As Date
    Friend LastAlarmBufferTime_FromDBService As Date
    Friend LastAlarmBufferTime_From45Service As Date
    Friend LastAlarmBufferTime_FromLocalService As Date

    ''' <summary>
    ''' Delegate signatures for value, timestamp and quality updates. The UDP variant carries the
    ''' OPC quality as a Short next to the Boolean quality. The calc variant also names the source
    ''' tag and whether the call comes from ProcessAllClientRawValues processing.
    ''' </summary>
    Delegate Sub DelegateAVGUpdate(ByVal CurrentUTCTime As Date)
    Delegate Sub DelegateCalcUpdate()
    Delegate Sub DelegateQualityUpdate(ByVal Quality As Boolean)
    Delegate Sub DelegateClientTagUpdateValues(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean)
    Delegate Sub DelegateUDPClientTagUpdateValues(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean, ByVal OPCQuality As Short)
    Delegate Sub DelegateCalcClientTagUpdateValues(ByVal SourceTag As String, ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean, ByVal SetAlarmText As Boolean, ByVal fromProcessAllClientRawValues As Boolean)
    Delegate Sub DelegateUpdateValueDisabled(ByVal Value As Object, ByVal CurrentTimeValue As Date, ByVal Quality As Boolean)
    Delegate Sub DelegateRefreshValues(ByVal AddForClients As Boolean, ByVal ClientRefreshOnly As Boolean, ByVal TrendRefreshOnly As Boolean, ByVal ParameterNameToRefresh As String)
    Delegate Sub DelegateCentralTimeUpdate(ByVal UTCTimeValue As Date)

    Delegate Sub DelegateUpdateFileValue(ByVal Value As Object, ByVal SourceFromFileType As ClassParameter.ParameterSourceType, ByVal TimeStamp As Date, ByVal PropertyName As String)
    Delegate Sub DelegateDBEventTagUpdate(ByVal TargetName As String, ByVal Value As Object, ByVal Quality As Boolean, ByVal TimeStamp As Date)

#Region " ProcessValuesMaster "

    ''' <summary>
    ''' Due time and period of -1 mean Timeout.Infinite, so the timer is created stopped and fires
    ''' only after its Change method gives it real values. Threading.Timer callbacks run on
    ''' thread-pool threads and can overlap, which is why ProcessValuesMaster checks
    ''' m_InProcessValuesMaster first.
    ''' </summary>
    Friend ProcessValuesTimer As New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf ProcessValuesMaster), Nothing, -1, -1)
    ''' <summary>
    ''' Gates tag processing (item adds, ProcessValues, event tags, refreshes, affinity) and the
    ''' one-time runtime start sequence in ProcessValuesMaster. While it is False, only the ungated
    ''' steps still run.
    ''' </summary>
    Friend m_EnableAllInProcessValuesMaster As Boolean = False

    Friend ProcessUTCTimeUpdateCount As Integer = 0
    Friend ProcessUTCTimeUpdateCountTarget As Integer = 10
    Friend LastStatisticsUpdate As Date = Date.UtcNow

    Friend m_LastDateTimeUpdateSecond As Integer = -1

    Friend ProcessTrendsCount As Integer = 0
    Friend ProcessTrendsCountTarget As Integer = 1

    Friend OPCUATagDataTypes As New Generic.Dictionary(Of String, Object)
    Friend OPCUATagDataTypesAsString As New Generic.Dictionary(Of String, Object)
    Friend OPCUAPropertyDataTypes As New Generic.Dictionary(Of String, Object)

    Friend NeedsChartPointsRefresh As Boolean = False

    Friend m_PrevSetProcessorAffinity As Boolean = False

    Friend m_colClientTagThreadInstanceGUIDs As New Generic.Dictionary(Of String, Object)
    Friend m_colHistoryAlarmInstanceGUIDs As New Generic.Dictionary(Of String, Object)

#End Region

#Region " ProcessAllClientRawValues "


#End Region

#Region " ProcessValuesMaster "

    ''' <summary>
    ''' Divider counters for ProcessValuesMaster. The first makes every 11th pass a
    ''' ProcessCheckAddItem pass. The second runs the heavier node-pruning and UDI block every 101st
    ''' pass.
    ''' </summary>
    Private m_ProcessValuesMasterSubCount As Integer = 0
    Private m_ProcessValuesMasterSub2Count As Integer = 0

    ''' <summary>
    ''' One timer tick of the master loop. The guard and pass counters come first, then the legacy
    ''' TCP error aging and the 101-pass maintenance block. The main Try then runs the per-pass
    ''' work, the gated tag processing, the one-time runtime start, and on every 11th pass the
    ''' drained request queues. ProcessValuesMasterStep and m_LastIndexInProcessValuesMaster record
    ''' progress so that the logged exceptions show where a pass failed.
    ''' </summary>
    Private Sub ProcessValuesMaster(ByVal state As Object)

        ' A tick that arrives while a pass is still running is dropped, not queued. The next tick
        ' starts normally.
        If m_InProcessValuesMaster = True Then
            Exit Sub
        End If

#If Not DEBUG Then
        ' Release builds catch and log everything here. DEBUG builds have no outer handler, so an
        ' exception thrown before the inner Try escapes the timer callback without reaching the
        ' flag reset at the end.
        Try
#End If

            ' Step marker read by the outer release-build handler. Each stage writes its number
            ' before it runs, so a logged "Step: 43" points at localProcessCSVImport.
            ProcessValuesMasterStep = 0

            m_InProcessValuesMaster = True

            ThreadCountProcessValuesMaster += 1

            ' Progress index included in the inner tag-processing exception message. It is reset
            ' to 0 at the start of each pass and ends at 1000 when the pass finishes.
            m_LastIndexInProcessValuesMaster = 0

            If m_ProcessValuesMasterCount > 10000 Then
                m_ProcessValuesMasterCount = 1
            Else
                m_ProcessValuesMasterCount += 1
            End If

            ' While the classic TCP error flag stays set, each pass counts up. After more than 600
            ' passes the error is logged as cleared and the flag is reset, so a stale error ages
            ' out without any new traffic.
            If OASNetwork.m_SystemErrorClassicTCPComm = True Then
                OASNetwork.m_SystemErrorClassicTCPResetCount += 1
                If OASNetwork.m_SystemErrorClassicTCPResetCount > (10 * 60) Then
                    OASNetwork.m_SystemErrorClassicTCPResetCount = 0
                    LogSystemError(0, False, "Network", "Classic TCP", "Legacy Client", 1, "Classic TCP communications is no longer received.", False, False, "")
                    OASNetwork.m_SystemErrorClassicTCPComm = False
                End If
                ' The disabled variant is cleared and logged on the first pass that sees it, with
                ' no counting.
                If OASNetwork.m_SystemErrorClassicTCPCommDisabled = True Then
                    OASNetwork.m_SystemErrorClassicTCPCommDisabled = False
                    LogSystemError(0, False, "Network", "Classic TCP", "Legacy Disabled", 1, "Classic TCP communications is no longer received.", False, False, "")
                End If
            End If

            ProcessValuesMasterStep = 1

            'Check for Sub updates
            Dim ProcessCheckAddItem As Boolean = False
            ' Example: the counter goes 1 to 10 without effect. On the 11th pass it reaches 11,
            ' sets ProcessCheckAddItem and returns to 0, so the 22nd, 33rd and later passes repeat
            ' this.
            m_ProcessValuesMasterSubCount += 1
            If m_ProcessValuesMasterSubCount > 10 Then
                'Adding items
                ProcessCheckAddItem = True
                'Zero count
                m_ProcessValuesMasterSubCount = 0
            End If

            m_ProcessValuesMasterSub2Count += 1
            ' The counter is reset only at the bottom of this block. If anything inside throws,
            ' the counter stays above 100 and the whole block runs again on the next pass.
            If m_ProcessValuesMasterSub2Count > 100 Then

                'Check Host tag change
                If m_HostTagChanged Then
                    m_HostTagChanged = False
                    ProcessValuesMasterStep = 2
                    m_DriverInterfacesRuntimeAll.HostTagChanged()
                End If

                ProcessValuesMasterStep = 3
                ' Holds the active-node dictionary for the whole scan so that node timestamps
                ' cannot change between the age check and the removal.
                SyncLock m_GetWebClientTagsActiveNodes
                    ' The map goes from node ID to last-seen time. A WebRESTRemoteTagTimeout of
                    ' zero or less turns pruning off. With the default of 300, a node last seen
                    ' 301 seconds ago is removed.
                    If m_GetWebClientTagsActiveNodes.Count > 0 AndAlso WebRESTRemoteTagTimeout > 0 Then

                        Dim NodesToRemove As New Generic.List(Of Object)
                        Dim NodeTime As Date
                        Dim CheckTime As Date = Date.UtcNow

                        ' Expired node IDs are collected first and removed afterwards, because
                        ' removing entries from a Dictionary while enumerating it throws.
                        For Each keyvalue As Generic.KeyValuePair(Of String, Object) In m_GetWebClientTagsActiveNodes
                            NodeTime = CDate(keyvalue.Value)
                            If (CheckTime - NodeTime).TotalSeconds > WebRESTRemoteTagTimeout Then
                                NodesToRemove.Add(keyvalue.Key)
                            End If
                        Next

                        If NodesToRemove.Count > 0 Then
                            ' The four locks are always nested in this order here: active nodes,
                            ' web client tags, user lists, previous tags. Any other code that
                            ' takes more than one of them in another order could deadlock with
                            ' this pass.
                            SyncLock WebClientTagsHashtable
                                SyncLock UserListForWebClientTagValues
                                    SyncLock m_GetWebClientTagsPreviousTags
                                        'Remove nodes and tag
                                        For Each NodeID As String In NodesToRemove

                                            'Remove node
                                            m_GetWebClientTagsActiveNodes.Remove(NodeID)

                                            'Remove client Tag
                                            For Each ClientTag As ClassClientTags In WebClientTagsHashtable.Values
                                                ClientTag.KillNode(NodeID)
                                            Next

                                            'Delete Previous Tags
                                            For Each previoustagspair As Generic.KeyValuePair(Of String, Object) In m_GetWebClientTagsPreviousTags

                                                If CStr(m_GetWebClientTagsPreviousTags(previoustagspair.Key)) = NodeID Then
                                                    For Each UserListForWebClientTagValue As Generic.Dictionary(Of String, Object) In UserListForWebClientTagValues.Values

                                                        If UserListForWebClientTagValue.ContainsKey(previoustagspair.Key) Then
                                                            UserListForWebClientTagValue.Remove(previoustagspair.Key)
                                                        End If

                                                    Next

                                                End If
                                            Next
                                        Next
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End If
                    End If
                End SyncLock

                'Scan for new defaults
                ProcessValuesMasterStep = 4
                ' The pending driver and tag additions are read before CheckForNewDefaults runs.
                ' The order of these calls is kept as shown.
                Dim AddDriverInfos() As ClassAddDriverInfo = OASUDI.m_UDIDriverSDK.GetAddDriverInfos()

                ProcessValuesMasterStep = 5
                Dim AddTagsInfos() As ClassAddTagsInfo = OASUDI.m_UDIDriverSDK.GetAddTagsInfos()

                ProcessValuesMasterStep = 6
                OASUDI.m_UDIDriverSDK.CheckForNewDefaults()

                'Add new drivers
                ProcessValuesMasterStep = 7
                If Not AddDriverInfos Is Nothing Then
                    ProcessValuesMasterStep = 8
                    For Each AddDriverInfo As ClassAddDriverInfo In AddDriverInfos

                        'Verify our user
                        Dim UserMessage As String = ""
                        ' Each request carries its own user name and encrypted password. If the
                        ' check fails, the request is dropped silently and UserMessage is not
                        ' used.
                        If OASUsers.ValidUserID(AddDriverInfo.UserName, AddDriverInfo.EncryptPassword, "SetDriverParameter", UserMessage, False) Then

                            ' Nested argument shape for the queued config call: an outer array of
                            ' {inner array, 2, driver name}, where the inner array is {False,
                            ' property names, property values, 3, True}. The queue consumer reads
                            ' it positionally, so the layout must not change.
                            Dim DriverParameters As Object() = New Object() {New Object() {False, AddDriverInfo.PropertyNames, AddDriverInfo.PropertyValues, 3, True}, 2, AddDriverInfo.DriverName}
                            ProcessValuesMasterStep = 9
                            ' The config queue is shared with other producers, so every Enqueue
                            ' happens under its lock.
                            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue
                                DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.Enqueue(New ClassNameAndObject("localSetDriverInterfacePropertiesNoReturn", DriverParameters, ""))
                            End SyncLock

                        End If
                    Next
                End If

                'Add new tags
                ProcessValuesMasterStep = 10
                If Not AddTagsInfos Is Nothing Then
                    ProcessValuesMasterStep = 11
                    For Each AddTagInfo As ClassAddTagsInfo In AddTagsInfos

                        'Verify our user
                        Dim UserMessage As String = ""
                        ' The tag path uses the same per-request user check as the driver path. A
                        ' valid request queues its whole tag array as one "localSetMultipleTags"
                        ' item.
                        If OASUsers.ValidUserID(AddTagInfo.UserName, AddTagInfo.EncryptPassword, "SetTagParameter", UserMessage, False) Then
                            ProcessValuesMasterStep = 12
                            SyncLock OASTags.m_TagConfigQueue
                                OASTags.m_TagConfigQueue.Enqueue(New ClassNameAndObject("localSetMultipleTags", AddTagInfo.ArrayOfTag, ""))
                            End SyncLock

                        End If
                    Next
                End If

                m_ProcessValuesMasterSub2Count = 0


            End If

            ' Main Try. Its handler logs the error and releases the add-tags-with-parameters
            ' handshake, so a failure in any later stage cannot leave that other side waiting.
            Try

                ProcessValuesMasterStep = 13
                ' These three stages run on every pass, whether or not
                ' m_EnableAllInProcessValuesMaster is set.
                ProcessTagConfigsSetValues()

                ProcessValuesMasterStep = 14
                ProcessDriverInterfaces()

                ProcessValuesMasterStep = 15
                ProcessTagGetTagProperties()

                ProcessValuesMasterStep = 16
                Dim MyUTCNow As Date = Date.UtcNow

                If ProcessCheckAddItem Then
                    ProcessValuesMasterStep = 17
                    ' Remoting and service start checks run only on every 11th pass, just before
                    ' the demo check that can end the pass.
                    ProcessRemotingAndServiceStartups()

                    m_LastIndexInProcessValuesMaster = 5
                    'Check for startup of Demo
                    If Not ProcessDemoCheckAndStartRuntime(MyUTCNow) Then
                        ' Exit Sub skips the guard reset at the end of the method, so the guard is
                        ' cleared here. Without this, every later tick would return at once. The
                        ' early exit also skips the queue draining and the runtime start for this
                        ' pass.
                        m_InProcessValuesMaster = False

                        ProcessValuesMasterStep = 18
                        Exit Sub
                    End If
                End If

                m_LastIndexInProcessValuesMaster = 11

                m_LastIndexInProcessValuesMaster = 12

                ProcessValuesMasterStep = 20

                m_LastIndexInProcessValuesMaster = 13

                ' Nested Try. A failure in tag processing is logged with its progress index, and
                ' the pass still goes on to the runtime start and the request queues below.
                Try
                    If m_EnableAllInProcessValuesMaster Then

                        m_LastIndexInProcessValuesMaster = 14
                        'Process tags
                        m_LastIndexInProcessValuesMaster = 15
                        ' Item adds run before ProcessValues, so tags added on a check pass take
                        ' part in value processing on that same pass.
                        If ProcessCheckAddItem Then
                            ProcessValuesMasterStep = 21
                            CheckToAddItems()
                        End If

                        m_LastIndexInProcessValuesMaster = 16
                        ProcessValuesMasterStep = 22
                        ' ProcessValues and ProcessEventTags run on every enabled pass. The chart,
                        ' client refresh, tags-to-refresh and affinity checks run only on every
                        ' 11th pass.
                        ProcessValues()

                        m_LastIndexInProcessValuesMaster = 17

                        ProcessValuesMasterStep = 23
                        ProcessEventTags(False)

                        m_LastIndexInProcessValuesMaster = 18
                        If ProcessCheckAddItem Then
                            ProcessValuesMasterStep = 24
                            ProcessCheckChartPointsRefresh()
                        End If

                        m_LastIndexInProcessValuesMaster = 19
                        If ProcessCheckAddItem Then
                            ProcessValuesMasterStep = 25
                            CheckForClientRefresh()
                        End If

                        m_LastIndexInProcessValuesMaster = 20
                        If ProcessCheckAddItem Then
                            ProcessValuesMasterStep = 26
                            ProcessTagsToRefresh()
                        End If

                        If ProcessCheckAddItem Then
                            ProcessValuesMasterStep = 27
                            CheckToUpdateProcessAffinity()
                        End If


                    End If

                    m_LastIndexInProcessValuesMaster = 35

                Catch ex As Exception
                    If m_LogErrors = True Then
                        LogError("ProcessValuesMaster Exception: ErrorIndex: " & m_LastIndexInProcessValuesMaster.ToString & " Exception: " & ex.Message)
                    End If
                End Try

                ' Runtime start sequence. It is evaluated only on enabled 11th passes.
                If m_EnableAllInProcessValuesMaster Then

                    ProcessValuesMasterStep = 30

                    If ProcessCheckAddItem Then

                        ProcessValuesMasterStep = 31

                        m_LastIndexInProcessValuesMaster = 36
                        ' Within this method the count rises by one per check pass and stops
                        ' growing at StartDelayTarget plus 10. So the equality test below is true
                        ' on at most one pass, and the start sequence runs once.
                        If StartDelayCount < StartDelayTarget + 10 Then
                            StartDelayCount += 1
                        End If

                        ' Example: if the count starts at 0 and StartDelayTarget is 3, the
                        ' sequence fires on the third check pass, which is the 33rd call of
                        ' ProcessValuesMaster.
                        If StartDelayCount = StartDelayTarget Then

                            ProcessValuesMasterStep = 32
                            'Allow logging to start
                            Try

                                ' Switches the logging, routing, alarm, notification and recipe
                                ' subsystems to the current runtime state. Any exception here is
                                ' swallowed so that the client refresh still happens.
                                DBs.OPCSystemsRuntimeActive = m_InRuntime
                                DataRoutes.OPCSystemsRuntimeActive = m_InRuntime
                                AlarmDBs.OPCSystemsRuntimeActive = m_InRuntime
                                AlarmNotifications.OPCSystemsRuntimeActive = m_InRuntime

                                Recipes.OPCSystemsRuntimeActive = m_InRuntime

                            Catch
                            End Try

                            Try
                                'Start processing AllClientRawValues
                                Dim colValues As New Generic.List(Of String)

                                ProcessValuesMasterStep = 33
                                ' Handshake: raise the request flag, then wait up to 10 seconds
                                ' for the other side to set m_Ev_PVMSRSet. If the wait times out,
                                ' it returns False and the code goes on anyway. Reset re-arms the
                                ' event for the next request.
                                ProcessValuesMasterStartRuntimeRequestForProcessAllClientRawValues = True
                                m_Ev_PVMSRSet.Wait(10000)
                                m_Ev_PVMSRSet.Reset()
                                ProcessValuesMasterStep = 34
                                ' The source tag paths are copied under the dictionary lock. The
                                ' refresh below then works on this array, not the live collection.
                                SyncLock colTagClientValues
                                    For Each tagclientvalue As ClassTagClientValue In colTagClientValues.Values

                                        colValues.Add(tagclientvalue.SourceTagPath)
                                    Next
                                End SyncLock

                                ' The request and OK flags are cleared and m_Ev_PVMSRClr is set
                                ' before the long refresh call, so the other side resumes without
                                ' waiting for it.
                                ProcessValuesMasterStartRuntimeRequestForProcessAllClientRawValues = False
                                ProcessValuesMasterStep = 35
                                OKToProcessValuesMasterStartRuntimeForProcessAllClientRawValues = False
                                OKToProcessValuesMasterStartRuntimeForProcessAllClientRawValues = False
                                m_Ev_PVMSRClr.Set()
                                AllClientTags.RefreshAllClientTagData(colValues.ToArray(), True)

                            Catch

                                ' On any failure the same flags are cleared and the release event
                                ' is set, so the other side is never left blocked after it has
                                ' acknowledged a request.
                                ProcessValuesMasterStartRuntimeRequestForProcessAllClientRawValues = False
                                OKToProcessValuesMasterStartRuntimeForProcessAllClientRawValues = False
                                OKToProcessValuesMasterStartRuntimeForProcessAllClientRawValues = False
                                m_Ev_PVMSRClr.Set()

                            End Try
                            ProcessValuesMasterStep = 36
                            ' RefreshAllValues, then RuntimeStarted, then the AE server list
                            ' update. The flag is raised only after the client data refresh and
                            ' the full value refresh have been issued.
                            RefreshAllValues()

                            RuntimeStarted = True

                            ProcessValuesMasterStep = 37
                            UpdateAEOPCServerListToSend()

                        End If

                        m_LastIndexInProcessValuesMaster = 37
                    End If
                End If


                ' Everything from here to the driver-interface step runs only on every 11th pass.
                ' Queued requests can therefore wait up to 11 ticks.
                If ProcessCheckAddItem Then

                    'Process tag parameters from values tags
                    If m_SetTagParameterFromTagParameterConfigQueue.Count > 0 Then

                        ProcessValuesMasterStep = 38

                        Try

                            Dim arrTagConfig() As ClassTagSinglePropertyConfig
                            ' The queue is copied and cleared in one lock. Items added after the
                            ' copy stay queued for a later check pass, and none are processed
                            ' twice.
                            SyncLock m_SetTagParameterFromTagParameterConfigQueue
                                ReDim arrTagConfig(m_SetTagParameterFromTagParameterConfigQueue.Count - 1)
                                m_SetTagParameterFromTagParameterConfigQueue.CopyTo(arrTagConfig, 0)
                                m_SetTagParameterFromTagParameterConfigQueue.Clear()
                            End SyncLock

                            Dim Dict_ReferenceGroupTagAndParameters As New Generic.Dictionary(Of String, Object)

                            For Each TagConfig As ClassTagSinglePropertyConfig In arrTagConfig

                                Dim tagparamkey As String
                                ' The grouping key is the reference group followed by the tag
                                ' name. All configs for one tag and group collapse into a single
                                ' ClassTagReferenceAndList.
                                tagparamkey = TagConfig.ReferenceGroup & TagConfig.TagName

                                Dim dic_Settings As ClassTagReferenceAndList
                                If Dict_ReferenceGroupTagAndParameters.ContainsKey(tagparamkey) Then
                                    dic_Settings = CType(Dict_ReferenceGroupTagAndParameters(tagparamkey), ClassTagReferenceAndList)
                                Else
                                    dic_Settings = New ClassTagReferenceAndList(TagConfig.TagName, TagConfig.ReferenceGroup)
                                    Dict_ReferenceGroupTagAndParameters.Add(tagparamkey, dic_Settings)
                                End If

                                Dim dic_ParameterWithProperties As Generic.Dictionary(Of String, Object)
                                If dic_Settings.ValuesList.ContainsKey(TagConfig.Parameter) Then
                                    dic_ParameterWithProperties = dic_Settings.ValuesList.Item(TagConfig.Parameter)
                                Else
                                    dic_ParameterWithProperties = New Generic.Dictionary(Of String, Object)
                                    dic_Settings.ValuesList.Add(TagConfig.Parameter, dic_ParameterWithProperties)
                                End If

                                ' Nesting runs tag, then parameter, then parameter type, then
                                ' value, and the last value wins. Example: two configs for the
                                ' same tag, parameter "Value" and the same type, with values 1
                                ' then 2, send only 2.
                                If dic_ParameterWithProperties.ContainsKey(TagConfig.ParameterType) Then
                                    dic_ParameterWithProperties.Item(TagConfig.ParameterType) = TagConfig.Value
                                Else
                                    dic_ParameterWithProperties.Add(TagConfig.ParameterType, TagConfig.Value)
                                End If


                            Next

                            Dim Arr_TagMultipleParam As New Generic.List(Of Object)

                            For Each Dict_ReferenceGroupAndParameter As ClassTagReferenceAndList In Dict_ReferenceGroupTagAndParameters.Values
                                ' Each grouped tag is flattened into one array entry per
                                ' parameter. Each entry holds parallel arrays of property-type
                                ' names and values built in the same enumeration, so their indexes
                                ' match.
                                Dim arrParameterWithProperties(Dict_ReferenceGroupAndParameter.ValuesList.Count - 1) As ClassParameterWithPropertiesAndValues

                                Dim IndexParamProp As Integer
                                IndexParamProp = 0

                                For Each keyvalue As Generic.KeyValuePair(Of String, Object) In Dict_ReferenceGroupAndParameter.ValuesList
                                    Dim IndexOfProperty As Integer
                                    IndexOfProperty = 0

                                    Dim dic_ParameterWithProperties As Generic.Dictionary(Of String, Object)
                                    dic_ParameterWithProperties = CType(keyvalue.Value, Generic.Dictionary(Of String, Object))
                                    Dim arrSingleParameterWithProperties(dic_ParameterWithProperties.Count - 1) As String
                                    Dim arrCorrespondingValues(dic_ParameterWithProperties.Count - 1) As Object
                                    For Each PandV As Generic.KeyValuePair(Of String, Object) In dic_ParameterWithProperties
                                        arrSingleParameterWithProperties(IndexOfProperty) = PandV.Key
                                        arrCorrespondingValues(IndexOfProperty) = PandV.Value
                                        IndexOfProperty += 1
                                    Next
                                    arrParameterWithProperties(IndexParamProp) = New ClassParameterWithPropertiesAndValues(keyvalue.Key, arrSingleParameterWithProperties, arrCorrespondingValues)
                                    IndexParamProp += 1
                                Next
                                Arr_TagMultipleParam.Add(New ClassTagReferenceWithPropertiesAndArrays(Dict_ReferenceGroupAndParameter.TagName, Dict_ReferenceGroupAndParameter.ReferenceGroup, arrParameterWithProperties))
                            Next

                            ProcessValuesMasterStep = 39
                            ' Handshake with the client-tags side before parameters are written.
                            ' It uses the same pattern as the runtime start: request flag, a wait
                            ' of up to 10 seconds, then Reset.
                            OASClientTags.SetTagFromSingleRequestForProcessAllClientRawValues = True
                            OASClientTags.m_Ev_SetTagAllSet.Wait(10000)
                            OASClientTags.m_Ev_SetTagAllSet.Reset()

                            Dim UpdateTime As Date
                            ' A single timestamp is taken for the whole batch. TimeStampIsUTC
                            ' picks UTC or local time, so every tag in the batch gets the same
                            ' update time.
                            If TimeStampIsUTC Then
                                UpdateTime = Date.UtcNow
                            Else
                                UpdateTime = Date.Now
                            End If

                            ProcessValuesMasterStep = 41

                            For Each ReferenceGroupAndParameter As ClassTagReferenceWithPropertiesAndArrays In Arr_TagMultipleParam
                                ' Each grouped tag is applied separately. A throw on one tag skips
                                ' the rest of the batch, and those configs are not re-queued
                                ' because the queue was already cleared.
                                localSetTag_Parameter_ValuesProcessVersion2(ReferenceGroupAndParameter.TagName, ReferenceGroupAndParameter.ReferenceGroup, ReferenceGroupAndParameter.ParameterWithPropertiesAndValues, 1, False, UpdateTime)
                            Next

                        Catch exp As Exception
                            If m_LogErrors = True Then
                                LogError("ModuleCommon: ProcessValuesMaster: Set Tag Parameter Exception: " & exp.Message)
                            End If
                        End Try

                        ' The release runs after the Try, not inside it, so the client-tags side
                        ' is freed on success and on failure alike.
                        OASClientTags.SetTagFromSingleRequestForProcessAllClientRawValues = False
                        OASClientTags.OKToSetTagFromSingleForProcessAllClientRawValues = False
                        OASClientTags.OKToSetTagFromSingleForProcessAllClientRawValues = False
                        OASClientTags.m_Ev_SetTagAllClr.Set()

                    End If

                    'Import CSV
                    Dim arrCSVImportCommand(-1) As ClassCSVImport
                    ' An empty array stands in for "no imports", so the loop below never sees
                    ' Nothing.
                    Dim CSVImportQueueCount As Integer
                    CSVImportQueueCount = 0

                    SyncLock m_CSVImportTagsQueue
                        CSVImportQueueCount = m_CSVImportTagsQueue.Count
                        If CSVImportQueueCount > 0 Then
                            ReDim arrCSVImportCommand(CSVImportQueueCount - 1)
                            m_CSVImportTagsQueue.CopyTo(arrCSVImportCommand, 0)
                            m_CSVImportTagsQueue.Clear()
                        End If
                    End SyncLock

                    m_LastIndexInProcessValuesMaster = 38

                    If CSVImportQueueCount > 0 Then

                        ProcessValuesMasterStep = 42

                        m_LastIndexInProcessValuesMaster = 39


                        m_LastIndexInProcessValuesMasterStep39 = 0
                        For Each CSVImportCommand As ClassCSVImport In arrCSVImportCommand
                            m_LastIndexInProcessValuesMasterStep39 = 1
                            Dim ReturnValue() As String


                            m_LastIndexInProcessValuesMasterStep39 = 2

                            ProcessValuesMasterStep = 43
                            ' Each queued import is replayed with the credentials, strings and
                            ' options captured when it was queued.
                            ReturnValue = localProcessCSVImport(CSVImportCommand.SecUserName, CSVImportCommand.SecPasswordEncrypted, CSVImportCommand.CSVStrings, CSVImportCommand.Values, CSVImportCommand.SetWithValues, CSVImportCommand.FromRESTAPI, CSVImportCommand.localMasterOverride, CSVImportCommand.GUIDString)

                            m_LastIndexInProcessValuesMasterStep39 = 100

                            ' Results are stored by the command's UniqueGUID. If that GUID already
                            ' has a result, the earlier result is kept and the new one is
                            ' discarded.
                            SyncLock m_CSVImportTagsResultsHashtable
                                If Not m_CSVImportTagsResultsHashtable.ContainsKey(CSVImportCommand.UniqueGUID) Then
                                    m_CSVImportTagsResultsHashtable.Add(CSVImportCommand.UniqueGUID, ReturnValue)
                                End If
                            End SyncLock


                            m_LastIndexInProcessValuesMasterStep39 = 101

                        Next
                        m_LastIndexInProcessValuesMasterStep39 = 102

                    End If

                    m_LastIndexInProcessValuesMaster = 40

                    Dim arr_AddJSONTag(-1) As ClassObjectArrayWithGUID
                    Dim CSVImportQueueCount_AddJSONTags As Integer
                    CSVImportQueueCount_AddJSONTags = 0


                    ProcessValuesMasterStep = 44
                    ' JSON add-tag requests are drained the same way as CSV imports: copy and
                    ' clear under the queue lock, then process outside it.
                    SyncLock m_AddTagsAndParametersQueue
                        CSVImportQueueCount_AddJSONTags = m_AddTagsAndParametersQueue.Count
                        If CSVImportQueueCount_AddJSONTags > 0 Then
                            ReDim arr_AddJSONTag(CSVImportQueueCount_AddJSONTags - 1)
                            m_AddTagsAndParametersQueue.CopyTo(arr_AddJSONTag, 0)
                            m_AddTagsAndParametersQueue.Clear()
                        End If
                    End SyncLock

                    m_LastIndexInProcessValuesMaster = 41

                    If CSVImportQueueCount_AddJSONTags > 0 Then
                        ProcessValuesMasterStep = 45

                        ' Handshake for adding tags with parameters. Its release is at the end of
                        ' this block and again in the main catch.
                        OASClientTags.AddTagWithParametersProcessAllClientRawValues = True
                        OASClientTags.m_Ev_AddTWPAllSet.Wait(10000)
                        OASClientTags.m_Ev_AddTWPAllSet.Reset()

                        For Each CSVImportCommand As ClassObjectArrayWithGUID In arr_AddJSONTag
                            Dim ReturnValue() As String


                            ProcessValuesMasterStep = 47
                            ReturnValue = localProcessAddTagsWithParameters(CSVImportCommand.ArrayOfValues)

                            SyncLock m_AddTagsAndParametersResultsHashtable
                                If Not m_AddTagsAndParametersResultsHashtable.ContainsKey(CSVImportCommand.UniqueGUID) Then
                                    m_AddTagsAndParametersResultsHashtable.Add(CSVImportCommand.UniqueGUID, ReturnValue)
                                End If
                            End SyncLock

                        Next

                        ' The add-tags release happens only when the loop completes. If
                        ' localProcessAddTagsWithParameters throws, the main catch releases it
                        ' instead.
                        AddTagWithParametersProcessAllClientRawValues = False
                        OKToAddTagWithParametersForProcessAllClientRawValues = False
                        m_Ev_AddTWPAllClr.Set()

                    End If
                    ' The pending-save flag is cleared even when
                    ' SaveTagConfigurationOnWriteToValues is False. In that case the save is
                    ' dropped, not deferred.
                    If NeedSaveTagFile Then
                        NeedSaveTagFile = False
                        If SaveTagConfigurationOnWriteToValues Then
                            ProcessValuesMasterStep = 48
                            localSaveConfiguration(m_TagConfigurationFilePath, False, False, True)
                        End If
                    End If

                    ProcessValuesMasterStep = 49
                    'Add driver interface items
                    'Processing remove and add of driverinterface tags to their Drivers


                    Dim TagEnableDisableArray(-1) As ClassTagEnableDisable

                    ' Copies the pending driver-interface tag changes and empties the map. Only
                    ' one change per key exists at a time, so a later request for the same key
                    ' replaces an earlier one that was not yet processed.
                    SyncLock DriverInterfaceTagsToAdd_Hashtable
                        If DriverInterfaceTagsToAdd_Hashtable.Count > 0 Then
                            ReDim TagEnableDisableArray(DriverInterfaceTagsToAdd_Hashtable.Count - 1)
                            DriverInterfaceTagsToAdd_Hashtable.Values.CopyTo(TagEnableDisableArray, 0)
                            DriverInterfaceTagsToAdd_Hashtable.Clear()
                        End If
                    End SyncLock


                    Dim TagsToRemove As New Generic.List(Of String)
                    Dim TagsToAdd As New Generic.List(Of Object)


                    If TagEnableDisableArray.Length > 0 Then
                        For Each TagEnableDisable As ClassTagEnableDisable In TagEnableDisableArray
                            If TagEnableDisable.Enable Then
                                'add
                                TagsToAdd.Add(TagEnableDisable.TagToAddGroupParam)
                            Else
                                'remove
                                TagsToRemove.Add(TagEnableDisable.TagToRemove)
                            End If
                        Next
                    End If

                    ' Removals are sent before additions, so a tag that is both removed and added
                    ' in one batch ends up added.
                    If TagsToRemove.Count > 0 Then
                        If m_LogTransactionsDriverInterface Then
                            LogTransaction("ModuleCommon: ProcessVauesMaster: Removing Driver Interface Tags")
                        End If

                        ProcessValuesMasterStep = 50
                        RemoveDriverInterfaceTags(TagsToRemove.ToArray)

                    End If

                    If TagsToAdd.Count > 0 Then
                        Dim TagNames As New Generic.List(Of String)
                        Dim ReferenceGroups As New Generic.List(Of String)
                        Dim Parameters As New Generic.List(Of String)

                        ' The three lists are filled in step, so index i of the names, groups and
                        ' parameters describes the same tag.
                        For Each TagsToAddInfo As ClassTagReferenceGroupAndParameter In TagsToAdd
                            TagNames.Add(TagsToAddInfo.TagName)
                            ReferenceGroups.Add(TagsToAddInfo.ReferenceGroup)
                            Parameters.Add(TagsToAddInfo.Parameter)
                        Next

                        If m_LogTransactionsDriverInterface Then
                            LogTransaction("ModuleCommon: ProcessVauesMaster: Adding Driver Interface Tags")
                        End If

                        ProcessValuesMasterStep = 51
                        AddDriverInterfaceTags(TagNames.ToArray, ReferenceGroups.ToArray, Parameters.ToArray, False, "", False)

                    End If

                End If

                m_LastIndexInProcessValuesMaster = 42

            Catch ex As Exception

                ' Releases the add-tags-with-parameters handshake if the failure happened after it
                ' was raised. The flags and the event are reset even when no request was raised.
                AddTagWithParametersProcessAllClientRawValues = False
                OKToAddTagWithParametersForProcessAllClientRawValues = False
                OKToAddTagWithParametersForProcessAllClientRawValues = False
                m_Ev_AddTWPAllClr.Set()

                If m_LogErrors = True Then
                    LogError("ModuleCommon: ProcessValuesMaster: Main Exception: " & ex.Message)
                End If
            End Try

#If Not DEBUG Then
        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ModuleCommon: ProcessValuesMaster: Outer Exception: Step: " & ProcessValuesMasterStep.ToString & " Exception: " & ex.Message)
            End If
        End Try
#End If

        ' Final markers: step 52 and index 1000 show that the pass reached its end.
        ProcessValuesMasterStep = 52

        m_LastIndexInProcessValuesMaster = 1000

        ' The guard is cleared only here and on the demo early exit. Any new exit path must clear
        ' it too, or every later tick returns at once.
        m_InProcessValuesMaster = False

    End Sub

    ''' <summary>
    ''' Records a UTC deadline for the tag, TimeDelay seconds from now. Calling it again for the
    ''' same tag replaces the deadline instead of adding a second entry. Example: a delay of 2.5 set
    ''' at 10:00:00 gives 10:00:02.5.
    ''' </summary>
    Friend Sub AddResetDelayWrite(ByVal Tag As String, ByVal TimeDelay As Double)

        SyncLock resetValueDelayQueue
            If resetValueDelayQueue.ContainsKey(Tag) Then
                resetValueDelayQueue(Tag) = Date.UtcNow.AddSeconds(TimeDelay)
            Else
                resetValueDelayQueue.Add(Tag, Date.UtcNow.AddSeconds(TimeDelay))
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Rounds a timestamp down to the start of its update-rate interval, with UpdateRate in
    ''' milliseconds. Rates of one second or less align to the whole second, up to one minute to a
    ''' multiple of seconds, up to one hour to a multiple of minutes, and above that to a multiple
    ''' of hours from midnight. Any exception returns the timestamp unchanged.
    ''' </summary>
    Friend Function GetBaseDate(ByVal TimeStamp As Date, ByVal UpdateRate As Double) As Date

        Try
            Dim MyTimeBase As Date
            ' Assigning a Double to an Integer rounds half to even. So 1500 ms gives 2 seconds,
            ' 2500 ms also gives 2, and 1400 ms gives 1. Each branch only runs when its divisor
            ' rounds to at least 1, so the Mod below never divides by zero.
            Dim UpdateRateToSeconds As Integer = UpdateRate / 1000
            Dim UpdateRateToMinutes As Integer = UpdateRate / 60000
            Dim UpdateRateToHours As Integer = UpdateRate / 3600000

            ' TimeStamp.Ticks Mod 10000000 is the fraction of the current second, because there
            ' are 10,000,000 ticks per second. Example: 10:17:43.250 becomes 10:17:43.000.
            If UpdateRate <= 1000 Then
                Dim y As New TimeSpan(TimeStamp.Ticks Mod 10000000)
                MyTimeBase = TimeStamp.Subtract(y)
                Return MyTimeBase

            ElseIf UpdateRate <= 60000 Then
                MyTimeBase = TimeStamp

                ' Example at 5000 ms: 10:17:43.250 loses 43 Mod 5 = 3 seconds and then the 0.250
                ' fraction, giving 10:17:40.000.
                Dim x As New TimeSpan(0, 0, TimeStamp.Second Mod UpdateRateToSeconds)
                MyTimeBase = MyTimeBase.Subtract(x)

                Dim y As New TimeSpan(TimeStamp.Ticks Mod 10000000)
                MyTimeBase = MyTimeBase.Subtract(y)
                Return MyTimeBase

            ElseIf UpdateRate <= 3600000 Then


                MyTimeBase = TimeStamp

                ' Example at 900000 ms (15 minutes): 10:17:43.250 loses 17 Mod 15 = 2 minutes,
                ' then 43 seconds, then the fraction, giving 10:15:00.000.
                Dim x As New TimeSpan(0, TimeStamp.Minute Mod UpdateRateToMinutes, 0)
                MyTimeBase = MyTimeBase.Subtract(x)


                Dim y As New TimeSpan(0, 0, TimeStamp.Second)
                MyTimeBase = MyTimeBase.Subtract(y)

                Dim z As New TimeSpan(TimeStamp.Ticks Mod 10000000)
                MyTimeBase = MyTimeBase.Subtract(z)

                Return MyTimeBase
            Else

                MyTimeBase = TimeStamp

                ' Example at 7200000 ms (2 hours): 11:17:43 loses 11 Mod 2 = 1 hour, then 17
                ' minutes and 43 seconds, giving 10:00:00. Hour multiples count from midnight of
                ' the timestamp's own day.
                Dim x As New TimeSpan(TimeStamp.Hour Mod UpdateRateToHours, 0, 0)
                MyTimeBase = MyTimeBase.Subtract(x)


                Dim y As New TimeSpan(0, TimeStamp.Minute, 0)
                MyTimeBase = MyTimeBase.Subtract(y)

                Dim z As New TimeSpan(0, 0, TimeStamp.Second)
                MyTimeBase = MyTimeBase.Subtract(z)

                Dim zz As New TimeSpan(TimeStamp.Ticks Mod 10000000)
                MyTimeBase = MyTimeBase.Subtract(zz)

                Return MyTimeBase
            End If

        Catch ex As Exception
            If m_LogErrors = True Then
                LogError("ModuleOPCSystems: GetBaseDate: Main Exception: " & ex.Message)
            End If
        End Try
        ' Reached only after a caught exception. The caller then gets the input timestamp with no
        ' alignment.
        Return TimeStamp

    End Function

#End Region

#End Region

#Region " UAServer "

    Friend NeedsOPCUAServerRestart As Boolean = False
    Friend NeedsMQTTBrokerRestart As Boolean = False
    Friend NeedsOBIXServerRestart As Boolean = False

#End Region

#Region " AEOPC "

    Friend AEOPCServers As New Generic.Dictionary(Of String, Object)
    Friend TriedReconnectOPCUAServer As Boolean = False

#End Region

#Region " Status Monitoring "

    Friend StatusMonitoringHashtable As New Generic.Dictionary(Of String, Object)

#End Region

#Region " Rule Evaluation "

#End Region

#Region " File Values "

    Friend DataBufferFileNamesHashtable As New Generic.Dictionary(Of String, Object)

    Friend AClientBufferFileHasBeenWritten As Boolean = False

    Friend NeedsToUpdateProcessAffinity As Boolean = False
    Friend NeedsToUpdateProcessAffinityData As Boolean = False
    Friend NeedsToUpdateProcessAffinityDatabase As Boolean = False

#End Region


#Region " MQTT "

    Friend MQTTUpdateDriverInterfaceInfo As New Generic.Dictionary(Of String, Object)
    Friend KafkaUpdateDriverInterfaceInfo As New Generic.Dictionary(Of String, Object)
    Friend SnowflakeUpdateDriverInterfaceInfo As New Generic.Dictionary(Of String, Object)
    Friend AWSIoTGatewayUpdateDriverInterfaceInfo As New Generic.Dictionary(Of String, Object)

    Friend KafkaTagConfigAll As New Generic.Dictionary(Of String, Object)
    Friend AWSIoTGatewayTagConfigAll As New Generic.Dictionary(Of String, Object)
    Friend MQTTWriteValuesQueue As New Generic.List(Of Object)

    Friend KafkaWriteValuesQueue As New Generic.List(Of Object)
    Friend SnowflakeWriteValuesQueue As New Generic.List(Of Object)

    Friend AWSIoTGatewayWriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object())


#End Region

#Region " Kafka "
    Friend Kafka_45 As New ClassKafka_45

#End Region


#Region " Snowflake "
    Friend SnowflakeMaster As New ClassSnowflake

#End Region


#Region " Health Monitoring "

    Friend SystemWarningDataBufferToDisk As Boolean = False
    Friend SystemWarningAlarmBufferToDisk As Boolean = False

#End Region

#Region " Writes "

    ''' <summary>
    ''' Collects the results of a write batch by integer key. It stores how many results are
    ''' expected and holds an initially unset ManualResetEventSlim that a waiting caller can block
    ''' on.
    ''' </summary>
    Friend Class ClassWriteTagsResultEntry
        Friend ReadOnly Results As New Generic.Dictionary(Of Integer, Int32)
        Friend ReadOnly ExpectedCount As Integer
        Friend ReadOnly MRE As New System.Threading.ManualResetEventSlim(False)
        Friend Sub New(expectedCount As Integer)
            Me.ExpectedCount = expectedCount
        End Sub
    End Class


    ''' <summary>
    ''' Maps a string key to its pending write-result entry. It is a plain Dictionary, so shared
    ''' access needs an external lock.
    ''' </summary>
    Friend ColWriteTagsWithResults As New Dictionary(Of String, ClassWriteTagsResultEntry)


#End Region

#Region " Azure "

    Friend WritesToAzureIoTHashtable As New Generic.Dictionary(Of String, Object)

#End Region

#Region " History Broker "

    Friend m_HistoryDataResultsQueue As New Concurrent.ConcurrentQueue(Of Object())


#End Region

#Region " Common "

    Friend myProductVersion As String = ""

#End Region

#Region " Communications "

    ''' <summary>
    ''' Starts on Auto. The CommunicationsChannel enum at the end of the module also offers forced
    ''' TCP and forced WCF.
    ''' </summary>
    Friend CommChannel As CommunicationsChannel = CommunicationsChannel.Auto

    Private m_LicenseTracking As Boolean = True

#End Region

#Region " System Errors "

    Friend REST_SystemError_GetDatabaseData_02 As Boolean = False
    Friend REST_SystemError_GetDatabaseData_03 As Boolean = False

#End Region

#Region " Enums and Types "

#End Region

#Region "Clients"

#End Region

#Region " Shared Routines "

#End Region

#Region " Integration "

    Friend AddTagsConfirmations As New Generic.Dictionary(Of String, Object)

    Friend RESTNames_To_CSVNames As New Generic.Dictionary(Of String, Object)

#End Region

End Module
