' Keeps the server-side registry of client tag connections and moves tag values between the
' runtime and those connections. Two 30 ms thread-pool timers drive it. ProcessAllClientRawValues
' first services configuration pause handshakes such as the one AddClientTags requests, then
' applies raw values raised by AllClientTags to colTagClientValues, runs calculation delegates and
' forwards their outputs into queues. ProcessClientTagValues merges those queues, feeds each
' connection in colClientTagsHostData, enforces watchdogs and removes stale connections. Clients
' register through the security-checked refresh methods and poll through
' localSyncGetClientTagData, which serves disk-buffered files before live data; each removal path
' queues for driver removal only the tags no remaining connection watches.
Imports ZalreZo.OPCSystemsProto
Imports System.Text
Imports System.Collections.Concurrent
Imports ToolboxVB
Friend Class FENREVELClientTags

    ''' <summary>
    ''' Registry of client connections, keyed by a connection or instance key such as a network node
    ''' GUID, with ClassClientTagsHostData values read back through TryCast, CType or DirectCast.
    ''' Every method in this class that reads or changes it holds SyncLock on the dictionary itself.
    ''' Substrings of the key (DBDataChange_, Driver_Service, OPCUA, localhost plus InstanceGUID and
    ''' others) decide how each method treats the connection, so renaming a key changes filtering,
    ''' watchdog and removal behaviour.
    ''' </summary>
    Friend Shared colClientTagsHostData As New Dictionary(Of String, Object)

#Region "Transaction Logging"
    ''' <summary>
    ''' Incremented each time one of the removal paths in this class takes a connection out of
    ''' colClientTagsHostData: an explicit request, a watchdog expiry or a failed send thread.
    ''' Nothing here resets it.
    ''' </summary>
    Friend Shared CountOfRemoveClientTagBroadcasts As Long = 0
    ''' <summary>
    ''' Counts the calls to SafeInvokeClientTagsDataEvent that passed its five-element length check,
    ''' whether or not the packet was then handed to a send thread.
    ''' </summary>
    Friend Shared CountOfSafeInvokeClientTagsDataEvent As Long = 0
#End Region

#Region "Client Tag Timers"

    ''' <summary>
    ''' Overrun guard for ProcessClientTagValues. It is set under m_InProcessClientTagValuesLock at
    ''' the start of a tick and cleared when that tick ends, so a 30 ms tick that fires while the
    ''' previous one is still running returns without doing anything.
    ''' </summary>
    Private Shared m_InProcessClientTagValues As Boolean = False
    ''' <summary>
    ''' Locks only the test-and-set of the flag above; the tick's work runs outside this lock.
    ''' </summary>
    Private Shared ReadOnly m_InProcessClientTagValuesLock As New Object
    ''' <summary>
    ''' Same overrun guard for ProcessAllClientRawValues. That tick can sit for up to ten seconds in
    ''' each configuration handshake, so many ticks in a row may find the flag set and return.
    ''' </summary>
    Private Shared m_InProcessAllClientRawValues As Boolean = False
    Private Shared ReadOnly m_InProcessAllClientRawValuesLock As New Object
    ''' <summary>
    ''' Starts one minute in the future, and the check in ProcessClientTagValues adds another minute
    ''' to it. The first per-minute host info log therefore comes about two minutes after the type
    ''' is initialised.
    ''' </summary>
    Private Shared m_LastLogClientHostInfoTime As Date = DateTime.UtcNow.AddMinutes(1)

    ''' <summary>
    ''' System.Threading.Timer callbacks run on thread-pool threads, first 30 ms after type
    ''' initialisation and then every 30 ms. Holding the timers in Shared fields keeps them
    ''' reachable so they are not collected and stopped. Because callbacks can overlap, each
    ''' callback guards itself with its in-process flag.
    ''' </summary>
    Private Shared ProcessClientTagValuesTimer As New System.Threading.Timer(AddressOf ProcessClientTagValues, Nothing, 30, 30)
    ''' <summary>
    ''' Drives ProcessAllClientRawValues. That callback also services the configuration handshakes,
    ''' so a long handshake delays raw value processing but never runs alongside it.
    ''' </summary>
    Private Shared ProcessAllClientRawValuesTimer As New System.Threading.Timer(AddressOf ProcessAllClientRawValues, Nothing, 30, 30)

#End Region

#Region "Client Tag Timer Processing Variables"

    ''' <summary>
    ''' Tick counter for ProcessClientTagValues. When it reaches ProcessClientTagsCountTarget it
    ''' goes back to 0 and that tick forces the send pass for every connection, even one with an
    ''' empty queue. With the 30 ms period and a target of 10, the forced pass comes about every 300
    ''' ms.
    ''' </summary>
    Private Shared ProcessClientTagsCount As Integer = 0
    Private Shared ProcessClientTagsCountTarget As Integer = 10
    ''' <summary>
    ''' Progress marker written throughout ProcessAllClientRawValues and included in its main
    ''' exception log as ErrorIndex. A logged 4 or 5 means the tick was reading raw records, 8 means
    ''' the calculation pass, and 12 or higher means it was moving calculated outputs between
    ''' queues. It is Friend so code outside this class can read it.
    ''' </summary>
    Friend Shared LastProcessAllClientRawValuesStep As Integer = 0
    Friend Shared m_LastProcessAllClientRawValuesStep_WhenThreadStopped As Integer = 0
#End Region

#Region "Client Tag Lists"

    ''' <summary>
    ''' The general client tag collection. Its ValuesChanged event is wired in the Shared
    ''' constructor to AllClientRawValuesQueue, which ProcessAllClientRawValues drains on each tick.
    ''' </summary>
    Friend Shared AllClientTags As New ClassClientTags("AllClientTags")

    ''' <summary>
    ''' Created only by SetupDBDataChangeClient and Nothing until then, so
    ''' RefreshTagsOnDataChangeClientTags must not run before that setup.
    ''' </summary>
    Friend Shared DataChangeClientTags As ClassClientTags
    ''' <summary>
    ''' Receives every Object() raised by DataChangeClientTags.ValuesChanged. A ConcurrentQueue lets
    ''' the event handler enqueue from whatever thread raises the event while a consumer dequeues.
    ''' </summary>
    Friend Shared DataChangeRawValuesQueue As New ConcurrentQueue(Of Object())

    Friend Shared DataRouteClientTags As ClassClientTags
    ''' <summary>
    ''' Filled by DataRouteClientTags_ValuesChanged once SetupDataRouteClient has created the
    ''' collection.
    ''' </summary>
    Friend Shared DataRouteRawValuesQueue As New ConcurrentQueue(Of Object())

    Friend Shared DriverClientTags As ClassClientTags
    ''' <summary>
    ''' Filled by DriverClientTags_ValuesChanged once SetupDriverClient has created the collection.
    ''' </summary>
    Friend Shared DriverRawValuesQueue As New ConcurrentQueue(Of Object())

    Friend Shared RecipeClientTags As ClassClientTags
    ''' <summary>
    ''' Filled by RecipeClientTags_ValuesChanged once SetupRecipeClient has created the collection.
    ''' </summary>
    Friend Shared RecipeRawValuesQueue As New ConcurrentQueue(Of Object())

    ''' <summary>
    ''' Maps a client GUID to the numeric id handed out by GetClientIDNumber. SyncLock on this
    ''' dictionary also guards ClientIDsRequestedKeyAsNumber and ClientIDsHighestID.
    ''' </summary>
    Friend Shared ClientIDsRequested As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Reverse map from numeric id to GUID. The key type is String, so the Integer ids are
    ''' converted to their string form when stored and looked up: id 7 lives under "7".
    ''' </summary>
    Friend Shared ClientIDsRequestedKeyAsNumber As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Last id issued. It is incremented before use, so the first GUID gets 1, and
    ''' localSyncGetClientTagData treats 0 or less as "no numeric id".
    ''' </summary>
    Friend Shared ClientIDsHighestID As Integer = 0

    ''' <summary>
    ''' Each group of two flags and two events below is one pause handshake with the
    ''' ProcessAllClientRawValues thread. The requester sets the Request flag and waits on the
    ''' ...Set event. The timer tick sees the flag, sets the OKTo flag, signals ...Set and blocks on
    ''' ...Clr for up to ten seconds while the requester changes shared tag state. The requester
    ''' finishes by clearing its flags and signalling ...Clr, and the tick resets that event and
    ''' goes on to the next handshake.
    ''' </summary>
    Friend Shared StopActualRuntimeRequestForProcessAllClientRawValues As Boolean = False
    Friend Shared OKToStopActualRuntimeForProcessAllClientRawValues As Boolean = False
    Friend Shared m_Ev_StopAllSet As New System.Threading.ManualResetEventSlim(False)
    Friend Shared m_Ev_StopAllClr As New System.Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' SetTagFromSingle handshake. AddClientTags reads its OKTo flag so that it does not request a
    ''' second pause while the tick is already parked in this one.
    ''' </summary>
    Friend Shared SetTagFromSingleRequestForProcessAllClientRawValues As Boolean = False
    Friend Shared OKToSetTagFromSingleForProcessAllClientRawValues As Boolean = False
    Friend Shared m_Ev_SetTagAllSet As New System.Threading.ManualResetEventSlim(False)
    Friend Shared m_Ev_SetTagAllClr As New System.Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' TagConfig handshake, also read by AddClientTags before it requests its own pause.
    ''' </summary>
    Friend Shared TagConfigRequestForProcessAllClientRawValues As Boolean = False
    Friend Shared OKToTagConfigForProcessAllClientRawValues As Boolean = False
    Friend Shared m_Ev_TgCfgAllSet As New System.Threading.ManualResetEventSlim(False)
    Friend Shared m_Ev_TgCfgAllClr As New System.Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' AddTagWithParameters handshake, the last of the OKTo flags that AddClientTags checks before
    ''' requesting a pause.
    ''' </summary>
    Friend Shared AddTagWithParametersProcessAllClientRawValues As Boolean = False
    Friend Shared OKToAddTagWithParametersForProcessAllClientRawValues As Boolean = False
    Friend Shared m_Ev_AddTWPAllSet As New System.Threading.ManualResetEventSlim(False)
    Friend Shared m_Ev_AddTWPAllClr As New System.Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' AddClientTags handshake. It is Private because in this class only AddClientTags requests it
    ''' and only the raw-value tick grants it.
    ''' </summary>
    Private Shared AddClientTagsRequestForProcessAllClientRawValues As Boolean = False
    Private Shared OKToAddClientTagsForProcessAllClientRawValues As Boolean = False
    Private Shared m_Ev_AddCtAllSet As New System.Threading.ManualResetEventSlim(False)
    Private Shared m_Ev_AddCtAllClr As New System.Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' RemoveClientTags handshake, serviced right after the AddClientTags one in each tick.
    ''' </summary>
    Friend Shared RemoveClientTagsRequestForProcessAllClientRawValues As Boolean = False
    Friend Shared OKToRemoveClientTagsForProcessAllClientRawValues As Boolean = False
    Friend Shared m_Ev_RmCtAllSet As New System.Threading.ManualResetEventSlim(False)
    Friend Shared m_Ev_RmCtAllClr As New System.Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' Handshake for the process-values master start; the tick grants it after the add and remove
    ''' client tag handshakes.
    ''' </summary>
    Friend Shared ProcessValuesMasterStartRuntimeRequestForProcessAllClientRawValues As Boolean = False
    Friend Shared OKToProcessValuesMasterStartRuntimeForProcessAllClientRawValues As Boolean = False
    Friend Shared m_Ev_PVMSRSet As New System.Threading.ManualResetEventSlim(False)
    Friend Shared m_Ev_PVMSRClr As New System.Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' Event tag processing handshake, granted near the end of the handshake sequence.
    ''' </summary>
    Friend Shared ProcessEventTags01RequestForProcessAllClientRawValues As Boolean = False
    Friend Shared OKToProcessEventTags01ForProcessAllClientRawValues As Boolean = False
    Friend Shared m_Ev_PEvT1Set As New System.Threading.ManualResetEventSlim(False)
    Friend Shared m_Ev_PEvT1Clr As New System.Threading.ManualResetEventSlim(False)

    ''' <summary>
    ''' Local tag removal handshake, the last one the tick services before it processes values.
    ''' </summary>
    Friend Shared localRemoveTagProcessRequestForProcessAllClientRawValues As Boolean = False
    Friend Shared OKTolocalRemoveTagProcessForProcessAllClientRawValues As Boolean = False
    Friend Shared m_Ev_lRmTPSet As New System.Threading.ManualResetEventSlim(False)
    Friend Shared m_Ev_lRmTPClr As New System.Threading.ManualResetEventSlim(False)

#End Region

    ''' <summary>
    ''' Running totals for the calculation step of ProcessAllClientRawValues, updated only while
    ''' transaction logging is on. The logged average is time divided by counts: steps of 4, 2 and 6
    ''' ms give 4.00 ms.
    ''' </summary>
    Private Shared track_speed_calc_counts As Long = 0
    Private Shared track_speed_calc_time As Long = 0


    ''' <summary>
    ''' Running totals for the value-update step, kept and averaged the same way.
    ''' </summary>
    Private Shared track_speed_values_counts As Long = 0
    Private Shared track_speed_values_time As Long = 0

#Region "Refresh Client Tag Data Queue"
    ''' <summary>
    ''' Refresh requests posted by clients, drained by CheckForClientRefresh. Each item's Value is
    ''' an Object() whose first element is the packet version, which decides how the remaining
    ''' elements are read.
    ''' </summary>
    Friend Shared m_RefreshClientTagDataQueue As New ConcurrentQueue(Of ClassSetObjectWithUser)
    ''' <summary>
    ''' Keys are security group names whose client connections must be dropped;
    ''' ProcessClientTagValues applies them through CheckToClearDataClientsFromSecurityChange on its
    ''' next tick and empties the table.
    ''' </summary>
    Friend Shared KillClientsWithUserHashTable As New Dictionary(Of String, Object)
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Runs once before the first use of the class, after the Shared field initialisers, so
    ''' AllClientTags already exists when its handler is attached.
    ''' </summary>
    Shared Sub New()
        AddHandler AllClientTags.ValuesChanged, AddressOf AllClientTags_ValuesChanged
    End Sub
#End Region

    ''' <summary>
    ''' Reports whether any connection outside the internal and protocol-specific ones watches
    ''' tagBase. The key filter is the same as GetBinaryWatchedTags uses; after it, hosts flagged as
    ''' DBDataChange or driver-interface are dropped. An empty or Nothing tag returns False, and so
    ''' does any exception, because the Catch is empty.
    ''' </summary>
    Friend Shared Function IsTagWatchedByBinaryClient(ByVal tagBase As String) As Boolean

        If String.IsNullOrEmpty(tagBase) Then Return False

        Try

            ' Hosts are copied into a list so that the ContainsTag calls run after the dictionary
            ' lock is released. That keeps the lock short for the timers and refresh calls that
            ' also need it.
            Dim snapshot As New List(Of ClassClientTagsHostData)

            ' 1) Hold the dictionary lock ONLY to grab the host objects safely
            SyncLock colClientTagsHostData
                For Each kvp In colClientTagsHostData
                    ' A Nothing key is treated as an empty string, so the Contains and EndsWith
                    ' checks below cannot throw.
                    Dim key As String = If(kvp.Key, "")

                    'not in list
                    If key.EndsWith("AllClientTags") Then Continue For
                    ' These are substring matches, so a key containing one of these words anywhere
                    ' is excluded. For example, a "Driver_Service" key with a GUID appended still
                    ' matches.
                    If key.Contains("DBDataChange_") Then Continue For
                    If key.Contains("Recipe_Service") Then Continue For
                    If key.Contains("Driver_Service") Then Continue For
                    If key.Contains("DataRoute") Then Continue For
                    If key.Contains("MQTT") Then Continue For
                    If key.Contains("OPCUA") Then Continue For
                    If key.Contains("UIEngine") Then Continue For
                    If key.Contains("WebClientTags") Then Continue For
                    If key.Contains("UDPBroadcast") Then Continue For
                    If key.Contains("LocalValues") Then Continue For

                    ' TryCast skips values of any other type instead of throwing.
                    Dim hostData As ClassClientTagsHostData = TryCast(kvp.Value, ClassClientTagsHostData)

                    If hostData IsNot Nothing Then

                        ' The key filter is not the only check: a host flagged as DBDataChange or
                        ' driver-interface is skipped even if its key passed.
                        If Not hostData.IsDBDataChangeTags _
                           AndAlso Not hostData.IsDriverInterfaceTags Then

                            snapshot.Add(hostData)
                        End If
                    End If
                Next
            End SyncLock

            ' 2) Now iterate the snapshot OUTSIDE the dictionary lock
            For Each hostData In snapshot
                ' Returns at the first match, so the remaining hosts are not scanned.
                If hostData.ContainsTag(tagBase) Then
                    Return True
                End If
            Next

        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same snapshot-then-scan approach, with the filter inverted: only keys containing OPCUA
    ''' count, and host flags are not checked. Empty input or any exception gives False.
    ''' </summary>
    Friend Shared Function IsTagWatchedByOpcUaServer(ByVal tagBase As String) As Boolean

        If String.IsNullOrEmpty(tagBase) Then Return False

        Try

            Dim snapshot As New List(Of ClassClientTagsHostData)

            ' 1) Capture Only OPCUA Entries
            SyncLock colClientTagsHostData
                For Each kvp In colClientTagsHostData
                    ' A Nothing key becomes an empty string and so never matches.
                    If If(kvp.Key, "").Contains("OPCUA") Then
                        Dim hostData As ClassClientTagsHostData = TryCast(kvp.Value, ClassClientTagsHostData)
                        If hostData IsNot Nothing Then snapshot.Add(hostData)
                    End If
                Next
            End SyncLock

            ' 2) SCAN FOR THE TAG
            For Each hostData In snapshot
                ' If ANY OPC UA connection watches this tag, return True immediately
                If hostData.ContainsTag(tagBase) Then
                    Return True
                End If
            Next

        Catch
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Returns the union of tag bases watched by the hosts that IsTagWatchedByBinaryClient
    ''' considers. The HashSet uses ordinal, case-sensitive comparison, so duplicates across hosts
    ''' collapse but "Tank1" and "tank1" stay separate. The order of the returned list is not
    ''' defined. An exception part way through returns whatever was gathered before it.
    ''' </summary>
    Friend Shared Function GetBinaryWatchedTags() As List(Of String)
        Dim uniqueTags As New HashSet(Of String)(StringComparer.Ordinal)

        Try
            ' Snapshot of relevant hosts
            Dim snapshot As New List(Of ClassClientTagsHostData)

            SyncLock colClientTagsHostData
                For Each kvp In colClientTagsHostData
                    Dim key As String = If(kvp.Key, "")

                    ' Exclusion list (binary path)
                    If key.EndsWith("AllClientTags") Then Continue For
                    If key.Contains("DBDataChange_") Then Continue For
                    If key.Contains("Recipe_Service") Then Continue For
                    If key.Contains("Driver_Service") Then Continue For
                    If key.Contains("DataRoute") Then Continue For
                    If key.Contains("MQTT") Then Continue For
                    If key.Contains("OPCUA") Then Continue For
                    If key.Contains("UIEngine") Then Continue For
                    If key.Contains("WebClientTags") Then Continue For
                    If key.Contains("UDPBroadcast") Then Continue For
                    If key.Contains("LocalValues") Then Continue For

                    Dim hostData = TryCast(kvp.Value, ClassClientTagsHostData)
                    If hostData Is Nothing Then Continue For

                    ' Binary should NOT merge these
                    If hostData.IsDBDataChangeTags Then Continue For
                    If hostData.IsDriverInterfaceTags Then Continue For

                    snapshot.Add(hostData)
                Next
            End SyncLock

            ' Now iterate OUTSIDE the dictionary lock
            For Each hostData In snapshot
                ' GetWatchedTagBases runs on the snapshot, outside the dictionary lock taken
                ' above.
                For Each t In hostData.GetWatchedTagBases()
                    uniqueTags.Add(t)
                Next
            Next

        Catch
        End Try

        Return New List(Of String)(uniqueTags)
    End Function

    ''' <summary>
    ''' OPCUA-only counterpart of GetBinaryWatchedTags, with the same ordinal de-duplication and the
    ''' same partial result on failure.
    ''' </summary>
    Friend Shared Function GetOpcUaWatchedTags() As List(Of String)
        Dim uniqueTags As New HashSet(Of String)(StringComparer.Ordinal)

        Try
            ' 1) Snapshot ONLY the relevant hosts (Only OPCUA allowed)
            Dim snapshot As New List(Of ClassClientTagsHostData)

            SyncLock colClientTagsHostData
                For Each kvp In colClientTagsHostData
                    ' Safely handle null keys
                    If If(kvp.Key, "").Contains("OPCUA") Then
                        Dim hostData = TryCast(kvp.Value, ClassClientTagsHostData)
                        If hostData IsNot Nothing Then snapshot.Add(hostData)
                    End If
                Next
            End SyncLock

            ' 2) Iterate OUTSIDE the dictionary lock
            For Each hostData In snapshot
                For Each t In hostData.GetWatchedTagBases()
                    uniqueTags.Add(t)
                Next
            Next

        Catch
        End Try

        Return New List(Of String)(uniqueTags)

    End Function


#Region "Setup Client Tag Types"

    ''' <summary>
    ''' Creates the DBDataChange client collection once, named "DBDataChange_Service" followed by
    ''' ModuleCommon.InstanceGUID, and routes its ValuesChanged to DataChangeRawValuesQueue. A
    ''' second call finds the field already set and does nothing, so the handler is never attached
    ''' twice.
    ''' </summary>
    Friend Shared Sub SetupDBDataChangeClient()

        If DataChangeClientTags Is Nothing Then
            DataChangeClientTags = New ClassClientTags("DBDataChange_Service" & ModuleCommon.InstanceGUID, True)
            AddHandler DataChangeClientTags.ValuesChanged, AddressOf DataChangeClientTags_ValuesChanged
        End If

    End Sub

    ''' <summary>
    ''' Same create-once pattern for the DataRoute collection and DataRouteRawValuesQueue.
    ''' </summary>
    Friend Shared Sub SetupDataRouteClient()

        If DataRouteClientTags Is Nothing Then
            DataRouteClientTags = New ClassClientTags("DataRoute" & ModuleCommon.InstanceGUID, True)
            AddHandler DataRouteClientTags.ValuesChanged, AddressOf DataRouteClientTags_ValuesChanged
        End If

    End Sub

    ''' <summary>
    ''' Same create-once pattern for the Driver_Service collection and DriverRawValuesQueue.
    ''' </summary>
    Friend Shared Sub SetupDriverClient()

        If DriverClientTags Is Nothing Then
            DriverClientTags = New ClassClientTags("Driver_Service" & ModuleCommon.InstanceGUID, True)
            AddHandler DriverClientTags.ValuesChanged, AddressOf DriverClientTags_ValuesChanged
        End If

    End Sub

    ''' <summary>
    ''' Same create-once pattern for the Recipe_Service collection and RecipeRawValuesQueue.
    ''' </summary>
    Friend Shared Sub SetupRecipeClient()

        If RecipeClientTags Is Nothing Then
            RecipeClientTags = New ClassClientTags("Recipe_Service" & ModuleCommon.InstanceGUID, True)
            AddHandler RecipeClientTags.ValuesChanged, AddressOf RecipeClientTags_ValuesChanged
        End If

    End Sub

#End Region

#Region "Add Client Tags"

    ''' <summary>
    ''' Registers consumers of source tag values. The four arrays are parallel and must each be at
    ''' least as long as TagNames. For each entry the method builds a parameter path and classifies
    ''' the tag as a DB, alarm log, notification, report, recipe or driver event target by its name
    ''' prefix. When runtime is already active it first strips the previous registration. It then
    ''' attaches the matching delegate to the ClassTagClientValue for the source tag, creating that
    ''' value if absent, and records the reverse mapping in colTagClientDBEvents, colTagClientTags
    ''' or colTagClientCalcs.
    ''' </summary>
    Friend Shared Sub AddClientTags(TagNames As String(), ReferenceGroups As String(), ParameterTypeStrings As String(), SourceTags As String(), RuntimeAlreadyActive As Boolean, ClientTagType As ClientTagValueUpdateType)
        'handle Add ClientTags as needed for Runtime's
        Try

            Dim TagClientValue As ClassTagClientValue
            Dim sourceTagPath As String
            Dim tagName As String
            Dim referenceGroup As String
            Dim ClientTagParameterPath As String

            'check parameter types for Delegate needs
            Dim tmpParameter As ClassParameter

            Dim isDBTagsParam As Boolean = False
            Dim isDBAlarmLogTagsParam As Boolean = False
            Dim isDBAlarmNotificationTagsParam As Boolean = False
            Dim isDBReportTagsParam As Boolean = False
            Dim isDBRecipeTagsParam As Boolean = False
            Dim isDBDriverTagsParam As Boolean = False

            Dim DBPath As String
            Dim tmpClassDB As ClassDB
            Dim tmpClassAlarmDB As ClassAlarmDB
            Dim tmpClassAlarmNotification As ClassAlarmNotification
            Dim tmpClassReport As ClassReport
            Dim tmpClassRecipe As ClassRecipe
            Dim tmpClassDriverRuntime As ClassDriverInterfaceRuntime

            Dim index As Integer = 0

            ' If any of these four OKTo flags is set, the raw-value tick is already parked in that
            ' handshake and cannot answer a new one. In that case no request is made and the
            ' registration runs while the tick is still parked.
            If FENREVELTags.OKToTagCSVImportForProcessAllClientRawValues = False And OKToSetTagFromSingleForProcessAllClientRawValues = False And OKToTagConfigForProcessAllClientRawValues = False And OKToAddTagWithParametersForProcessAllClientRawValues = False Then
                AddClientTagsRequestForProcessAllClientRawValues = True
                ' The wait happens only in runtime; outside it the request flag is set but nobody
                ' waits. Wait(10000) returns after at most ten seconds whether or not the tick
                ' answered, and Reset re-arms the event for the next request.
                If FENREVELRuntime.m_InRuntime = True Then
                    m_Ev_AddCtAllSet.Wait(10000)
                    m_Ev_AddCtAllSet.Reset()
                End If
            End If


            ' The whole batch runs under the colTagClientValues lock. ProcessAllClientRawValues
            ' takes the same lock while applying values, so no value update sees a half-built
            ' registration.
            SyncLock ModuleCommon.colTagClientValues

                ' ReferenceGroups, ParameterTypeStrings and SourceTags are indexed with the same
                ' index as TagNames.
                For index = 0 To TagNames.GetLength(0) - 1

                    referenceGroup = ReferenceGroups(index)

                    ' The path is [ReferenceGroup.]TagName.ParameterType plus a suffix chosen by
                    ' ClientTagType. Tag "Pump1", parameter "Value" and SetAlarmText give
                    ' "Pump1.Value.AlarmText", or "Area1.Pump1.Value.AlarmText" with reference
                    ' group "Area1". None, CalcTagsAdded and SetAlarmTextCalcTagsAdded reach the
                    ' Else branch and use the bare "Pump1.Value".
                    If referenceGroup = "" Then
                        If ClientTagType = ClientTagValueUpdateType.SetAlarmText Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".AlarmText"
                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Active_By_Tag Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".Total_Active_Tag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Gain_By_Tag Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".Total_Gain_Tag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Reset_By_Tag Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".Total_Reset_Tag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.IsTargetTag Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".TargetTag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.ResetTimeOnAndCount Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".ResetTimeOnAndCount"
                        ElseIf ClientTagType = ClientTagValueUpdateType.ExecuteDeviceRead Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".ExecuteDeviceRead"
                        ElseIf ClientTagType = ClientTagValueUpdateType.SourceTagValueForBadQuality Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".SourceTagValueForBadQuality"
                        ElseIf ClientTagType = ClientTagValueUpdateType.IsOPCEnableCommTag Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".OPCEnableComm"
                        ElseIf ClientTagType = ClientTagValueUpdateType.IsDriverInterfaceEnableCommTag Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".DriverInterfaceEnableComm"
                        ElseIf ClientTagType = ClientTagValueUpdateType.IsQualityStatsResetByTag Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".QualityStatsResetByTag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.AlarmEnableWithTag Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".AlarmEnableWithTag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.TableName Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".TableName"
                        ElseIf ClientTagType = ClientTagValueUpdateType.WhereString Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".WhereString"
                        ElseIf ClientTagType = ClientTagValueUpdateType.OrderByString Then
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index) & ".OrderByString"
                        Else
                            ClientTagParameterPath = TagNames(index) & "." & ParameterTypeStrings(index)
                        End If
                    Else
                        ' Same suffix table as above with the reference group in front; the two
                        ' tables must be kept identical apart from that.
                        If ClientTagType = ClientTagValueUpdateType.SetAlarmText Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".AlarmText"
                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Active_By_Tag Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".Total_Active_Tag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Gain_By_Tag Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".Total_Gain_Tag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Reset_By_Tag Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".Total_Reset_Tag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.IsTargetTag Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".TargetTag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.ResetTimeOnAndCount Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".ResetTimeOnAndCount"
                        ElseIf ClientTagType = ClientTagValueUpdateType.ExecuteDeviceRead Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".ExecuteDeviceRead"
                        ElseIf ClientTagType = ClientTagValueUpdateType.SourceTagValueForBadQuality Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".SourceTagValueForBadQuality"
                        ElseIf ClientTagType = ClientTagValueUpdateType.IsOPCEnableCommTag Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".OPCEnableComm"
                        ElseIf ClientTagType = ClientTagValueUpdateType.IsDriverInterfaceEnableCommTag Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".DriverInterfaceEnableComm"
                        ElseIf ClientTagType = ClientTagValueUpdateType.IsQualityStatsResetByTag Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".QualityStatsResetByTag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.AlarmEnableWithTag Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".AlarmEnableWithTag"
                        ElseIf ClientTagType = ClientTagValueUpdateType.TableName Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".TableName"
                        ElseIf ClientTagType = ClientTagValueUpdateType.WhereString Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".WhereString"
                        ElseIf ClientTagType = ClientTagValueUpdateType.OrderByString Then
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index) & ".OrderByString"
                        Else
                            ClientTagParameterPath = referenceGroup & "." & TagNames(index) & "." & ParameterTypeStrings(index)
                        End If
                    End If

                    sourceTagPath = SourceTags(index)
                    tagName = TagNames(index)

                    ' The six flags are declared outside the loop, so they are cleared for each
                    ' entry before it is classified.
                    isDBTagsParam = False
                    isDBAlarmLogTagsParam = False
                    isDBAlarmNotificationTagsParam = False
                    isDBReportTagsParam = False
                    isDBRecipeTagsParam = False
                    isDBDriverTagsParam = False

                    ' Only names longer than 41 characters are classified. That also keeps every
                    ' Substring below in range, since the longest prefix compared is 32 characters
                    ' and the object path starts at index 41. "OPCSystemsClassDB" does not match
                    ' an AlarmDB name because their 16th characters differ.
                    If tagName.Length > 41 Then
                        If tagName.Substring(0, 17) = "OPCSystemsClassDB" Then
                            isDBTagsParam = True
                        End If
                        If tagName.Substring(0, 22) = "OPCSystemsClassAlarmDB" Then
                            isDBAlarmLogTagsParam = True
                        End If
                        If tagName.Substring(0, 32) = "OPCSystemsClassAlarmNotification" Then
                            isDBAlarmNotificationTagsParam = True
                        End If
                        If tagName.Substring(0, 21) = "OPCSystemsClassReport" Then
                            isDBReportTagsParam = True
                        End If
                        If tagName.Substring(0, 21) = "OPCSystemsClassRecipe" Then
                            isDBRecipeTagsParam = True
                        End If
                        If tagName.Substring(0, 21) = "OPCSystemsClassDriver" Then
                            isDBDriverTagsParam = True
                        End If
                    End If

                    ' An entry with an empty source tag registers nothing and gets no immediate
                    ' value push.
                    If sourceTagPath <> "" Then
                        'if add tags after they are already in runtime, remove the old version

                        If RuntimeAlreadyActive Then
                            ' When tags are added again during runtime, the old registration for
                            ' this target is removed first, so the old delegate does not stay
                            ' beside the new one. DB-type targets are found through
                            ' colTagClientDBEvents by tag name, and other targets through
                            ' colTagClientTags by parameter path.
                            If colTagClientValues.Count > 0 Then
                                'we have to remove the old version

                                If isDBTagsParam Or isDBAlarmLogTagsParam Or isDBAlarmNotificationTagsParam Or isDBReportTagsParam Or isDBRecipeTagsParam Or isDBDriverTagsParam Then
                                    If colTagClientDBEvents.ContainsKey(TagNames(index)) Then

                                        ' Each source path that fed this DB-type target loses the
                                        ' event. When RemoveDBEvent returns True, the source's
                                        ' whole entry is dropped from colTagClientValues.
                                        Dim tmpHash As HashSet(Of String) = CType(colTagClientDBEvents(TagNames(index)), HashSet(Of String))

                                        For Each TagClientKey As String In tmpHash
                                            If colTagClientValues.ContainsKey(TagClientKey) Then
                                                TagClientValue = CType(colTagClientValues(TagClientKey), ClassTagClientValue)
                                                If TagClientValue.RemoveDBEvent(TagNames(index)) = True Then
                                                    colTagClientValues.Remove(TagClientKey)
                                                End If
                                            End If
                                        Next

                                        ' The reverse index entry goes last; the new registration
                                        ' below writes it again.
                                        colTagClientDBEvents.Remove(TagNames(index))
                                    End If
                                Else
                                    ' Calculation registrations, CalcTagsAdded and
                                    ' SetAlarmTextCalcTagsAdded, are not removed by this step.
                                    If ClientTagType <> ClientTagValueUpdateType.CalcTagsAdded And ClientTagType <> ClientTagValueUpdateType.SetAlarmTextCalcTagsAdded Then
                                        If colTagClientTags.ContainsKey(ClientTagParameterPath) Then
                                            Dim tmpClientTagList As HashSet(Of String) = CType(colTagClientTags(ClientTagParameterPath), HashSet(Of String))
                                            For Each tagClientPath As String In tmpClientTagList
                                                If colTagClientValues.ContainsKey(tagClientPath) Then
                                                    TagClientValue = CType(colTagClientValues(tagClientPath), ClassTagClientValue)
                                                    If TagClientValue.RemoveTagParameter(ClientTagParameterPath) = True Then
                                                        colTagClientValues.Remove(tagClientPath)
                                                    End If
                                                End If
                                            Next
                                            colTagClientTags.Remove(ClientTagParameterPath)
                                        End If
                                    End If

                                End If

                            End If
                        End If


                        ' The branch for the target kind sets at most one of these three. After
                        ' registration, the immediate value push uses whichever one is not
                        ' Nothing.
                        Dim sourceDBTagUpdateDelegate As ModuleCommon.DelegateDBEventTagUpdate = Nothing
                        Dim sourceCalcTagUpdateDelegate As ModuleCommon.DelegateCalcClientTagUpdateValues = Nothing
                        Dim sourceClientTagValueDelegate As ModuleCommon.DelegateClientTagUpdateValues = Nothing

                        ' If the source tag already has a ClassTagClientValue, the new consumer is
                        ' added to it. Otherwise, in the Else branch further down, a new value is
                        ' created with this first delegate.
                        If colTagClientValues.ContainsKey(sourceTagPath) Then
                            TagClientValue = CType(colTagClientValues(sourceTagPath), ClassTagClientValue)

                            If isDBTagsParam Or isDBAlarmLogTagsParam Or isDBAlarmNotificationTagsParam Or isDBReportTagsParam Or isDBRecipeTagsParam Or isDBDriverTagsParam Then
                                If isDBTagsParam Then
                                    ' Everything after the fixed 41-character region names the
                                    ' target, so a 50-character tag name gives a 9-character path.
                                    ' If the lookup returns Nothing, no delegate is attached.
                                    DBPath = tagName.Substring(41)
                                    tmpClassDB = FENREVELDataLog.DBs.GetDB(DBPath)
                                    If tmpClassDB IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassDB.DBEventTagUpdate)
                                        TagClientValue.AddTargetEvent(TagNames(index), sourceDBTagUpdateDelegate)
                                    End If
                                ElseIf isDBAlarmLogTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    tmpClassAlarmDB = FENREVELAlarmLog.AlarmDBs.GetDB(DBPath)
                                    If tmpClassAlarmDB IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassAlarmDB.DBEventTagUpdate)
                                        TagClientValue.AddTargetEvent(TagNames(index), sourceDBTagUpdateDelegate)
                                    End If
                                ElseIf isDBAlarmNotificationTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    ' Notifications are read straight from colNotifications, so
                                    ' that collection's own lock is held for the lookup and the
                                    ' delegate creation.
                                    SyncLock FENREVELAlarmNotification.AlarmNotifications.colNotifications
                                        If FENREVELAlarmNotification.AlarmNotifications.colNotifications.ContainsKey(DBPath) Then
                                            tmpClassAlarmNotification = CType(FENREVELAlarmNotification.AlarmNotifications.colNotifications(DBPath), ClassAlarmNotification)
                                            If tmpClassAlarmNotification IsNot Nothing Then
                                                sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassAlarmNotification.DBEventTagUpdate)
                                                TagClientValue.AddTargetEvent(TagNames(index), sourceDBTagUpdateDelegate)
                                            End If
                                        End If
                                    End SyncLock
                                ElseIf isDBReportTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    tmpClassReport = FENREVELReports.Reports.GetReport(DBPath)
                                    If tmpClassReport IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassReport.DBEventTagUpdate)
                                        TagClientValue.AddTargetEvent(TagNames(index), sourceDBTagUpdateDelegate)
                                    End If
                                ElseIf isDBRecipeTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    tmpClassRecipe = FENREVELRecipes.Recipes.GetRecipe(DBPath)
                                    If tmpClassRecipe IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassRecipe.DBEventTagUpdate)
                                        TagClientValue.AddTargetEvent(TagNames(index), sourceDBTagUpdateDelegate)
                                    End If
                                ElseIf isDBDriverTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    tmpClassDriverRuntime = FENREVELDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(DBPath)
                                    If tmpClassDriverRuntime IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassDriverRuntime.DBEventTagUpdate)
                                        TagClientValue.AddTargetEvent(TagNames(index), sourceDBTagUpdateDelegate)
                                    End If
                                End If

                                Dim tmpHash2 As HashSet(Of String)

                                ' colTagClientDBEvents maps a target tag name to every source path
                                ' feeding it, which is what the removal step above walks. HashSet
                                ' membership keeps each source listed once.
                                If colTagClientDBEvents.ContainsKey(TagNames(index)) Then
                                    tmpHash2 = CType(colTagClientDBEvents(TagNames(index)), HashSet(Of String))
                                Else
                                    tmpHash2 = New HashSet(Of String)
                                    colTagClientDBEvents.Add(TagNames(index), tmpHash2)
                                End If

                                If Not tmpHash2.Contains(sourceTagPath) Then
                                    tmpHash2.Add(sourceTagPath)
                                End If

                            Else

                                ' Calculation parameters get a calculation delegate through
                                ' AddCalcTagParameter. The last argument is False here and True in
                                ' the SetAlarmTextCalcTagsAdded branch; that is the only
                                ' difference between the two branches.
                                If ClientTagType = ClientTagValueUpdateType.CalcTagsAdded Then
                                    ' GetTag_Parameter can return Nothing; then nothing is
                                    ' attached and no reverse entry is written for this entry.
                                    tmpParameter = FENREVELTags.GetTag_Parameter(ParameterTypeStrings(index), TagNames(index), referenceGroup, True)
                                    If tmpParameter IsNot Nothing Then
                                        sourceCalcTagUpdateDelegate = New ModuleCommon.DelegateCalcClientTagUpdateValues(AddressOf tmpParameter.CalcTagClientValueUpdate)
                                        TagClientValue.AddCalcTagParameter(ClientTagParameterPath, sourceCalcTagUpdateDelegate, False)

                                        Dim tmpHashCalc As HashSet(Of String)

                                        ' colTagClientCalcs maps a parameter path to the source
                                        ' paths that feed its calculation.
                                        If colTagClientCalcs.ContainsKey(ClientTagParameterPath) Then
                                            tmpHashCalc = CType(colTagClientCalcs(ClientTagParameterPath), HashSet(Of String))
                                        Else
                                            tmpHashCalc = New HashSet(Of String)
                                            colTagClientCalcs.Add(ClientTagParameterPath, tmpHashCalc)
                                        End If

                                        If Not tmpHashCalc.Contains(sourceTagPath) Then
                                            tmpHashCalc.Add(sourceTagPath)
                                        End If

                                    End If
                                ElseIf ClientTagType = ClientTagValueUpdateType.SetAlarmTextCalcTagsAdded Then
                                    tmpParameter = FENREVELTags.GetTag_Parameter(ParameterTypeStrings(index), TagNames(index), referenceGroup, True)
                                    If tmpParameter IsNot Nothing Then
                                        sourceCalcTagUpdateDelegate = New ModuleCommon.DelegateCalcClientTagUpdateValues(AddressOf tmpParameter.CalcTagClientValueUpdate)
                                        TagClientValue.AddCalcTagParameter(ClientTagParameterPath, sourceCalcTagUpdateDelegate, True)

                                        Dim tmpHashCalc As HashSet(Of String)

                                        If colTagClientCalcs.ContainsKey(ClientTagParameterPath) Then
                                            tmpHashCalc = CType(colTagClientCalcs(ClientTagParameterPath), HashSet(Of String))
                                        Else
                                            tmpHashCalc = New HashSet(Of String)
                                            colTagClientCalcs.Add(ClientTagParameterPath, tmpHashCalc)
                                        End If

                                        If Not tmpHashCalc.Contains(sourceTagPath) Then
                                            tmpHashCalc.Add(sourceTagPath)
                                        End If

                                    End If
                                Else
                                    ' Every other ClientTagType picks the parameter's update
                                    ' method that matches it. None and any value not listed fall
                                    ' through to TagClientValueUpdate.
                                    tmpParameter = FENREVELTags.GetTag_Parameter(ParameterTypeStrings(index), TagNames(index), referenceGroup, True)
                                    If tmpParameter IsNot Nothing Then
                                        If ClientTagType = ClientTagValueUpdateType.SetAlarmText Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateAlarmText)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Active_By_Tag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateTotalActive)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Gain_By_Tag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateTotalGain)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Reset_By_Tag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateTotalReset)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.ResetTimeOnAndCount Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateResetTimeOnAndCount)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.ExecuteDeviceRead Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateExecuteDeviceRead)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.SourceTagValueForBadQuality Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateSourceTagValueForBadQuality)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.IsOPCEnableCommTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateOPCEnableComm)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.IsDriverInterfaceEnableCommTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateDriverInterfaceEnableComm)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.IsQualityStatsResetByTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateQualityStatsReset)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.AlarmEnableWithTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateAlarmEnableWithTag)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.IsTargetTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.TargetTagValueUpdate)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.TableName Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateTableName)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.WhereString Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateWhereString)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.OrderByString Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateOrderByString)
                                        Else
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.TagClientValueUpdate)
                                        End If
                                        TagClientValue.AddTagParameter(ClientTagParameterPath, sourceClientTagValueDelegate)

                                        Dim tmpHash As HashSet(Of String)

                                        ' colTagClientTags maps the parameter path to its source
                                        ' paths; the runtime removal step for non-DB targets walks
                                        ' this map.
                                        If colTagClientTags.ContainsKey(ClientTagParameterPath) Then
                                            tmpHash = CType(colTagClientTags(ClientTagParameterPath), HashSet(Of String))
                                        Else
                                            tmpHash = New HashSet(Of String)
                                            colTagClientTags.Add(ClientTagParameterPath, tmpHash)
                                        End If

                                        If Not tmpHash.Contains(sourceTagPath) Then
                                            tmpHash.Add(sourceTagPath)
                                        End If
                                    End If
                                End If
                            End If

                        Else
                            ' No client value exists yet for this source. These branches mirror
                            ' the ones above but construct a new ClassTagClientValue with the
                            ' first delegate and add it under sourceTagPath.
                            If isDBTagsParam Or isDBAlarmLogTagsParam Or isDBAlarmNotificationTagsParam Or isDBReportTagsParam Or isDBRecipeTagsParam Or isDBDriverTagsParam Then
                                If isDBTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    tmpClassDB = FENREVELDataLog.DBs.GetDB(DBPath)
                                    If tmpClassDB IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassDB.DBEventTagUpdate)
                                        ' DB-type values are built with the target tag name as
                                        ' their second argument, while the parameter branches
                                        ' below pass ClientTagParameterPath.
                                        TagClientValue = New ClassTagClientValue(sourceTagPath, TagNames(index), sourceDBTagUpdateDelegate)
                                        colTagClientValues.Add(sourceTagPath, TagClientValue)
                                    End If
                                ElseIf isDBAlarmLogTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    tmpClassAlarmDB = FENREVELAlarmLog.AlarmDBs.GetDB(DBPath)
                                    If tmpClassAlarmDB IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassAlarmDB.DBEventTagUpdate)
                                        TagClientValue = New ClassTagClientValue(sourceTagPath, TagNames(index), sourceDBTagUpdateDelegate)
                                        colTagClientValues.Add(sourceTagPath, TagClientValue)
                                    End If
                                ElseIf isDBAlarmNotificationTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    SyncLock FENREVELAlarmNotification.AlarmNotifications.colNotifications
                                        If FENREVELAlarmNotification.AlarmNotifications.colNotifications.ContainsKey(DBPath) Then
                                            tmpClassAlarmNotification = CType(FENREVELAlarmNotification.AlarmNotifications.colNotifications(DBPath), ClassAlarmNotification)
                                            If tmpClassAlarmNotification IsNot Nothing Then
                                                sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassAlarmNotification.DBEventTagUpdate)
                                                TagClientValue = New ClassTagClientValue(sourceTagPath, TagNames(index), sourceDBTagUpdateDelegate)
                                                colTagClientValues.Add(sourceTagPath, TagClientValue)
                                            End If
                                        End If
                                    End SyncLock
                                ElseIf isDBReportTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    tmpClassReport = FENREVELReports.Reports.GetReport(DBPath)
                                    If tmpClassReport IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassReport.DBEventTagUpdate)
                                        TagClientValue = New ClassTagClientValue(sourceTagPath, TagNames(index), sourceDBTagUpdateDelegate)
                                        colTagClientValues.Add(sourceTagPath, TagClientValue)
                                    End If
                                ElseIf isDBRecipeTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    tmpClassRecipe = FENREVELRecipes.Recipes.GetRecipe(DBPath)
                                    If tmpClassRecipe IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassRecipe.DBEventTagUpdate)
                                        TagClientValue = New ClassTagClientValue(sourceTagPath, TagNames(index), sourceDBTagUpdateDelegate)
                                        colTagClientValues.Add(sourceTagPath, TagClientValue)
                                    End If
                                ElseIf isDBDriverTagsParam Then
                                    DBPath = tagName.Substring(41)
                                    tmpClassDriverRuntime = FENREVELDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(DBPath)
                                    If tmpClassDriverRuntime IsNot Nothing Then
                                        sourceDBTagUpdateDelegate = New ModuleCommon.DelegateDBEventTagUpdate(AddressOf tmpClassDriverRuntime.DBEventTagUpdate)
                                        TagClientValue = New ClassTagClientValue(sourceTagPath, TagNames(index), sourceDBTagUpdateDelegate)
                                        colTagClientValues.Add(sourceTagPath, TagClientValue)
                                    End If
                                End If

                                ' Same reverse-index bookkeeping as the branch for an existing
                                ' value.
                                Dim tmpHash2 As HashSet(Of String)

                                If colTagClientDBEvents.ContainsKey(TagNames(index)) Then
                                    tmpHash2 = CType(colTagClientDBEvents(TagNames(index)), HashSet(Of String))
                                Else
                                    tmpHash2 = New HashSet(Of String)
                                    colTagClientDBEvents.Add(TagNames(index), tmpHash2)
                                End If

                                If Not tmpHash2.Contains(sourceTagPath) Then
                                    tmpHash2.Add(sourceTagPath)
                                End If
                            Else
                                If ClientTagType = ClientTagValueUpdateType.CalcTagsAdded Then

                                    tmpParameter = FENREVELTags.GetTag_Parameter(ParameterTypeStrings(index), TagNames(index), referenceGroup, True)
                                    If tmpParameter IsNot Nothing Then
                                        sourceCalcTagUpdateDelegate = New ModuleCommon.DelegateCalcClientTagUpdateValues(AddressOf tmpParameter.CalcTagClientValueUpdate)
                                        ' The last constructor argument is False here and True for
                                        ' SetAlarmTextCalcTagsAdded, matching AddCalcTagParameter
                                        ' above.
                                        TagClientValue = New ClassTagClientValue(sourceTagPath, ClientTagParameterPath, sourceCalcTagUpdateDelegate, False)
                                        colTagClientValues.Add(sourceTagPath, TagClientValue)

                                        Dim tmpHashCalc As HashSet(Of String)

                                        If colTagClientCalcs.ContainsKey(ClientTagParameterPath) Then
                                            tmpHashCalc = CType(colTagClientCalcs(ClientTagParameterPath), HashSet(Of String))
                                        Else
                                            tmpHashCalc = New HashSet(Of String)
                                            colTagClientCalcs.Add(ClientTagParameterPath, tmpHashCalc)
                                        End If

                                        If Not tmpHashCalc.Contains(sourceTagPath) Then
                                            tmpHashCalc.Add(sourceTagPath)
                                        End If

                                    End If
                                ElseIf ClientTagType = ClientTagValueUpdateType.SetAlarmTextCalcTagsAdded Then

                                    tmpParameter = FENREVELTags.GetTag_Parameter(ParameterTypeStrings(index), TagNames(index), referenceGroup, True)
                                    If tmpParameter IsNot Nothing Then
                                        sourceCalcTagUpdateDelegate = New ModuleCommon.DelegateCalcClientTagUpdateValues(AddressOf tmpParameter.CalcTagClientValueUpdate)
                                        TagClientValue = New ClassTagClientValue(sourceTagPath, ClientTagParameterPath, sourceCalcTagUpdateDelegate, True)
                                        colTagClientValues.Add(sourceTagPath, TagClientValue)

                                        Dim tmpHashCalc As HashSet(Of String)

                                        If colTagClientCalcs.ContainsKey(ClientTagParameterPath) Then
                                            tmpHashCalc = CType(colTagClientCalcs(ClientTagParameterPath), HashSet(Of String))
                                        Else
                                            tmpHashCalc = New HashSet(Of String)
                                            colTagClientCalcs.Add(ClientTagParameterPath, tmpHashCalc)
                                        End If

                                        If Not tmpHashCalc.Contains(sourceTagPath) Then
                                            tmpHashCalc.Add(sourceTagPath)
                                        End If

                                    End If
                                Else
                                    tmpParameter = FENREVELTags.GetTag_Parameter(ParameterTypeStrings(index), TagNames(index), referenceGroup, True)
                                    If tmpParameter IsNot Nothing Then
                                        If ClientTagType = ClientTagValueUpdateType.SetAlarmText Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateAlarmText)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Active_By_Tag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateTotalActive)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Gain_By_Tag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateTotalGain)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.Total_Reset_By_Tag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateTotalReset)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.ResetTimeOnAndCount Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateResetTimeOnAndCount)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.ExecuteDeviceRead Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateExecuteDeviceRead)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.SourceTagValueForBadQuality Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateSourceTagValueForBadQuality)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.IsOPCEnableCommTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateOPCEnableComm)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.IsDriverInterfaceEnableCommTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateDriverInterfaceEnableComm)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.IsQualityStatsResetByTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateQualityStatsReset)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.AlarmEnableWithTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateAlarmEnableWithTag)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.IsTargetTag Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.TargetTagValueUpdate)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.TableName Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateTableName)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.WhereString Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateWhereString)
                                        ElseIf ClientTagType = ClientTagValueUpdateType.OrderByString Then
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.UpdateOrderByString)
                                        Else
                                            sourceClientTagValueDelegate = New ModuleCommon.DelegateClientTagUpdateValues(AddressOf tmpParameter.TagClientValueUpdate)
                                        End If
                                        TagClientValue = New ClassTagClientValue(sourceTagPath, ClientTagParameterPath, sourceClientTagValueDelegate)
                                        colTagClientValues.Add(sourceTagPath, TagClientValue)

                                        Dim tmpHash As HashSet(Of String)

                                        If colTagClientTags.ContainsKey(ClientTagParameterPath) Then
                                            tmpHash = CType(colTagClientTags(ClientTagParameterPath), HashSet(Of String))
                                        Else
                                            tmpHash = New HashSet(Of String)
                                            colTagClientTags.Add(ClientTagParameterPath, tmpHash)
                                        End If

                                        If Not tmpHash.Contains(sourceTagPath) Then
                                            tmpHash.Add(sourceTagPath)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' When runtime is already active, the new consumer gets the source's
                        ' current value and quality at once, with a timestamp of now in UTC or
                        ' local time depending on TimeStampIsUTC, so it does not wait for the next
                        ' change. Both the client value and the delegate must be non-Nothing.
                        If isDBTagsParam Or isDBAlarmLogTagsParam Or isDBAlarmNotificationTagsParam Or isDBReportTagsParam Or isDBRecipeTagsParam Or isDBDriverTagsParam Then
                            If RuntimeAlreadyActive Then
                                If TagClientValue IsNot Nothing And sourceDBTagUpdateDelegate IsNot Nothing Then
                                    If TimeStampIsUTC Then
                                        sourceDBTagUpdateDelegate(tagName, TagClientValue.Value, TagClientValue.Quality, Date.UtcNow)
                                    Else
                                        sourceDBTagUpdateDelegate(tagName, TagClientValue.Value, TagClientValue.Quality, Date.Now)
                                    End If
                                End If
                            End If
                        Else
                            ' Calculation delegates receive the source path; the fifth argument is
                            ' True only for SetAlarmTextCalcTagsAdded.
                            If ClientTagType = ClientTagValueUpdateType.CalcTagsAdded Then
                                If RuntimeAlreadyActive Then
                                    If TagClientValue IsNot Nothing And sourceCalcTagUpdateDelegate IsNot Nothing Then
                                        If TimeStampIsUTC Then
                                            sourceCalcTagUpdateDelegate(sourceTagPath, TagClientValue.Value, Date.UtcNow, TagClientValue.Quality, False, False)
                                        Else
                                            sourceCalcTagUpdateDelegate(sourceTagPath, TagClientValue.Value, Date.Now, TagClientValue.Quality, False, False)
                                        End If
                                    End If
                                End If
                            ElseIf ClientTagType = ClientTagValueUpdateType.SetAlarmTextCalcTagsAdded Then
                                If RuntimeAlreadyActive Then
                                    If TagClientValue IsNot Nothing And sourceCalcTagUpdateDelegate IsNot Nothing Then
                                        If TimeStampIsUTC Then
                                            sourceCalcTagUpdateDelegate(sourceTagPath, TagClientValue.Value, Date.UtcNow, TagClientValue.Quality, True, False)
                                        Else
                                            sourceCalcTagUpdateDelegate(sourceTagPath, TagClientValue.Value, Date.Now, TagClientValue.Quality, True, False)
                                        End If
                                    End If
                                End If
                            Else
                                If RuntimeAlreadyActive Then
                                    If TagClientValue IsNot Nothing And sourceClientTagValueDelegate IsNot Nothing Then
                                        If TimeStampIsUTC Then
                                            sourceClientTagValueDelegate(TagClientValue.Value, Date.UtcNow, TagClientValue.Quality)
                                        Else
                                            sourceClientTagValueDelegate(TagClientValue.Value, Date.Now, TagClientValue.Quality)
                                        End If
                                    End If
                                End If
                            End If

                        End If

                    End If
                Next

            End SyncLock

            ' Releases the raw-value tick by clearing the flags and setting ...Clr, which the tick
            ' waits on for up to ten seconds. This runs whether or not a pause was requested.
            AddClientTagsRequestForProcessAllClientRawValues = False
            OKToAddClientTagsForProcessAllClientRawValues = False
            OKToAddClientTagsForProcessAllClientRawValues = False
            m_Ev_AddCtAllClr.Set()

            ' After an addition during runtime, event tags are reprocessed and all client tag data
            ' for the given source tags is refreshed. This happens after the colTagClientValues
            ' lock has been released.
            If RuntimeAlreadyActive Then

                EventTagNeedsProcessing = True
                FENREVELEventTags.ProcessEventTags(False)

                AllClientTags.RefreshAllClientTagData(SourceTags, False)

            End If

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: AddClientTags: Main Exception: " & ex.Message)
            End If

            ' The error path releases the tick the same way, so the tick does not sit out the full
            ' ten-second wait.
            AddClientTagsRequestForProcessAllClientRawValues = False
            OKToAddClientTagsForProcessAllClientRawValues = False
            OKToAddClientTagsForProcessAllClientRawValues = False
            m_Ev_AddCtAllClr.Set()

        End Try

    End Sub

#End Region

#Region "Refresh All Clients"

    ''' <summary>
    ''' Asks each client tag collection that exists, and every web client collection under the
    ''' WebClientTagsHashtable lock, to refresh all its clients. Collections that were never set up
    ''' are Nothing and are skipped.
    ''' </summary>
    Friend Shared Sub RefreshAllClients()

        If AllClientTags IsNot Nothing Then
            AllClientTags.RefreshAllClients(False)
        End If

        If DataChangeClientTags IsNot Nothing Then
            DataChangeClientTags.RefreshAllClients(False)
        End If

        If DataRouteClientTags IsNot Nothing Then
            DataRouteClientTags.RefreshAllClients(False)
        End If

        If RecipeClientTags IsNot Nothing Then
            RecipeClientTags.RefreshAllClients(False)
        End If

        If DriverClientTags IsNot Nothing Then
            DriverClientTags.RefreshAllClients(False)
        End If

        SyncLock FENREVELWebComm.WebClientTagsHashtable
            For Each tmpClient As ClassClientTags In FENREVELWebComm.WebClientTagsHashtable.Values
                tmpClient.RefreshAllClients(False)
            Next
        End SyncLock


    End Sub

#End Region

#Region "Refresh client data"

    ''' <summary>
    ''' There is no Nothing check, so SetupDBDataChangeClient must have run first or this throws
    ''' NullReferenceException.
    ''' </summary>
    Friend Shared Sub RefreshTagsOnDataChangeClientTags(sourceTags As String())
        DataChangeClientTags.AddRefreshTags(sourceTags, False, "", "")
    End Sub

    ''' <summary>
    ''' Requires SetupDriverClient to have run first, for the same reason.
    ''' </summary>
    Friend Shared Sub RefreshTagsOnDriverClientTags(sourceTags As String())
        DriverClientTags.AddRefreshTags(sourceTags, False, "", "")
    End Sub

    ''' <summary>
    ''' Requires SetupRecipeClient to have run first. The instance GUID is passed through so that
    ''' the refresh is tied to that recipe client.
    ''' </summary>
    Friend Shared Sub RefreshTagsOnRecipeClientTags(sourceTags As String(), localInstanceGUID As String)
        RecipeClientTags.AddRefreshTags(sourceTags, False, localInstanceGUID, "")
    End Sub
#End Region

#Region "Sync Get Specific Client Tags Data"


    ''' <summary>
    ''' Public entry points that forward to the matching private local methods; those methods run
    ''' the security check, the startup delay check and the registration.
    ''' </summary>
    Friend Shared Sub SecureSyncRefreshClientTagDataWithWatchDogRate(SecUserName As String, SecPasswordEncrypted As String, NetworkNode_OPCSystemsInstanceGUID As String, Tags As String(), WatchDogRate As Integer, NewClientVersion As Integer, UseProtoBuf As Boolean)

        localSyncRefreshClientTagDataWithWatchDogRate(SecUserName, SecPasswordEncrypted, NetworkNode_OPCSystemsInstanceGUID, Tags, WatchDogRate, NewClientVersion, UseProtoBuf)

    End Sub

    Friend Shared Sub SecureSyncRefreshSpecificClientTagData(SecUserName As String, SecPasswordEncrypted As String, NetworkNode_OPCSystemsInstanceGUID As String, Tags As String(), NewClientVersion As Integer, UseProtoBuf As Boolean)

        localSyncRefreshSpecificClientTagData(SecUserName, SecPasswordEncrypted, NetworkNode_OPCSystemsInstanceGUID, Tags, NewClientVersion, UseProtoBuf)

    End Sub

    Friend Shared Sub SecureSyncRefreshSpecificClientTagDataWithWatchDogRate(SecUserName As String, SecPasswordEncrypted As String, NetworkNode_OPCSystemsInstanceGUID As String, Tags As String(), WatchDogRate As Integer, RefreshingAllTags As Boolean, NewClientVersion As Integer, UseProtoBuf As Boolean)

        localSyncRefreshSpecificClientTagDataWithWatchDogRate(SecUserName, SecPasswordEncrypted, NetworkNode_OPCSystemsInstanceGUID, Tags, WatchDogRate, RefreshingAllTags, NewClientVersion, UseProtoBuf)

    End Sub

#End Region

    ''' <summary>
    ''' Safe to call before SetupRecipeClient; it does nothing while RecipeClientTags is Nothing.
    ''' </summary>
    Friend Shared Sub RemoveRecipeGUIDFromClient(localInstanceGUID As String)

        If RecipeClientTags IsNot Nothing Then
            RecipeClientTags.RemoveGUID(localInstanceGUID)
        End If

    End Sub

#Region "Client ID Numbers"

    ''' <summary>
    ''' Returns a stable small integer for a client GUID. The first call for a GUID allocates the
    ''' next id and records both directions; later calls return the same id, so GUIDs a, b, a get 1,
    ''' 2, 1. Nothing in this class removes entries, so ids are not reused.
    ''' </summary>
    Friend Shared Function GetClientIDNumber(localGUID As String) As Integer
        Dim tmpNum As Integer = 0
        SyncLock ClientIDsRequested
            If ClientIDsRequested.ContainsKey(localGUID) Then
                tmpNum = CInt(ClientIDsRequested(localGUID))
                Return tmpNum
            Else
                ClientIDsHighestID += 1
                ClientIDsRequested.Add(localGUID, ClientIDsHighestID)
                ' If the reverse key already exists it is overwritten rather than added, so a
                ' duplicate cannot make Add throw.
                If ClientIDsRequestedKeyAsNumber.ContainsKey(ClientIDsHighestID) Then
                    ClientIDsRequestedKeyAsNumber(ClientIDsHighestID) = localGUID
                Else
                    ClientIDsRequestedKeyAsNumber.Add(ClientIDsHighestID, localGUID)
                End If
                tmpNum = ClientIDsHighestID
            End If
        End SyncLock
        Return tmpNum
    End Function

#End Region

#Region "Handle All Client Tag Changes"

    ''' <summary>
    ''' Runs on whatever thread raises ValuesChanged. It only enqueues and leaves the work to the
    ''' ProcessAllClientRawValues tick; the user/password key is not used.
    ''' </summary>
    Private Shared Sub AllClientTags_ValuesChanged(values As Object(), UserNameAndPasswordKey As String)
        AllClientRawValuesQueue.Enqueue(values)
    End Sub

#End Region

#Region "Process All Client Tag Change Values"

    ''' <summary>
    ''' Timer callback that first services pending configuration handshakes in a fixed order. It
    ''' then applies every queued raw value batch to colTagClientValues, runs calculation delegates
    ''' once per changed source tag, and moves calculation outputs into the queues read by the
    ''' chart, data log and client tag stages. Each handshake can block this thread for up to ten
    ''' seconds, so with all eleven pending a single tick can take about 110 seconds before any
    ''' value is processed.
    ''' </summary>
    Private Shared Sub ProcessAllClientRawValues(ByVal state As Object)
        ' The flag is tested and set under the lock, so only one callback at a time gets
        ' startThisTick True.
        Dim startThisTick As Boolean = False
        SyncLock m_InProcessAllClientRawValuesLock
            If m_InProcessAllClientRawValues = False Then
                m_InProcessAllClientRawValues = True
                startThisTick = True
            End If
        End SyncLock
        If startThisTick Then 'this checks to make sure we are not overrunning ourself

            Dim IncludeTransaction As Boolean = False
            Dim startTime As Stopwatch
            Dim strTransMain As StringBuilder
            Dim elapsedStep As Long = 0
            Dim elapsedStepTotal As Long

            ' Timing and transaction text are built only when runtime transaction logging is on;
            ' otherwise startTime and strTransMain stay Nothing. Every later use of them is
            ' guarded by IncludeTransaction.
            If FENREVELLogs.m_LogTransactionsSystemRuntime Then
                IncludeTransaction = True
                startTime = New Stopwatch
                startTime.Start()
                strTransMain = New StringBuilder
            End If

            FENREVELProcess.ThreadCountProcessAllClientRawValues += 1

            ' True while the tick may be parked in handshakes, and False again once they are
            ' finished.
            DisableThreadReportingProcessAllClientRawValues = True

            ' CSV import handshake; its flags and events are owned by FENREVELTags, but it is
            ' serviced first here.
            If FENREVELTags.TagCSVImportRequestForProcessAllClientRawValues = True Then
                FENREVELTags.OKToTagCSVImportForProcessAllClientRawValues = True
                FENREVELTags.m_Ev_CSVImpAllSet.Set()
                FENREVELTags.m_Ev_CSVImpAllClr.Wait(10000)
                FENREVELTags.m_Ev_CSVImpAllClr.Reset()
                FENREVELTags.OKToTagCSVImportForProcessAllClientRawValues = False
            End If


            ' Single-tag set handshake; it follows the same Set, wait and Reset sequence.
            If SetTagFromSingleRequestForProcessAllClientRawValues = True Then
                OKToSetTagFromSingleForProcessAllClientRawValues = True
                m_Ev_SetTagAllSet.Set()
                m_Ev_SetTagAllClr.Wait(10000)
                m_Ev_SetTagAllClr.Reset()
            End If


            ' Tag configuration handshake.
            If TagConfigRequestForProcessAllClientRawValues = True Then
                OKToTagConfigForProcessAllClientRawValues = True
                m_Ev_TgCfgAllSet.Set()
                m_Ev_TgCfgAllClr.Wait(10000)
                m_Ev_TgCfgAllClr.Reset()
                OKToTagConfigForProcessAllClientRawValues = False
            End If


            ' Add-tag-with-parameters handshake.
            If AddTagWithParametersProcessAllClientRawValues = True Then
                OKToAddTagWithParametersForProcessAllClientRawValues = True
                m_Ev_AddTWPAllSet.Set()
                m_Ev_AddTWPAllClr.Wait(10000)
                m_Ev_AddTWPAllClr.Reset()
                OKToAddTagWithParametersForProcessAllClientRawValues = False
            End If

            ' Client host request handshake, whose flags and events are declared outside this
            ' class.
            If ClientHostProcessRequestFlag = True Then
                OKToProcessClientHostRequestsFlag = True
                m_Ev_ClntHstSet.Set()
                m_Ev_ClntHstClr.Wait(10000)
                m_Ev_ClntHstClr.Reset()
                OKToProcessClientHostRequestsFlag = False

            End If


            ' Runtime stop handshake.
            If StopActualRuntimeRequestForProcessAllClientRawValues = True Then
                OKToStopActualRuntimeForProcessAllClientRawValues = True
                m_Ev_StopAllSet.Set()
                m_Ev_StopAllClr.Wait(10000)
                m_Ev_StopAllClr.Reset()
                OKToStopActualRuntimeForProcessAllClientRawValues = False
            End If

            ' Grants the pause that AddClientTags asked for; AddClientTags ends it by setting
            ' m_Ev_AddCtAllClr.
            If AddClientTagsRequestForProcessAllClientRawValues = True Then
                OKToAddClientTagsForProcessAllClientRawValues = True
                m_Ev_AddCtAllSet.Set()
                m_Ev_AddCtAllClr.Wait(10000)
                m_Ev_AddCtAllClr.Reset()
                OKToAddClientTagsForProcessAllClientRawValues = False
            End If


            ' Grants the remove-client-tags pause.
            If RemoveClientTagsRequestForProcessAllClientRawValues = True Then
                OKToRemoveClientTagsForProcessAllClientRawValues = True
                m_Ev_RmCtAllSet.Set()
                m_Ev_RmCtAllClr.Wait(10000)
                m_Ev_RmCtAllClr.Reset()
                OKToRemoveClientTagsForProcessAllClientRawValues = False
            End If


            ' Grants the master start pause.
            If ProcessValuesMasterStartRuntimeRequestForProcessAllClientRawValues = True Then
                OKToProcessValuesMasterStartRuntimeForProcessAllClientRawValues = True
                m_Ev_PVMSRSet.Set()
                m_Ev_PVMSRClr.Wait(10000)
                m_Ev_PVMSRClr.Reset()
                OKToProcessValuesMasterStartRuntimeForProcessAllClientRawValues = False
            End If

            ' Grants the event tag processing pause.
            If ProcessEventTags01RequestForProcessAllClientRawValues = True Then
                OKToProcessEventTags01ForProcessAllClientRawValues = True
                m_Ev_PEvT1Set.Set()
                m_Ev_PEvT1Clr.Wait(10000)
                m_Ev_PEvT1Clr.Reset()
                OKToProcessEventTags01ForProcessAllClientRawValues = False
            End If


            ' Grants the local tag removal pause, the last handshake before values are processed.
            If localRemoveTagProcessRequestForProcessAllClientRawValues = True Then
                OKTolocalRemoveTagProcessForProcessAllClientRawValues = True
                m_Ev_lRmTPSet.Set()
                m_Ev_lRmTPClr.Wait(10000)
                m_Ev_lRmTPClr.Reset()
                OKTolocalRemoveTagProcessForProcessAllClientRawValues = False
            End If

            ' Records how long the handshake phase took, as the baseline for the phase timings
            ' below.
            If IncludeTransaction = True Then
                strTransMain.AppendLine("ProcessAllClientRawValues: ")
                strTransMain.Append("   Time for config check: ")
                elapsedStep = startTime.ElapsedMilliseconds
                strTransMain.Append(elapsedStep.ToString("0"))
                strTransMain.AppendLine(" ms")
            End If

            ' The tick counter wraps back to 1 once it passes 100000.
            If m_ProcessAllClientRawValuesCount > 100000 Then
                m_ProcessAllClientRawValuesCount = 1
            Else
                m_ProcessAllClientRawValuesCount += 1
            End If

            DisableThreadReportingProcessAllClientRawValues = False
            LastProcessAllClientRawValuesStep = 1

            Dim tmpStr1 As String = " Routine: ProcessAllClientRawValues: Time: " & Date.Now.ToString("MM/dd/yyyy HH:mm:ss.fff")

            Try
                Dim total As Long = 0
                Dim tmpList1 As New List(Of Object)
                Dim tmpList1Obj As Object
                ' The queue is drained into a list first, so values enqueued while this tick runs
                ' wait for the next tick instead of making this one longer.
                While AllClientRawValuesQueue.TryDequeue(tmpList1Obj)
                    tmpList1.Add(tmpList1Obj)
                End While

                ' When nothing was queued, the value and calculation passes are skipped and the
                ' tick goes straight to forwarding calculated outputs.
                Dim tmpArray1 As Object() = tmpList1.ToArray

                If tmpArray1.Length > 0 Then

                    LastProcessAllClientRawValuesStep = 2
                    Dim count As Integer = 0
                    Dim dCount As Integer
                    Dim tmpArray2 As Object()

                    Dim calcTagsChanged As New List(Of Object)
                    Dim sourceTagsNeedingProcessing As New List(Of Object)
                    Dim sourceTagsNeedingValueUpdates As New List(Of Object)

                    Dim sourceClientTagDeliveries As New Dictionary(Of String, Object)

                    Dim tag As String
                    Dim value As Object
                    Dim needstobeprocessed As Boolean
                    Dim timestamp As Date
                    Dim quality As Short

                    LastProcessAllClientRawValuesStep = 3

                    ' Held for the whole batch; AddClientTags holds the same lock while it
                    ' registers.
                    SyncLock colTagClientValues

                        For Each rawValueArray In tmpArray1

                            tmpArray2 = CType(rawValueArray, Object())

                            ' Each queued Object() is a flat run of five-element records: tag,
                            ' value, needs-processing flag, timestamp and quality. A 15-element
                            ' array gives three records, read at offsets 0, 5 and 10.
                            dCount = tmpArray2.GetLength(0) / 5
                            total += dCount

                            If dCount > 0 Then

                                count += dCount
                                LastProcessAllClientRawValuesStep = 4

                                For i = 0 To dCount - 1

                                    tag = CType(tmpArray2(i * 5), String)
                                    value = tmpArray2(i * 5 + 1)
                                    needstobeprocessed = CType(tmpArray2(i * 5 + 2), Boolean)
                                    timestamp = CType(tmpArray2(i * 5 + 3), Date)
                                    quality = CType(tmpArray2(i * 5 + 4), Short)

                                    ' Empty tag names are skipped, and tags with no registered
                                    ' ClassTagClientValue are ignored.
                                    If tag <> "" Then
                                        LastProcessAllClientRawValuesStep = 5
                                        Try
                                            Dim tmpClientValue As ClassTagClientValue

                                            If colTagClientValues.ContainsKey(tag) Then

                                                LastProcessAllClientRawValuesStep = 51
                                                tmpClientValue = CType(colTagClientValues(tag), ClassTagClientValue)

                                                ' Only source tags with a calculation delegate are
                                                ' collected, keyed by tag, so a later record in the
                                                ' same tick replaces an earlier one. Calculations
                                                ' therefore see only the last value of each tag per
                                                ' tick. ServiceTimeUpdate is never passed to
                                                ' calculations.
                                                If tmpClientValue.HasACalcDelegate() Then
                                                    LastProcessAllClientRawValuesStep = 52
                                                    If tag <> "ServiceTimeUpdate" Then
                                                        LastProcessAllClientRawValuesStep = 53
                                                        If sourceClientTagDeliveries.ContainsKey(tag) Then
                                                            sourceClientTagDeliveries(tag) = New ClassClientTagData(tag, value, needstobeprocessed, timestamp, quality)
                                                        Else
                                                            sourceClientTagDeliveries.Add(tag, New ClassClientTagData(tag, value, needstobeprocessed, timestamp, quality))
                                                        End If
                                                    End If
                                                End If

                                                LastProcessAllClientRawValuesStep = 54
                                                ' Plain value updates are applied to every record in
                                                ' order, including records that a later one in the
                                                ' same tick supersedes.
                                                tmpClientValue.UpdateValue(value, needstobeprocessed)

                                                LastProcessAllClientRawValuesStep = 55
                                                tmpClientValue.UpdateDelValues(value, timestamp, needstobeprocessed)

                                                LastProcessAllClientRawValuesStep = 56
                                            End If

                                            LastProcessAllClientRawValuesStep = 57
                                        Catch ex As Exception
                                            ' A failure on one tag is recorded only in the
                                            ' transaction text, and the loop continues with the
                                            ' next record.
                                            LastProcessAllClientRawValuesStep = 58
                                            If IncludeTransaction Then
                                                strTransMain.Append(" *** Error updating Tag: ")
                                                strTransMain.AppendLine(tag)
                                                strTransMain.Append("  Exception: ")
                                                strTransMain.AppendLine(ex.Message)
                                            End If
                                        End Try
                                        LastProcessAllClientRawValuesStep = 6

                                    End If
                                Next
                                LastProcessAllClientRawValuesStep = 7

                                LastProcessAllClientRawValuesStep = 9
                            End If

                        Next
                    End SyncLock

                    If IncludeTransaction = True Then
                        strTransMain.Append(" Number of values to process: ")
                        strTransMain.AppendLine(count.ToString("#,#"))
                        strTransMain.Append("   Time for process values: ")
                        ' elapsedStep marks the end of the previous phase, so each phase's time is
                        ' the difference since that mark.
                        elapsedStepTotal = startTime.ElapsedMilliseconds - elapsedStep
                        elapsedStep = startTime.ElapsedMilliseconds
                        strTransMain.Append(elapsedStepTotal.ToString("0"))
                        strTransMain.AppendLine(" ms")

                        track_speed_values_time += elapsedStepTotal
                        track_speed_values_counts += 1

                        strTransMain.Append("    Avg: ")
                        strTransMain.Append(CDbl(track_speed_values_time / track_speed_values_counts).ToString("0.00"))
                        strTransMain.AppendLine(" ms")
                    End If

                    Dim sourceClientTagDeliveriesCount As Integer = 0

                    ' Calculation pass: one UpdateCalcValue call per distinct source tag under the
                    ' same lock. A failure is logged and the next tag is processed.
                    If sourceClientTagDeliveries.Count > 0 Then

                        LastProcessAllClientRawValuesStep = 8

                        'ok we have a list of the source tag values that have changed with timestamps, quality, etc

                        SyncLock ModuleCommon.colTagClientValues

                            For Each ClientTagDataItem As ClassClientTagData In sourceClientTagDeliveries.Values

                                Try

                                    ' Checked again because the lock was released between the
                                    ' value pass and this pass.
                                    If colTagClientValues.ContainsKey(ClientTagDataItem.TagName) Then
                                        CType(colTagClientValues(ClientTagDataItem.TagName), ClassTagClientValue).UpdateCalcValue(ClientTagDataItem.TagName, ClientTagDataItem.Value, ClientTagDataItem.TimeStamp, ClientTagDataItem.Quality)
                                        sourceClientTagDeliveriesCount += 1
                                    End If

                                Catch ex As Exception

                                    If FENREVELLogs.m_LogErrors Then
                                        FENREVELLogs.LogError("ModuleOPCSystems: ProcessAllClientRawValues: CalcUpdateDelegate Exception: " & ex.Message)
                                    End If

                                End Try

                            Next

                        End SyncLock

                    End If

                    If IncludeTransaction = True Then

                        strTransMain.Append(" Number of calculation source tags to process: ")
                        strTransMain.AppendLine(sourceClientTagDeliveriesCount.ToString("#,#"))

                        strTransMain.Append("   Time for process calcs: ")

                        Dim stepElapsed = startTime.ElapsedMilliseconds - elapsedStep
                        strTransMain.Append(stepElapsed.ToString)
                        strTransMain.AppendLine(" ms")
                        elapsedStep = startTime.ElapsedMilliseconds

                        track_speed_calc_time += stepElapsed
                        track_speed_calc_counts += 1

                        strTransMain.Append("    Avg: ")
                        strTransMain.Append(CDbl(track_speed_calc_time / track_speed_calc_counts).ToString("0.00"))
                        strTransMain.AppendLine(" ms")

                    End If

                End If

                LastProcessAllClientRawValuesStep = 12

                ' The CalcSource queues are copied into arrays, cleared, and their items passed on
                ' to the queues named FromProcessAllClientRawValues, which the later stages read.
                If ModuleCommon.CalcSource_chartDataQueue.Count > 0 Then
                    Dim CalcSource_chartData(ModuleCommon.CalcSource_chartDataQueue.Count - 1) As ClassTagData
                    ModuleCommon.CalcSource_chartDataQueue.CopyTo(CalcSource_chartData, 0)
                    ModuleCommon.CalcSource_chartDataQueue.Clear()

                    For Each item In CalcSource_chartData
                        ModuleCommon.chartDataFromProcessAllClientRawValuesQueue.Enqueue(item)
                    Next
                End If

                LastProcessAllClientRawValuesStep = 13

                ' Same copy-and-clear forwarding for calculated data log entries.
                If ModuleCommon.CalcSource_logDataQueue.Count > 0 Then
                    Dim CalcSource_logData(ModuleCommon.CalcSource_logDataQueue.Count - 1) As ClassLogDataSource
                    ModuleCommon.CalcSource_logDataQueue.CopyTo(CalcSource_logData, 0)
                    ModuleCommon.CalcSource_logDataQueue.Clear()

                    ' The data log queue is locked while it is being filled.
                    SyncLock FENREVELDataLog.logDataFromProcessAllClientRawValuesQueue
                        For Each item In CalcSource_logData
                            FENREVELDataLog.logDataFromProcessAllClientRawValuesQueue.Enqueue(item)
                        Next
                    End SyncLock

                End If

                LastProcessAllClientRawValuesStep = 1401

                ' CalcSource_clientTagsDataQueueHasItems is a cheap flag checked before the queue
                ' is touched. It is cleared both after a copy and when the queue turns out to be
                ' empty, so it becomes True again only when something sets it anew.
                If ModuleCommon.CalcSource_clientTagsDataQueueHasItems Then
                    LastProcessAllClientRawValuesStep = 1402

                    If ModuleCommon.CalcSource_clientTagsDataQueue.Count > 0 Then
                        LastProcessAllClientRawValuesStep = 15

                        LastProcessAllClientRawValuesStep = 16

                        Dim CalcSource_clientTagsData(ModuleCommon.CalcSource_clientTagsDataQueue.Count - 1) As ClassClientTagDataSource
                        LastProcessAllClientRawValuesStep = 17

                        ModuleCommon.CalcSource_clientTagsDataQueue.CopyTo(CalcSource_clientTagsData, 0)
                        LastProcessAllClientRawValuesStep = 18

                        ModuleCommon.CalcSource_clientTagsDataQueue.Clear()

                        ModuleCommon.CalcSource_clientTagsDataQueueHasItems = False
                        LastProcessAllClientRawValuesStep = 19

                        LastProcessAllClientRawValuesStep = 20

                        LastProcessAllClientRawValuesStep = 21

                        For Each item In CalcSource_clientTagsData
                            ' These items become the third of the sources that
                            ' ProcessClientTagValues merges.
                            ModuleCommon.clientTagsDataFromProcessAllClientRawValuesQueue.Enqueue(item)
                        Next

                        LastProcessAllClientRawValuesStep = 22
                        LastProcessAllClientRawValuesStep = 23

                    Else
                        ModuleCommon.CalcSource_clientTagsDataQueueHasItems = False
                    End If
                End If

                ' The transaction entry is written only for ticks longer than 2 ms, which keeps
                ' short ticks out of the log.
                If IncludeTransaction AndAlso startTime.ElapsedMilliseconds > 2 Then
                    strTransMain.Append("   Time for queuing values: ")
                    strTransMain.Append((startTime.ElapsedMilliseconds - elapsedStep).ToString)
                    strTransMain.AppendLine(" ms")
                    strTransMain.AppendLine()
                    FENREVELLogs.LogTransaction(strTransMain.ToString)
                End If

                LastProcessAllClientRawValuesStep = 24

                LastProcessAllClientRawValuesStep = 26

            Catch ex As Exception

                ' ErrorIndex is LastProcessAllClientRawValuesStep, the last marker reached before
                ' the exception.
                If FENREVELLogs.m_LogErrors Then
                    FENREVELLogs.LogError("ModuleOPCSystems: ProcessAllClientRawValues: Main Exception: ErrorIndex: " & LastProcessAllClientRawValuesStep.ToString & " Exception: " & ex.Message)
                End If

            End Try

            ' Cleared once the tick's Try block is done, including when it ended in a logged
            ' exception, so that later ticks can start.
            m_InProcessAllClientRawValues = False
        End If
    End Sub

#End Region

#Region "Handle Client Tag Change Values"

    ''' <summary>
    ''' Each of these four handlers only queues the raw values for its own collection; the
    ''' user/password key is ignored.
    ''' </summary>
    Private Shared Sub DataChangeClientTags_ValuesChanged(values As Object(), UserNameAndPasswordKey As String)
        DataChangeRawValuesQueue.Enqueue(values)
    End Sub

    Private Shared Sub DataRouteClientTags_ValuesChanged(values As Object(), UserNameAndPasswordKey As String)
        DataRouteRawValuesQueue.Enqueue(values)
    End Sub

    Private Shared Sub DriverClientTags_ValuesChanged(values As Object(), UserNameAndPasswordKey As String)
        DriverRawValuesQueue.Enqueue(values)
    End Sub

    Private Shared Sub RecipeClientTags_ValuesChanged(values As Object(), UserNameAndPasswordKey As String)
        RecipeRawValuesQueue.Enqueue(values)
    End Sub


#End Region

#Region "Local Sync Get Tag Data"

#Region "Local Sync Refresh Client Tag Data With WatchDogRate"

    ''' <summary>
    ''' Security runs first: CheckReadTags returns the tags the user may read and puts the refused
    ''' ones into SecurityFailedTags. A Nothing result, or a runtime still inside its start delay,
    ''' ends the call with nothing registered. Otherwise the allowed tags are registered through
    ''' RefreshClientTags, and the refused ones are marked bad on the connection if it exists.
    ''' </summary>
    Private Shared Sub localSyncRefreshClientTagDataWithWatchDogRate(SecUserName As String, SecPasswordEncrypted As String, NetworkNode_OPCSystemsInstanceGUID As String, Tags As String(), WatchDogRate As Integer, NewClientVersion As Integer, UseProtoBuf As Boolean)
        Try

            Dim SecurityFailedTags() As ClassClientTagDataSource

            Dim NetworkNodeIsMQT As Boolean = False
            ' For nodes whose GUID contains FENREVEL_MQTT_FENREVEL, CheckReadTags is called with
            ' that condition flagged.
            If NetworkNode_OPCSystemsInstanceGUID.Contains("FENREVEL_MQTT_FENREVEL") Then
                NetworkNodeIsMQT = True
            End If

            Dim LocalMasterOverride As Boolean = False

            Tags = FENREVELSecurity.Securities.CheckReadTags(SecUserName, SecPasswordEncrypted, Tags, SecurityFailedTags, NetworkNode_OPCSystemsInstanceGUID, True, NetworkNodeIsMQT, LocalMasterOverride)

            If Tags Is Nothing Then Exit Sub

            ' Checked after the security call, so a request during startup still runs the check
            ' but registers nothing.
            If FENREVELRuntime.StartDelayCount < FENREVELRuntime.StartDelayTarget Then
                Exit Sub
            End If

            RefreshClientTags(NetworkNode_OPCSystemsInstanceGUID, Tags, True, WatchDogRate, SecUserName, NewClientVersion, UseProtoBuf)

            ' SetTagsAsBad runs after registration, so a connection that was just created already
            ' exists to receive the bad-quality entries. An empty GUID has no connection to mark.
            If SecurityFailedTags IsNot Nothing Then
                If NetworkNode_OPCSystemsInstanceGUID <> "" Then
                    SyncLock colClientTagsHostData
                        If colClientTagsHostData.ContainsKey(NetworkNode_OPCSystemsInstanceGUID) Then
                            DirectCast(colClientTagsHostData(NetworkNode_OPCSystemsInstanceGUID), ClassClientTagsHostData).SetTagsAsBad(SecurityFailedTags)
                        End If
                    End SyncLock
                End If
            End If

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localSyncRefreshClientTagDataWithWatchDogRate: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

#End Region

#Region "Local Sync Refresh Client Tag Data"

    ''' <summary>
    ''' Same sequence, but it registers through RefreshSpecificClientTags with a fixed watchdog rate
    ''' of 5, RefreshingAllTags True and OldVersionCalling True. That combination creates a missing
    ''' connection but never asks an existing one for a full refresh.
    ''' </summary>
    Private Shared Sub localSyncRefreshSpecificClientTagData(SecUserName As String, SecPasswordEncrypted As String, NetworkNode_OPCSystemsInstanceGUID As String, Tags As String(), NewClientVersion As Integer, UseProtoBuf As Boolean)
        Try

            Dim SecurityFailedTags() As ClassClientTagDataSource

            Dim NetworkNodeIsMQT As Boolean = False
            If NetworkNode_OPCSystemsInstanceGUID.Contains("FENREVEL_MQTT_FENREVEL") Then
                NetworkNodeIsMQT = True
            End If

            Dim LocalMasterOverride As Boolean = False

            Tags = FENREVELSecurity.Securities.CheckReadTags(SecUserName, SecPasswordEncrypted, Tags, SecurityFailedTags, NetworkNode_OPCSystemsInstanceGUID, True, NetworkNodeIsMQT, LocalMasterOverride)

            If Tags Is Nothing Then Exit Sub

            If FENREVELRuntime.StartDelayCount < FENREVELRuntime.StartDelayTarget Then
                Exit Sub
            End If

            RefreshSpecificClientTags(NetworkNode_OPCSystemsInstanceGUID, Tags, True, 5, True, True, SecUserName, NewClientVersion, UseProtoBuf)

            If SecurityFailedTags IsNot Nothing Then
                If NetworkNode_OPCSystemsInstanceGUID <> "" Then
                    SyncLock colClientTagsHostData
                        If colClientTagsHostData.ContainsKey(NetworkNode_OPCSystemsInstanceGUID) Then
                            DirectCast(colClientTagsHostData(NetworkNode_OPCSystemsInstanceGUID), ClassClientTagsHostData).SetTagsAsBad(SecurityFailedTags)
                        End If
                    End SyncLock
                End If
            End If

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localSyncRefreshSpecificClientTagData: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

#End Region

#Region "Local Sync Refresh Specific Client Tag Data With WatchDogRate"

    ''' <summary>
    ''' Variant in which the caller sets the watchdog rate and RefreshingAllTags, with
    ''' OldVersionCalling False. RefreshingAllTags True therefore both creates a missing connection
    ''' and asks an existing one that is not DBDataChange or Driver_Service for a full refresh.
    ''' </summary>
    Private Shared Sub localSyncRefreshSpecificClientTagDataWithWatchDogRate(SecUserName As String, SecPasswordEncrypted As String, NetworkNode_OPCSystemsInstanceGUID As String, Tags As String(), WatchDogRate As Integer, RefreshingAllTags As Boolean, NewClientVersion As Integer, UseProtoBuf As Boolean)
        Try

            Dim SecurityFailedTags() As ClassClientTagDataSource

            Dim NetworkNodeIsMQT As Boolean = False
            If NetworkNode_OPCSystemsInstanceGUID.Contains("FENREVEL_MQTT_FENREVEL") Then
                NetworkNodeIsMQT = True
            End If

            Dim LocalMasterOverride As Boolean = False

            Tags = FENREVELSecurity.Securities.CheckReadTags(SecUserName, SecPasswordEncrypted, Tags, SecurityFailedTags, NetworkNode_OPCSystemsInstanceGUID, True, NetworkNodeIsMQT, LocalMasterOverride)

            If Tags Is Nothing Then Exit Sub

            If FENREVELRuntime.StartDelayCount < FENREVELRuntime.StartDelayTarget Then
                Exit Sub
            End If

            RefreshSpecificClientTags(NetworkNode_OPCSystemsInstanceGUID, Tags, True, WatchDogRate, RefreshingAllTags, False, SecUserName, NewClientVersion, UseProtoBuf)

            If SecurityFailedTags IsNot Nothing Then
                If NetworkNode_OPCSystemsInstanceGUID <> "" Then
                    SyncLock colClientTagsHostData
                        If colClientTagsHostData.ContainsKey(NetworkNode_OPCSystemsInstanceGUID) Then
                            DirectCast(colClientTagsHostData(NetworkNode_OPCSystemsInstanceGUID), ClassClientTagsHostData).SetTagsAsBad(SecurityFailedTags)
                        End If
                    End SyncLock
                End If
            End If

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localSyncRefreshSpecificClientTagDataWithWatchDogRate: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Used by CheckForClientRefresh. It registers through RefreshSpecificClientTagsWithAllTags and
    ''' carries tag indexes, the full tag list, the packet version and the post-only-latest flag.
    ''' </summary>
    Private Shared Sub localRefreshClientTagData(SecUserName As String, SecPasswordEncrypted As String, NetworkNode_OPCSystemsInstanceGUID As String, RefreshTags As String(), TagIndexes As Integer(), AllTags As String(), WatchDogRate As Integer, RefreshingAllTags As Boolean, RequestedPacketVersion As Integer, PostOnlyLatestValue As Boolean, NewClientVersion As Integer, UseProtobuf As Boolean, localMasterOverride As Boolean)
        Try

            Dim SecurityFailedTags() As ClassClientTagDataSource
            Dim tmpMasterOverride As Boolean = False

            ' The MQTT check here overwrites the localMasterOverride parameter. That parameter
            ' then goes into the CheckReadTags slot that the other variants fill from
            ' NetworkNodeIsMQT, and tmpMasterOverride takes the last slot.
            If NetworkNode_OPCSystemsInstanceGUID.Contains("FENREVEL_MQTT_FENREVEL") Then
                localMasterOverride = True
            End If

            RefreshTags = FENREVELSecurity.Securities.CheckReadTags(SecUserName, SecPasswordEncrypted, RefreshTags, SecurityFailedTags, NetworkNode_OPCSystemsInstanceGUID, True, localMasterOverride, tmpMasterOverride)

            If RefreshTags Is Nothing Then Exit Sub

            If FENREVELRuntime.StartDelayCount < FENREVELRuntime.StartDelayTarget Then
                Exit Sub
            End If

            RefreshSpecificClientTagsWithAllTags(NetworkNode_OPCSystemsInstanceGUID, RefreshTags, TagIndexes, AllTags, True, WatchDogRate, RefreshingAllTags, False, RequestedPacketVersion, PostOnlyLatestValue, SecUserName, NewClientVersion, UseProtobuf)

            If SecurityFailedTags IsNot Nothing Then
                If NetworkNode_OPCSystemsInstanceGUID <> "" Then
                    SyncLock colClientTagsHostData
                        If colClientTagsHostData.ContainsKey(NetworkNode_OPCSystemsInstanceGUID) Then
                            DirectCast(colClientTagsHostData(NetworkNode_OPCSystemsInstanceGUID), ClassClientTagsHostData).SetTagsAsBad(SecurityFailedTags)
                        End If
                    End SyncLock
                End If
            End If

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localRefreshClientTagData: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

#End Region

#Region "Refresh Client Tags"


    ''' <summary>
    ''' Creates or updates the connection entry for the given key. An existing entry gets the new
    ''' watchdog rate and user, and its tag list is refreshed. A new entry is created with packet
    ''' version 1, no tag indexes and PostOnlyLatestValue False, then stored.
    ''' </summary>
    Private Shared Sub RefreshClientTags(NetworkNode_OPCSystemsInstanceGUID As String, Tags As String(), SyncConnection As Boolean, WatchDogRate As Integer, UserName As String, NewClientVersion As Integer, UseProtoBuf As Boolean)

        Try

            Dim tmpClientTagsHostData As ClassClientTagsHostData

            Dim NetworkNode_Key As String = NetworkNode_OPCSystemsInstanceGUID

            SyncLock colClientTagsHostData

                If colClientTagsHostData.ContainsKey(NetworkNode_Key) Then
                    tmpClientTagsHostData = CType(colClientTagsHostData(NetworkNode_Key), ClassClientTagsHostData)
                    tmpClientTagsHostData.WatchdogRate = WatchDogRate
                    tmpClientTagsHostData.UserLoggedIn = UserName
                    tmpClientTagsHostData.RefreshClientTags(Tags)
                Else
                    tmpClientTagsHostData = New ClassClientTagsHostData(NetworkNode_OPCSystemsInstanceGUID, Tags, Nothing, 1, False, UserName, NewClientVersion, UseProtoBuf)
                    tmpClientTagsHostData.SyncConnection = SyncConnection
                    tmpClientTagsHostData.WatchdogRate = WatchDogRate
                    colClientTagsHostData.Add(NetworkNode_Key, tmpClientTagsHostData)
                End If
            End SyncLock

            ' Runs under a separate lock after the connection lock is released. Each non-empty tag
            ' is added once with the value False; a tag that is already present keeps its current
            ' value.
            SyncLock ModuleCommon.TagsToRefreshFromClientsHashTable

                Dim Tag As String

                For Each Tag In Tags
                    If Tag <> "" Then
                        If ModuleCommon.TagsToRefreshFromClientsHashTable.ContainsKey(Tag) = False Then
                            ModuleCommon.TagsToRefreshFromClientsHashTable.Add(Tag, False)
                        End If
                    End If
                Next
            End SyncLock

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleOPCSystems: RefreshClientTags: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

#End Region

#Region "Refresh Specific Client Tags"

    ''' <summary>
    ''' Like RefreshClientTags, but an unknown connection is created only when RefreshingAllTags is
    ''' True. Otherwise the call returns before any tags are queued for refresh.
    ''' </summary>
    Private Shared Sub RefreshSpecificClientTags(NetworkNode_OPCSystemsInstanceGUID As String, Tags As String(), SyncConnection As Boolean, WatchDogRate As Integer, RefreshingAllTags As Boolean, OldVersionCalling As Boolean, UserName As String, NewClientVersion As Integer, UseProtoBuf As Boolean)

        Try

            Dim tmpClientTagsHostData As ClassClientTagsHostData

            Dim NetworkNode_Key As String = NetworkNode_OPCSystemsInstanceGUID

            SyncLock colClientTagsHostData

                If colClientTagsHostData.ContainsKey(NetworkNode_Key) Then
                    tmpClientTagsHostData = CType(colClientTagsHostData(NetworkNode_Key), ClassClientTagsHostData)
                    tmpClientTagsHostData.WatchdogRate = WatchDogRate

                    ' DBDataChange_ and Driver_Service connections never get the full-refresh
                    ' flag. Other connections get RefreshingAllTags And Not OldVersionCalling:
                    ' True and False gives True, while True and True gives False.
                    If NetworkNode_OPCSystemsInstanceGUID.Contains("DBDataChange_") Or NetworkNode_OPCSystemsInstanceGUID.Contains("Driver_Service") Then
                        ' DB change tags are updated with single tag items only through refresh , never adding tags from the added items lists
                        ' Quality updates are posted any time non-nothing values are processed from the routine AllClientData_ValueChange to DoProcessAllClientRawValues
                        'so there is no need to clear, refresh all, if anything changed it is always posted. This allows for removal as below.
                        tmpClientTagsHostData.AddClientTags(Tags, Nothing, False)
                    Else
                        tmpClientTagsHostData.AddClientTags(Tags, Nothing, RefreshingAllTags And Not OldVersionCalling)
                    End If


                    tmpClientTagsHostData.UserLoggedIn = UserName
                Else
                    ' A missing connection is created only on a full refresh request; a partial
                    ' request for an unknown connection is dropped.
                    If RefreshingAllTags Then
                        tmpClientTagsHostData = New ClassClientTagsHostData(NetworkNode_OPCSystemsInstanceGUID, Tags, Nothing, 1, False, UserName, NewClientVersion, UseProtoBuf)
                        tmpClientTagsHostData.SyncConnection = SyncConnection
                        tmpClientTagsHostData.WatchdogRate = WatchDogRate
                        colClientTagsHostData.Add(NetworkNode_Key, tmpClientTagsHostData)
                    Else
                        Exit Sub
                    End If
                End If

            End SyncLock

            SyncLock ModuleCommon.TagsToRefreshFromClientsHashTable

                Dim Tag As String

                For Each Tag In Tags
                    If Tag <> "" Then
                        If ModuleCommon.TagsToRefreshFromClientsHashTable.ContainsKey(Tag) = False Then
                            ModuleCommon.TagsToRefreshFromClientsHashTable.Add(Tag, False)
                        End If
                    End If
                Next
            End SyncLock


        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleOPCSystems: RefreshSpecificClientTags: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

#End Region

#Region "Refresh Specific Client Tags With Watchdog Rate "

    ''' <summary>
    ''' Registration for packet-aware clients, carrying tag indexes and the full tag list. Watchdog
    ''' rates under 50 are multiplied by five before they are stored, so 10 becomes 50 and 49
    ''' becomes 245, while rates of 50 and above are kept as given.
    ''' </summary>
    Private Shared Sub RefreshSpecificClientTagsWithAllTags(NetworkNode_OPCSystemsInstanceGUID As String, TagsToRefresh As String(), TagIndexes As Integer(), AllTags As String(), SyncConnection As Boolean, WatchDogRate As Integer, RefreshingAllTags As Boolean, OldVersionCalling As Boolean, RequestedPacketVersion As Integer, PostOnlyLatestValue As Boolean, UserName As String, NewClientVersion As Integer, UseProtoBuf As Boolean)
        Try

            Dim tmpClientTagsHostData As ClassClientTagsHostData

            Dim NetworkNode_Key As String = NetworkNode_OPCSystemsInstanceGUID

            SyncLock colClientTagsHostData

                If colClientTagsHostData.ContainsKey(NetworkNode_Key) Then
                    tmpClientTagsHostData = CType(colClientTagsHostData(NetworkNode_Key), ClassClientTagsHostData)
                    ' Same scaling rule as used for a new connection below.
                    If WatchDogRate < 50 Then
                        tmpClientTagsHostData.WatchdogRate = WatchDogRate * 5
                    Else
                        tmpClientTagsHostData.WatchdogRate = WatchDogRate
                    End If


                    If NetworkNode_OPCSystemsInstanceGUID.Contains("DBDataChange_") Or NetworkNode_OPCSystemsInstanceGUID.Contains("Driver_Service") Then
                        ' DB change tags are updated with single tag items only through refresh , never adding tags from the added items lists
                        ' Quality updates are posted any time non-nothing values are processed from the routine AllClientData_ValueChange to DoProcessAllClientRawValues
                        'so there is no need to clear, refresh all, if anything changed it is always posted. This allows for removal as below.
                        tmpClientTagsHostData.AddClientTagsWithAllTags(TagsToRefresh, TagIndexes, AllTags, False, RequestedPacketVersion, PostOnlyLatestValue)
                    Else
                        tmpClientTagsHostData.AddClientTagsWithAllTags(TagsToRefresh, TagIndexes, AllTags, RefreshingAllTags And Not OldVersionCalling, RequestedPacketVersion, PostOnlyLatestValue)
                    End If

                    tmpClientTagsHostData.UserLoggedIn = UserName
                Else
                    ' A new connection records RequestedPacketVersion and PostOnlyLatestValue from
                    ' the request.
                    If RefreshingAllTags Then
                        tmpClientTagsHostData = New ClassClientTagsHostData(NetworkNode_OPCSystemsInstanceGUID, TagsToRefresh, TagIndexes, RequestedPacketVersion, PostOnlyLatestValue, UserName, NewClientVersion, UseProtoBuf)
                        tmpClientTagsHostData.SyncConnection = SyncConnection
                        If WatchDogRate < 50 Then
                            tmpClientTagsHostData.WatchdogRate = WatchDogRate * 5
                        Else
                            tmpClientTagsHostData.WatchdogRate = WatchDogRate
                        End If
                        colClientTagsHostData.Add(NetworkNode_Key, tmpClientTagsHostData)
                    Else
                        Exit Sub
                    End If
                End If
            End SyncLock

            SyncLock ModuleCommon.TagsToRefreshFromClientsHashTable

                Dim Tag As String

                For Each Tag In TagsToRefresh
                    If Tag <> "" Then
                        If ModuleCommon.TagsToRefreshFromClientsHashTable.ContainsKey(Tag) = False Then
                            ModuleCommon.TagsToRefreshFromClientsHashTable.Add(Tag, False)
                        End If
                    End If
                Next
            End SyncLock

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleOPCSystems: RefreshSpecificClientTagsWithAllTags: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Drains m_RefreshClientTagDataQueue and replays each request through
    ''' localRefreshClientTagData with the poster's credentials. Element 0 is the packet version,
    ''' and an item with version 0 or less is skipped. Version 3 payloads are [3, GUID, refresh
    ''' tags, tag indexes, all tags, watchdog rate, refreshing all, post only latest]. Other
    ''' positive versions are [version, GUID, refresh tags, all tags, watchdog rate, refreshing
    ''' all], optionally followed by the client version at index 6.
    ''' </summary>
    Friend Shared Sub CheckForClientRefresh()

        Try

            Dim tmpListToPost As New List(Of ClassSetObjectWithUser)
            Dim tmpClientPosts As ClassSetObjectWithUser

            Dim tmpClassSetObjectWithUser As ClassSetObjectWithUser
            Dim tmpClassSetObjectWithUserArray As ClassSetObjectWithUser()
            Dim tmpObjectArray As Object()
            Dim ArrayLength As Integer

            Dim tmpTextStr As String
            Dim tmpTextArray As String()
            Dim tmpIntArray As Integer()
            Dim tmpAllTagsArray As String()
            Dim tmpIntVal As Integer
            Dim tmpBoolVal1 As Boolean
            Dim tmpBoolVal2 As Boolean

            Dim Version As Integer

            ' Draining into a list first bounds the work of this call to what was queued when it
            ' started.
            While m_RefreshClientTagDataQueue.TryDequeue(tmpClientPosts)
                tmpListToPost.Add(tmpClientPosts)
            End While

            If tmpListToPost.Count = 0 Then Exit Sub

            tmpClassSetObjectWithUserArray = tmpListToPost.ToArray

            For Each tmpClassSetObjectWithUser In tmpClassSetObjectWithUserArray
                ' The client version defaults to 1 and is read from the payload only for packets
                ' that are not version 3 and have more than six elements.
                Version = 1
                tmpObjectArray = CType(tmpClassSetObjectWithUser.Value, Object())
                ArrayLength = tmpObjectArray(0)

                If ArrayLength >= 1 Then
                    tmpTextStr = tmpObjectArray(1)
                    tmpTextArray = CType(tmpObjectArray(2), String())

                    If ArrayLength = 3 Then
                        tmpIntArray = CType(tmpObjectArray(3), Integer())
                        tmpAllTagsArray = CType(tmpObjectArray(4), String())
                        tmpIntVal = CInt(tmpObjectArray(5))
                        tmpBoolVal1 = CType(tmpObjectArray(6), Boolean)
                        tmpBoolVal2 = CType(tmpObjectArray(7), Boolean)
                    Else
                        tmpIntArray = Nothing
                        tmpAllTagsArray = CType(tmpObjectArray(3), String())
                        tmpIntVal = tmpObjectArray(4)
                        tmpBoolVal1 = tmpObjectArray(5)
                        ' Older packets carry no post-only-latest flag, so it is False for them.
                        tmpBoolVal2 = False
                        If tmpObjectArray.GetLength(0) > 6 Then
                            Version = CType(tmpObjectArray(6), Integer)
                        End If
                    End If

                    ' The packet version is passed on as RequestedPacketVersion. For example, [3,
                    ' "g", tags, idx, all, 10, True, False] registers with watchdog rate 10, which
                    ' is stored as 50.
                    localRefreshClientTagData(tmpClassSetObjectWithUser.SecUserName, tmpClassSetObjectWithUser.SecPasswordEncrypted, tmpTextStr, tmpTextArray, tmpIntArray, tmpAllTagsArray, tmpIntVal, tmpBoolVal1, ArrayLength, tmpBoolVal2, Version, tmpClassSetObjectWithUser.UseProtoBuf, False)

                End If
            Next

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: CheckForClientRefresh: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

#Region "Remove Client Tags Processing"

    ''' <summary>
    ''' Removes one connection on request and hands the tags that nothing else watches to the driver
    ''' removal list. If the connection's tags are also watched by another remaining connection,
    ''' those tags are kept: a closing connection watching A and B, with B also watched elsewhere,
    ''' queues only A. Finally its send-thread record is dropped.
    ''' </summary>
    Friend Shared Sub RemoveClientTagBroadcasts(GUIDToRemove As String, RefreshConnections As Boolean)
        Try

            SyncLock colClientTagsHostData

                If colClientTagsHostData.ContainsKey(GUIDToRemove) Then
                    Dim dicAllTagsToBeRemoved As New Dictionary(Of String, Object)()
                    Dim TagsToBeRemoved() As String
                    Dim tagbasetoberemove As String
                    Dim colAllKeysToRemove As New List(Of Object)

                    If BufferLoggingDataOnRemoteServiceShutdown And FENREVELStoreAndForward.StoreDataLogBufferToDisk Then
                        Dim tmpClientTagsHostData2 As ClassClientTagsHostData = DirectCast(colClientTagsHostData(GUIDToRemove), ClassClientTagsHostData)
                        ' And binds tighter than Or, so this reads IsDBDataChangeTags Or
                        ' (IsDriverInterfaceTags And BufferDriverIoTPublish). Such a connection is
                        ' kept while buffering on shutdown is enabled. Exit Sub inside SyncLock
                        ' still releases the lock, and it also skips the send-thread cleanup
                        ' further down.
                        If tmpClientTagsHostData2.IsDBDataChangeTags Or tmpClientTagsHostData2.IsDriverInterfaceTags And BufferDriverIoTPublish Then
                            Exit Sub
                        End If
                    End If

                    Try

                        Dim tmpClientTagsHostData As ClassClientTagsHostData = DirectCast(colClientTagsHostData(GUIDToRemove), ClassClientTagsHostData)
                        ' The dictionary de-duplicates the tags gathered from AllTagsToBeRemoved.
                        TagsToBeRemoved = tmpClientTagsHostData.AllTagsToBeRemoved()

                        If TagsToBeRemoved.GetLength(0) > 0 Then
                            For Each tagbasetoberemove In TagsToBeRemoved
                                'Must determine if a tag can be removed by checking for the
                                'tag by ID in any client Host Connection that has not yet been removed
                                'if the tag is found in any active connection it cannot be removed
                                'yet from any driver that may need it.

                                If dicAllTagsToBeRemoved.ContainsKey(tagbasetoberemove) = False Then
                                    dicAllTagsToBeRemoved.Add(tagbasetoberemove, tagbasetoberemove)
                                End If

                            Next
                        End If

                        ' Any exception in this inner Try is swallowed, and the method carries on
                        ' with whatever tags were gathered.
                        CountOfRemoveClientTagBroadcasts += 1
                        colClientTagsHostData.Remove(GUIDToRemove)
                    Catch Exp As Exception
                    End Try

                    'ok the tags have been removed from the Client Host Connection
                    If dicAllTagsToBeRemoved.Count > 0 Then
                        'now we must check for the presence of these tags in other Client Host Connections
                        Dim tmpClientTagsHostData As ClassClientTagsHostData
                        ' Each remaining connection's colClientTagPoints is checked under that
                        ' connection's own lock. Matches are collected first and taken out of the
                        ' candidate dictionary afterwards, because its Keys cannot change while
                        ' they are being enumerated.
                        For Each tmpClientTagsHostData In colClientTagsHostData.Values
                            'ok now for each tag in the remove list
                            colAllKeysToRemove.Clear()

                            SyncLock tmpClientTagsHostData.colClientTagPoints

                                For Each tagbasetoberemove In dicAllTagsToBeRemoved.Keys
                                    If tmpClientTagsHostData.colClientTagPoints.ContainsKey(tagbasetoberemove) Then
                                        colAllKeysToRemove.Add(tagbasetoberemove)
                                    End If
                                Next
                            End SyncLock

                            'ok remove tags from the remove list that were still in competeting hosts
                            If colAllKeysToRemove.Count > 0 Then

                                For Each removeKey As String In colAllKeysToRemove
                                    If dicAllTagsToBeRemoved.ContainsKey(removeKey) = True Then
                                        dicAllTagsToBeRemoved.Remove(removeKey)
                                    End If
                                Next
                            End If
                        Next

                        'ok now at this point the only tags in the dicAllTagsToBeRemoved dictionary
                        'are the old tags that were found in this closing host and no where else
                        'we can present them to be removed
                        If dicAllTagsToBeRemoved.Count > 0 Then

                            'and remove them 
                            SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                                ' Each tag is queued for removal and at the same time withdrawn
                                ' from the pending add list, so a queued add does not bring it
                                ' back. The remove list is locked before the add list, the same
                                ' order used wherever this class takes both.
                                SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                                    For Each KeyItemToRemove As String In dicAllTagsToBeRemoved.Keys
                                        If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(KeyItemToRemove) = False Then
                                            ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Add(KeyItemToRemove, "")
                                        End If
                                        If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(KeyItemToRemove) Then
                                            ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Remove(KeyItemToRemove)
                                        End If
                                    Next
                                End SyncLock
                            End SyncLock
                        End If

                    End If

                End If

            End SyncLock


            ' Taken after the connection lock has been released.
            SyncLock m_colClientTagThreadInstanceGUIDs
                If m_colClientTagThreadInstanceGUIDs.ContainsKey(GUIDToRemove) Then
                    m_colClientTagThreadInstanceGUIDs.Remove(GUIDToRemove)
                End If
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: RemoveClientTagBroadcasts: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

#End Region

#Region "Sync Get Client Tags Data"

    ''' <summary>
    ''' Entry point for client polls; it forwards to localSyncGetClientTagData.
    ''' </summary>
    Friend Shared Function SyncGetClientTagDataWithClientVersion(ClientIDAsNumber As Integer, NetworkNode_OPCSystemsInstanceGUID As String, ClientVersion As Integer, UseProtobuf As Boolean) As Object

        Return localSyncGetClientTagData(ClientIDAsNumber, NetworkNode_OPCSystemsInstanceGUID, ClientVersion, UseProtobuf)

    End Function

    ''' <summary>
    ''' Returns the next data for a polling connection, found by GUID or, when the GUID is empty and
    ''' the id is positive, by numeric id. If a disk buffer file is listed for the connection, the
    ''' first listed file is returned and deleted, one per call. Otherwise live data comes from the
    ''' connection's SendData. The shape follows ClientVersion and UseProtobuf: raw bytes, an object
    ''' array, or the legacy three-element envelope. An unknown connection returns Nothing.
    ''' </summary>
    Private Shared Function localSyncGetClientTagData(ClientIDAsNumber As Integer, NetworkNode_OPCSystemsInstanceGUID As String, ClientVersion As Integer, UseProtobuf As Boolean) As Object

        Try
            ' A client that asks by its number (command "A") is found under its GUID.
            If NetworkNode_OPCSystemsInstanceGUID = "" AndAlso ClientIDAsNumber > 0 Then
                SyncLock ClientIDsRequested
                    If ClientIDsRequestedKeyAsNumber.ContainsKey(ClientIDAsNumber) Then NetworkNode_OPCSystemsInstanceGUID = CStr(ClientIDsRequestedKeyAsNumber(ClientIDAsNumber))
                End SyncLock
            End If

            ' Legacy envelope: two fixed values of 1 followed by the payload in element 2.
            Dim tmpobject(2) As Object
            tmpobject(0) = 1
            tmpobject(1) = 1

            Dim result1 As Object()
            Dim result2 As Byte()
            Dim resultObjectArray As Object()

            ' Buffer files are considered only while AClientBufferFileHasBeenWritten is set. The
            ' flag is cleared once a poll finds no listed file for its connection and no
            ' DataSrc_*.dlb file at all in the buffer folder.
            If AClientBufferFileHasBeenWritten Then
                If FENREVELStoreAndForward.StoreDataLogBufferToDisk Then

                    Dim BufferFiles As List(Of Object)
                    Dim AbufferFileToRead As String = ""

                    Try

                        SyncLock ModuleCommon.DataBufferFileNamesHashtable

                            If ModuleCommon.DataBufferFileNamesHashtable.ContainsKey(NetworkNode_OPCSystemsInstanceGUID) Then
                                BufferFiles = DirectCast(ModuleCommon.DataBufferFileNamesHashtable(NetworkNode_OPCSystemsInstanceGUID), List(Of Object))
                            Else
                                ' A connection with no entry gets an empty list registered, so
                                ' later calls find that list.
                                BufferFiles = New List(Of Object)()
                                ModuleCommon.DataBufferFileNamesHashtable.Add(NetworkNode_OPCSystemsInstanceGUID, BufferFiles)
                            End If
                        End SyncLock

                        If BufferFiles.Count > 0 Then
                            AbufferFileToRead = DirectCast(BufferFiles(0), String)
                        Else
                            ' With the list empty, GetAllBufferedFileNames is asked to scan for
                            ' this connection's files, and the same list object is checked again.
                            FENREVELStoreAndForward.GetAllBufferedFileNames(NetworkNode_OPCSystemsInstanceGUID, False)
                            If BufferFiles.Count > 0 Then
                                AbufferFileToRead = DirectCast(BufferFiles(0), String)
                            End If
                        End If

                        If AbufferFileToRead = "" Then
                            If CheckIfAnyDataSourceBufferFiles() = False Then
                                AClientBufferFileHasBeenWritten = False
                            End If
                        End If

                    Catch ex As Exception
                    End Try

                    If AbufferFileToRead <> "" Then

                        Try

                            result2 = System.IO.File.ReadAllBytes(AbufferFileToRead)

                            ' For version 3 and up, object-array clients get the decoded file, and
                            ' Protobuf clients get the file's bytes unchanged in result2. Older
                            ' clients get the decoded array inside the envelope.
                            If ClientVersion >= 3 Then
                                If Not UseProtobuf Then

                                    resultObjectArray = ClassByteConvert.FromByte(result2)

                                End If
                            Else
                                'legacy formating
                                result1 = ClassByteConvert.FromByte(result2)
                                tmpobject(2) = result1
                            End If

                        Catch ex As Exception
                        End Try

                        ' The file is deleted and its list entry removed even if reading or
                        ' decoding failed, so the next poll moves on to the following file.
                        Try
                            System.IO.File.Delete(AbufferFileToRead)
                        Catch Exp As Exception
                        End Try

                        Try
                            SyncLock ModuleCommon.DataBufferFileNamesHashtable
                                If ModuleCommon.DataBufferFileNamesHashtable.ContainsKey(NetworkNode_OPCSystemsInstanceGUID) Then
                                    DirectCast(ModuleCommon.DataBufferFileNamesHashtable(NetworkNode_OPCSystemsInstanceGUID), List(Of Object)).RemoveAt(0)
                                End If
                            End SyncLock
                        Catch Exp As Exception
                        End Try

                        ' Skips the live data fetch, so this poll returns only the buffered file.
                        ' With three files listed, the next three polls each return one and the
                        ' fourth gets live data.
                        GoTo returnHere

                    End If

                End If
            End If

            Dim activeClientTagHostData As ClassClientTagsHostData

            ' The connection is read under the lock; SendData runs after the lock is released.
            SyncLock colClientTagsHostData
                If Not colClientTagsHostData.ContainsKey(NetworkNode_OPCSystemsInstanceGUID) Then
                    Return Nothing
                Else
                    Try
                        activeClientTagHostData = DirectCast(colClientTagsHostData(NetworkNode_OPCSystemsInstanceGUID), ClassClientTagsHostData)
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End If
            End SyncLock


            ' The TestInstrumentation calls count deliveries per format. SendData's second
            ' argument is True only for Protobuf.
            If ClientVersion >= 3 Then
                If UseProtobuf Then
                    ZalreZo.TestInstrumentation.IncrementDeliverProtobuf()
                    result2 = CType(activeClientTagHostData.SendData(ClientIDAsNumber, True, False), Byte())
                Else
                    ZalreZo.TestInstrumentation.IncrementDeliverObjectArray()
                    resultObjectArray = CType(activeClientTagHostData.SendData(ClientIDAsNumber, False, False), Object())
                End If
            Else
                ZalreZo.TestInstrumentation.IncrementDeliverLegacy()
                tmpobject(2) = activeClientTagHostData.SendData(ClientIDAsNumber, False, False)
            End If

returnHere:

            If ClientVersion >= 3 Then
                If UseProtobuf Then
                    Return result2
                Else
                    Return resultObjectArray
                End If
            Else
                Return tmpobject
            End If

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("FENREVELClientTags: localSyncGetClientTagData: Main Exception: " & ex.Message)
            End If

            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Binary form of the legacy poll. It asks for client version 1 with id 0, converts the
    ''' three-element envelope to bytes and then to the binary command format. Failures are logged
    ''' and return Nothing.
    ''' </summary>
    Friend Shared Function localSyncGetClientTagDataBinary(NetworkNode_OPCSystemsInstanceGUID As String, UseProtobuf As Boolean) As Object

        Try

            Dim tmpTotalByteArray As Byte() = ClassByteConvert.ToByte(CType(localSyncGetClientTagData(0, NetworkNode_OPCSystemsInstanceGUID, 1, UseProtobuf), Object()))

            If tmpTotalByteArray Is Nothing Then
                Return Nothing
            Else
                Return ClassAppCommandTranslator.ToBinaryFromByte(tmpTotalByteArray)
            End If

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localSyncGetClientTagDataBinary: Main Exception: " & ex.Message)
            End If

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' True when the store-and-forward buffer folder holds any DataSrc_*.dlb file. A missing folder
    ''' or any other IO error counts as no files.
    ''' </summary>
    Private Shared Function CheckIfAnyDataSourceBufferFiles() As Boolean

        Dim path As String = FENREVELStoreAndForward.StoreDataLogBufferPathToUse
        Dim pattern As String = "DataSrc_" & "*.dlb"
        Try
            Dim Folder As New System.IO.DirectoryInfo(path)
            If Folder.GetFiles(pattern).GetLength(0) > 0 Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function

#End Region

#Region "Get Client User Names"
    ''' <summary>
    ''' The caller must pass the GetSystemStatus permission check; on failure the result is
    ''' ["Error", message followed by the validation text]. It lists the logged-in user of every
    ''' connection except DBDataChange_, AllClientTags, Recipe_Service and Driver_Service ones, one
    ''' entry per connection, so a user with two connections appears twice.
    ''' </summary>
    Friend Shared Function GetClientUsers(SecUserName As String, SecPasswordEncrypted As String, UseProtobuf As Boolean) As Object
        Dim RtnObjs(1) As Object

        Try

            Dim tmpValue As String = ""

            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSystemStatus", tmpValue, False) Then
                RtnObjs(0) = "Error"
                RtnObjs(1) = "Invalid Security Access for Getting Client Users" & vbCrLf & vbCrLf & tmpValue
                Return RtnObjs
            End If

            Dim colUserNames As New List(Of String)

            SyncLock colClientTagsHostData
                For Each tmpClientHostInfo As KeyValuePair(Of String, Object) In colClientTagsHostData
                    ' Driver_Service is matched only at the start of the key; AllClientTags only
                    ' at the end; the other names anywhere.
                    If Not (tmpClientHostInfo.Key.ToString.Contains("DBDataChange_") Or tmpClientHostInfo.Key.ToString.EndsWith("AllClientTags") Or tmpClientHostInfo.Key.ToString.Contains("Recipe_Service") Or tmpClientHostInfo.Key.ToString.StartsWith("Driver_Service")) Then

                        With CType(tmpClientHostInfo.Value, ClassClientTagsHostData)
                            colUserNames.Add(.UserLoggedIn)
                        End With
                    End If
                Next
            End SyncLock


            Dim UserNames As String() = colUserNames.ToArray

            ' Protobuf callers get the bare String array; other callers get ["Success", names].
            If UseProtobuf Then
                Return UserNames
            End If

            RtnObjs(0) = "Success"
            RtnObjs(1) = UserNames
            Return RtnObjs

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: GetClientUsers: Main Exception: " & ex.Message)
            End If

            RtnObjs(0) = "Error"
            RtnObjs(1) = "Error Getting Client Users"
            Return RtnObjs

        End Try

    End Function

#End Region

#Region "Check Client Tags For Closure Due To Security Change"

    ''' <summary>
    ''' Called at the start of each ProcessClientTagValues tick, and does nothing while
    ''' KillClientsWithUserHashTable is empty. Otherwise it empties the table and removes every
    ''' connection whose key passes the exclusions below, together with its send-thread record. Tags
    ''' that no remaining connection watches are queued for driver removal.
    ''' </summary>
    Private Shared Sub CheckToClearDataClientsFromSecurityChange()
        Try

            If KillClientsWithUserHashTable.Count < 1 Then Exit Sub

            Dim SomethingToRemove As Boolean = False

            Dim secGroupName As String
            Dim tmpUser As ClassUser
            Dim usersInGroup As New Dictionary(Of String, Object)

            SyncLock KillClientsWithUserHashTable

                Try
                    For Each secGroupName In KillClientsWithUserHashTable.Keys
                        If secGroupName = "Default" Then
                            SomethingToRemove = True
                            Exit For
                        End If

                        For Each tmpUser In FENREVELSecurity.Securities.GetUsers.Values
                            If tmpUser.SecurityGroup = secGroupName Then
                                If usersInGroup.ContainsKey(tmpUser.UserName) = False Then
                                    usersInGroup.Add(tmpUser.UserName, tmpUser.UserName)
                                End If
                            End If
                        Next

                    Next
                Catch ex As Exception
                End Try

                ' Cleared inside the lock, so a request arriving after this point triggers another
                ' pass on a later tick.
                KillClientsWithUserHashTable.Clear()
            End SyncLock

            Dim connectionGUID As String
            Dim tmpClientTagsHostData As ClassClientTagsHostData
            Dim ClientTagsHostKeysToBeRemoved As New List(Of Object)

            SyncLock colClientTagsHostData

                For Each keyValue As KeyValuePair(Of String, Object) In colClientTagsHostData
                    connectionGUID = keyValue.Key

                    ' These connections are kept: the local AllClientTags entry, any key
                    ' containing localhost plus this InstanceGUID, DBDataChange_, Recipe_Service,
                    ' keys starting with Driver_Service, and LocalValuesForUDPBroadcast.
                    If connectionGUID.EndsWith("AllClientTags") And connectionGUID.StartsWith("localhost") Then Continue For
                    If connectionGUID.Contains("localhost" & InstanceGUID) Then Continue For
                    If connectionGUID.Contains("DBDataChange_") Then Continue For
                    If connectionGUID.Contains("Recipe_Service") Then Continue For
                    If connectionGUID.StartsWith("Driver_Service") Then Continue For
                    If connectionGUID.Contains("LocalValuesForUDPBroadcast") Then Continue For

                    If SomethingToRemove = True Then
                        ClientTagsHostKeysToBeRemoved.Add(connectionGUID)
                    Else
                        ClientTagsHostKeysToBeRemoved.Add(connectionGUID)
                    End If

                Next

                If ClientTagsHostKeysToBeRemoved.Count > 0 Then

                    Dim dicAllTagsToBeRemoved As New Dictionary(Of String, Object)()
                    Dim TagsToBeRemoved() As String
                    Dim tagbasetoberemove As String
                    Dim colAllKeysToRemove As New List(Of Object)

                    ' Here the send-thread table is locked inside the connection lock.
                    SyncLock m_colClientTagThreadInstanceGUIDs

                        For Each connectionGUID In ClientTagsHostKeysToBeRemoved
                            tmpClientTagsHostData = DirectCast(colClientTagsHostData(connectionGUID), ClassClientTagsHostData)
                            TagsToBeRemoved = tmpClientTagsHostData.AllTagsToBeRemoved()

                            If TagsToBeRemoved.GetLength(0) > 0 Then
                                For Each tagbasetoberemove In TagsToBeRemoved
                                    If dicAllTagsToBeRemoved.ContainsKey(tagbasetoberemove) = False Then
                                        dicAllTagsToBeRemoved.Add(tagbasetoberemove, tagbasetoberemove)
                                    End If
                                Next
                            End If
                            ' Connections are removed from a separate list, so the dictionary is
                            ' not changed while it is being enumerated.
                            colClientTagsHostData.Remove(connectionGUID)
                            If m_colClientTagThreadInstanceGUIDs.ContainsKey(connectionGUID) Then
                                m_colClientTagThreadInstanceGUIDs.Remove(connectionGUID)
                            End If
                        Next

                    End SyncLock

                    'ok the tags have been removed from the Client Host Connection
                    If dicAllTagsToBeRemoved.Count > 0 Then
                        'now we must check for the presence of these tags in other Client Host Connections
                        Dim tmpClientTagsHostData2 As ClassClientTagsHostData
                        ' The same orphan check as in RemoveClientTagBroadcasts: tags still
                        ' present in another connection's colClientTagPoints are kept.
                        For Each tmpClientTagsHostData2 In colClientTagsHostData.Values
                            'ok now for each tag in the remove list
                            colAllKeysToRemove.Clear()

                            SyncLock tmpClientTagsHostData2.colClientTagPoints

                                For Each tagbasetoberemove In dicAllTagsToBeRemoved.Keys
                                    If tmpClientTagsHostData2.colClientTagPoints.ContainsKey(tagbasetoberemove) Then
                                        colAllKeysToRemove.Add(tagbasetoberemove)
                                    End If
                                Next
                            End SyncLock

                            'ok remove tags from the remove list that were still in competeting hosts
                            If colAllKeysToRemove.Count > 0 Then

                                For Each removeKey As String In colAllKeysToRemove
                                    If dicAllTagsToBeRemoved.ContainsKey(removeKey) = True Then
                                        dicAllTagsToBeRemoved.Remove(removeKey)
                                    End If
                                Next
                            End If
                        Next

                        'ok now at this point the only tags in the dicAllTagsToBeRemoved dictionary
                        'are the old tags that were found in this closing host and no where else
                        'we can present them to be removed
                        If dicAllTagsToBeRemoved.Count > 0 Then

                            'and remove them 
                            SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                                SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                                    For Each KeyItemToRemove As String In dicAllTagsToBeRemoved.Keys
                                        If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(KeyItemToRemove) = False Then
                                            ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Add(KeyItemToRemove, "")
                                        End If
                                        If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(KeyItemToRemove) Then
                                            ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Remove(KeyItemToRemove)
                                        End If
                                    Next
                                End SyncLock
                            End SyncLock
                        End If

                    End If

                End If

            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleOPCSystems: CheckToClearDataClientsFromSecurityChange: Main Exception: " & ex.Message)
            End If
            ' On failure the pending table is still emptied, so the same request is not retried on
            ' every tick.
            Try
                SyncLock KillClientsWithUserHashTable
                    KillClientsWithUserHashTable.Clear()
                End SyncLock
            Catch exx As Exception
            End Try
        End Try

    End Sub
#End Region

#Region "Update Client Tag Data"

    ''' <summary>
    ''' Posts one value for a client parameter path. The value is wrapped as a
    ''' ClassClientTagDataSource and queued on clientTagsDataFromOtherQueue, the first of the three
    ''' queues ProcessClientTagValues merges on its next tick. The constructor takes quality before
    ''' the timestamp, unlike this method's parameters.
    ''' </summary>
    Friend Shared Sub UpdateClientTagData(ParameterPath As String, Value As Object, TimeStamp As DateTime, Quality As Boolean, OPCQuality As Short)

        TestInstrumentation.IncrementClientTagPost(ParameterPath)

        Dim tmpClientTagData As New ClassClientTagDataSource(ParameterPath, Value, Quality, TimeStamp, OPCQuality)
        clientTagsDataFromOtherQueue.Enqueue(tmpClientTagData)


    End Sub

#End Region

#Region "Clear Client Tags Data Queue"

    ''' <summary>
    ''' Clear client tag data post queues
    ''' </summary>
    Friend Shared Sub ClearClientTagsDataQueue()

        ' Drains and discards everything waiting in the three queues that ProcessClientTagValues
        ' reads, so none of it reaches a connection.
        Dim tmpClientTagDataSource As Object = Nothing
        Dim tmpClientTagData As ClassClientTagDataSource
        While clientTagsDataFromProcessAllClientRawValuesQueue.TryDequeue(tmpClientTagDataSource)
            tmpClientTagData = CType(tmpClientTagDataSource, ClassClientTagDataSource)
        End While

        tmpClientTagDataSource = Nothing
        While clientTagsDataFromProcessOPCValuesQueue.TryDequeue(tmpClientTagDataSource)
            tmpClientTagData = CType(tmpClientTagDataSource, ClassClientTagDataSource)
        End While

        tmpClientTagDataSource = Nothing
        While clientTagsDataFromOtherQueue.TryDequeue(tmpClientTagDataSource)
            tmpClientTagData = CType(tmpClientTagDataSource, ClassClientTagDataSource)
        End While

    End Sub

#End Region

#Region "Process Client Tags"

    ''' <summary>
    ''' Timer callback, active only while m_EnableAllInProcessValuesMaster is True. It merges the
    ''' other, OPC and raw-value queues into one array and gives it to every connection. It enforces
    ''' each sync connection's watchdog, removes expired connections and queues their orphaned tags
    ''' for driver removal. Then it sends: non-sync connections are broadcast to through their send
    ''' threads, while sync connections have their queues packed for the next poll.
    ''' </summary>
    Private Shared Sub ProcessClientTagValues(ByVal state As Object)
        If m_EnableAllInProcessValuesMaster = True Then
            Dim startThisTick As Boolean = False
            SyncLock m_InProcessClientTagValuesLock
                If m_InProcessClientTagValues = False Then
                    m_InProcessClientTagValues = True
                    startThisTick = True
                End If
            End SyncLock
            If startThisTick Then 'this checks to make sure we are not overrunning ourself
                FENREVELProcess.ThreadCountProcessClientTagValues += 1

                'Redirect the data to the Client Host for Active Connections             
                Dim tmpClientTagData As ClassClientTagDataSource

                Dim tmpClientTagsToUpdateFromData As ClassClientTagDataSource()
                Dim tmpObj As Object

                Dim ProcessNow As Boolean = False

                ' Every tenth tick sets ProcessNow for the send pass.
                ProcessClientTagsCount += 1

                If ProcessClientTagsCount >= ProcessClientTagsCountTarget Then
                    ProcessClientTagsCount = 0
                    ProcessNow = True
                End If

                ' Step marker declared outside this class and updated through the send pass.
                m_LastIndexInProcessValuesStep26 = 2

                Dim ClientTagBufferFileConnectionGUIDsUsed As New List(Of Object)

                ' Security-driven disconnects are applied first, so the removed connections get no
                ' data this tick.
                CheckToClearDataClientsFromSecurityChange()

                Try

                    ' Host info is logged at most once a minute, and only with networking
                    ' transaction logging on.
                    If Date.UtcNow > m_LastLogClientHostInfoTime.AddMinutes(1) Then
                        m_LastLogClientHostInfoTime = Date.UtcNow
                        If FENREVELLogs.m_LogTransactionsNetworking Then
                            SyncLock colClientTagsHostData
                                Dim ClientTagsHostData As ClassClientTagsHostData

                                For Each ClientTagsHostData In colClientTagsHostData.Values
                                    ClientTagsHostData.LogInfo()
                                Next
                            End SyncLock
                        End If
                    End If

                    Dim tmpHasNoItemsToProcess As Boolean = False

                    Try

                        Dim tmpArrayList As New List(Of ClassClientTagDataSource)

                        tmpObj = Nothing
                        While clientTagsDataFromOtherQueue.TryDequeue(tmpObj)
                            tmpClientTagData = CType(tmpObj, ClassClientTagDataSource)
                            tmpArrayList.Add(tmpClientTagData)
                        End While

                        tmpClientTagsToUpdateFromData = tmpArrayList.ToArray

                        Dim tmpOPCArrayList As New List(Of ClassClientTagDataSource)
                        tmpObj = Nothing
                        While clientTagsDataFromProcessOPCValuesQueue.TryDequeue(tmpObj)
                            tmpClientTagData = CType(tmpObj, ClassClientTagDataSource)
                            tmpOPCArrayList.Add(tmpClientTagData)
                        End While

                        Dim tmpOPCArray As ClassClientTagDataSource() = tmpOPCArrayList.ToArray

                        Dim tmpAllClientRawValuesArrayList As New List(Of ClassClientTagDataSource)
                        tmpObj = Nothing
                        While clientTagsDataFromProcessAllClientRawValuesQueue.TryDequeue(tmpObj)
                            tmpClientTagData = CType(tmpObj, ClassClientTagDataSource)
                            tmpAllClientRawValuesArrayList.Add(tmpClientTagData)
                        End While

                        Dim tmpAllClientRawValuesArray As ClassClientTagDataSource() = tmpAllClientRawValuesArrayList.ToArray

                        ' The union keeps the order other, OPC, raw values, and its size is the
                        ' sum of the three counts: counts of 2, 0 and 3 give indices 0 to 4. With
                        ' all three empty it is a zero-length array.
                        Dim tmpClientTagsUnionList(tmpClientTagsToUpdateFromData.GetLength(0) + tmpOPCArray.GetLength(0) + tmpAllClientRawValuesArray.GetLength(0) - 1) As ClassClientTagDataSource
                        If tmpClientTagsToUpdateFromData.GetLength(0) > 0 Then
                            tmpClientTagsToUpdateFromData.CopyTo(tmpClientTagsUnionList, 0)
                        End If
                        If tmpOPCArray.GetLength(0) > 0 Then
                            tmpOPCArray.CopyTo(tmpClientTagsUnionList, tmpClientTagsToUpdateFromData.GetLength(0))
                        End If
                        If tmpAllClientRawValuesArray.GetLength(0) > 0 Then
                            tmpAllClientRawValuesArray.CopyTo(tmpClientTagsUnionList, tmpClientTagsToUpdateFromData.GetLength(0) + tmpOPCArray.GetLength(0))
                        End If

                        If tmpClientTagsUnionList.GetLength(0) < 1 Then
                            tmpHasNoItemsToProcess = True
                        End If

                        Dim tmp_Timmenow As Date = DateTime.UtcNow

                        Dim ConnectionGUIDsToRemove As New List(Of Object)


                        ' With nothing new to deliver, the tick still handles pending removals,
                        ' service time updates and watchdog checks, then returns early, so the
                        ' send pass further down does not run on such ticks.
                        If tmpHasNoItemsToProcess Then
                            SyncLock colClientTagsHostData

                                If colClientTagsHostData.Count > 0 Then
                                    Dim dicAllTagsToBeRemoved As New Dictionary(Of String, Object)()


                                    Dim TagsToBeRemoved() As String
                                    Dim tagbasetoberemove As String


                                    For Each keyvalue As KeyValuePair(Of String, Object) In colClientTagsHostData
                                        Try
                                            With CType(keyvalue.Value, ClassClientTagsHostData)
                                                ' Tags a connection has marked for removal are
                                                ' merged into the candidate set, and its list is
                                                ' cleared under the connection's own lock.
                                                If .HasItemsToRemove Then
                                                    SyncLock .m_TagsToRemove
                                                        For Each tagbasetoberemove In .m_TagsToRemove.Keys
                                                            If dicAllTagsToBeRemoved.ContainsKey(tagbasetoberemove) = False Then
                                                                dicAllTagsToBeRemoved.Add(tagbasetoberemove, tagbasetoberemove)
                                                            End If
                                                        Next
                                                        .m_TagsToRemove.Clear()
                                                    End SyncLock
                                                End If

                                                'always needs to be false for any other

                                                If Not .InstanceGUID.StartsWith("localhost") OrElse .InstanceGUID.Contains("UIEngine") OrElse .InstanceGUID.Contains("WebClientTags") OrElse Not .InstanceGUID.Contains(InstanceGUID) Then
                                                    If .SyncConnection Then
                                                        ' DBDataChange connections get a synthetic
                                                        ' ServiceTimeUpdate value at most every three
                                                        ' seconds, carrying the current time as both value
                                                        ' and timestamp. ProcessAllClientRawValues keeps
                                                        ' this tag out of calculations.
                                                        If .IsDBDataChangeTags Then
                                                            'update the service datatime every 3 seconds
                                                            If .LastTimeServiceTimeUpdateAdded.AddSeconds(3) < tmp_Timmenow Then
                                                                .LastTimeServiceTimeUpdateAdded = tmp_Timmenow
                                                                Dim tmpClientTagsDataSource As ClassClientTagDataSource()
                                                                ReDim tmpClientTagsDataSource(0)
                                                                Dim tmpdate As DateTime
                                                                If TimeStampIsUTC Then
                                                                    tmpdate = Date.UtcNow
                                                                Else
                                                                    tmpdate = Date.Now
                                                                End If
                                                                Dim UpdateClientTagDataSource As New ClassClientTagDataSource("ServiceTimeUpdate", tmpdate, True, tmpdate, 0)
                                                                tmpClientTagsDataSource(0) = UpdateClientTagDataSource
                                                                .UpdateValues(tmpClientTagsDataSource)
                                                            End If
                                                        End If

                                                        ' If this loop has not seen the connection for more
                                                        ' than four seconds in either direction, for example
                                                        ' after a stall in this timer or a clock change,
                                                        ' LastSendTime is moved to now so the gap is not
                                                        ' counted against the client.
                                                        Dim tmp_WatchDogSpacing As Integer = 4
                                                        Dim ts1 As TimeSpan = .LastWatchDogDateTime.Subtract(tmp_Timmenow)
                                                        If ts1.TotalSeconds > tmp_WatchDogSpacing Or ts1.TotalSeconds < -tmp_WatchDogSpacing Then
                                                            .LastSendTime = tmp_Timmenow
                                                        End If
                                                        .LastWatchDogDateTime = tmp_Timmenow

                                                        ' A connection has expired when LastSendTime is
                                                        ' older than WatchdogRate plus one second, for
                                                        ' example 51 seconds at a rate of 50. Expired
                                                        ' ordinary connections are removed. DBDataChange
                                                        ' connections, and driver connections when
                                                        ' BufferDriverIoTPublish is set, are kept instead.
                                                        ' With disk buffering on, their queue is written to
                                                        ' disk once it holds more than 200 entries and the
                                                        ' last write is over 60 seconds old or in the
                                                        ' future. Without disk buffering, they are removed
                                                        ' only after exceeding MaximumDataLoggingRecords.
                                                        If .LastSendTime.AddSeconds(.WatchdogRate + 1) < tmp_Timmenow Then

                                                            If Not .IsDBDataChangeTags And Not (.IsDriverInterfaceTags And BufferDriverIoTPublish) Then
                                                                ConnectionGUIDsToRemove.Add(.InstanceGUID)  'this close the current connection data queue
                                                                'reset the properties for a new data set
                                                            ElseIf FENREVELStoreAndForward.StoreDataLogBufferToDisk Then
                                                                If .NumberInDataQueue > 200 Then
                                                                    Dim currentTime = DateTime.UtcNow
                                                                    If .LastDataBufferWriteTime.AddSeconds(60) < currentTime Or .LastDataBufferWriteTime > currentTime Then
                                                                        .StoreDataQueueToDisk()
                                                                    End If
                                                                End If
                                                            Else
                                                                If .NumberInDataQueue > MaximumDataLoggingRecords Then
                                                                    ConnectionGUIDsToRemove.Add(.InstanceGUID)
                                                                    If FENREVELLogs.m_LogErrors Then
                                                                        FENREVELLogs.LogError("ProcessClientTagValues: Data Log Data Change or Event Client Host connection removed due to watchdog loss")
                                                                    End If
                                                                End If

                                                            End If

                                                        End If
                                                    End If
                                                End If

                                            End With
                                        Catch ex As Exception
                                        End Try
                                    Next

                                    ' Removals happen after the loop, because the dictionary
                                    ' cannot change while it is being enumerated.
                                    If ConnectionGUIDsToRemove.Count > 0 Then
                                        For Each ClientConnectionGUID As String In ConnectionGUIDsToRemove
                                            Try
                                                With CType(colClientTagsHostData(ClientConnectionGUID), ClassClientTagsHostData)
                                                    TagsToBeRemoved = .AllTagsToBeRemoved()
                                                    If TagsToBeRemoved.GetLength(0) > 0 Then
                                                        For Each tagbasetoberemove In TagsToBeRemoved
                                                            If dicAllTagsToBeRemoved.ContainsKey(tagbasetoberemove) = False Then
                                                                dicAllTagsToBeRemoved.Add(tagbasetoberemove, tagbasetoberemove)
                                                            End If
                                                        Next
                                                    End If
                                                    CountOfRemoveClientTagBroadcasts += 1
                                                    colClientTagsHostData.Remove(ClientConnectionGUID)
                                                End With
                                            Catch Exp As Exception
                                            End Try
                                        Next
                                    End If

                                    ' Orphan check as in RemoveClientTagBroadcasts; in this method
                                    ' only the driver remove list is updated.
                                    If dicAllTagsToBeRemoved.Count > 0 Then
                                        'now we must check for the presence of these tags in other Client Host Connections
                                        Dim colAllKeysToRemove As New List(Of Object)
                                        Dim tmpbasetagfromAllRemoveTags As String
                                        Dim tmpClientTagsHostData2 As ClassClientTagsHostData
                                        For Each tmpClientTagsHostData2 In colClientTagsHostData.Values
                                            'ok now for each tag in the remove list
                                            colAllKeysToRemove.Clear()

                                            SyncLock tmpClientTagsHostData2.colClientTagPoints

                                                For Each tmpbasetagfromAllRemoveTags In dicAllTagsToBeRemoved.Keys
                                                    If tmpClientTagsHostData2.colClientTagPoints.ContainsKey(tmpbasetagfromAllRemoveTags) Then
                                                        colAllKeysToRemove.Add(tmpbasetagfromAllRemoveTags)
                                                    End If
                                                Next
                                            End SyncLock

                                            'ok remove tags from the remove list that were still in competeting hosts
                                            If colAllKeysToRemove.Count > 0 Then

                                                For Each removeKey As String In colAllKeysToRemove
                                                    If dicAllTagsToBeRemoved.ContainsKey(removeKey) = True Then
                                                        dicAllTagsToBeRemoved.Remove(removeKey)
                                                    End If
                                                Next

                                            End If

                                        Next 'tmpClientTagsHostData

                                        'ok now at this point the only tags in the dicAllTagsToBeRemoved dictionary
                                        'are the old tags that were found in this closing host and no where else
                                        'we can present them to be removed
                                        If dicAllTagsToBeRemoved.Count > 0 Then

                                            'and remove them 
                                            SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                                                For Each KeyItemToRemove As String In dicAllTagsToBeRemoved.Keys
                                                    If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(KeyItemToRemove) = False Then
                                                        ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Add(KeyItemToRemove, "")
                                                    End If
                                                Next
                                            End SyncLock
                                        End If

                                    End If


                                End If
                            End SyncLock

                            ' The in-process flag must be cleared before this early return, or
                            ' every later tick would skip its work.
                            m_InProcessClientTagValues = False

                            Exit Sub

                        End If

                        SyncLock colClientTagsHostData

                            If colClientTagsHostData.Count > 0 Then

                                Dim dicAllTagsToBeRemoved As New Dictionary(Of String, Object)()

                                Dim TagsToBeRemoved() As String
                                Dim tagbasetoberemove As String

                                For Each keyvalue As KeyValuePair(Of String, Object) In colClientTagsHostData
                                    Try
                                        With CType(keyvalue.Value, ClassClientTagsHostData)

                                            If .HasItemsToRemove Then
                                                SyncLock .m_TagsToRemove
                                                    For Each tagbasetoberemove In .m_TagsToRemove.Keys
                                                        If dicAllTagsToBeRemoved.ContainsKey(tagbasetoberemove) = False Then
                                                            dicAllTagsToBeRemoved.Add(tagbasetoberemove, tagbasetoberemove)
                                                        End If
                                                    Next
                                                    .m_TagsToRemove.Clear()
                                                End SyncLock
                                            End If

                                            Dim BasedToProcess As Boolean = True


                                            ' This instance's own local connections, other than
                                            ' UIEngine and WebClientTags, receive the union on
                                            ' every tick and bypass the watchdog logic.
                                            If .InstanceGUID.StartsWith("localhost") And .InstanceGUID.Contains(InstanceGUID) Then
                                                If Not .InstanceGUID.Contains("UIEngine") AndAlso Not .InstanceGUID.Contains("WebClientTags") Then
                                                    BasedToProcess = False
                                                End If
                                                .UpdateValues(tmpClientTagsUnionList)
                                            End If

                                            If BasedToProcess Then

                                                'always needs to be false for any other
                                                If .SyncConnection Then

                                                    Dim tmp_WatchDogSpacing As Integer = 4
                                                    Dim ts4 As TimeSpan = .LastWatchDogDateTime.Subtract(tmp_Timmenow)

                                                    If ts4.TotalSeconds > tmp_WatchDogSpacing Or ts4.TotalSeconds < -tmp_WatchDogSpacing Then
                                                        .LastSendTime = tmp_Timmenow
                                                    End If
                                                    .LastWatchDogDateTime = tmp_Timmenow

                                                    If .IsDBDataChangeTags Then
                                                        'update the service datatime every 3 seconds
                                                        If .LastTimeServiceTimeUpdateAdded.AddSeconds(3) < tmp_Timmenow Then
                                                            .LastTimeServiceTimeUpdateAdded = tmp_Timmenow
                                                            Dim tmpClientTagsDataSource As ClassClientTagDataSource()
                                                            ReDim tmpClientTagsDataSource(0)
                                                            Dim tmpdate As DateTime
                                                            If TimeStampIsUTC Then
                                                                tmpdate = Date.UtcNow
                                                            Else
                                                                tmpdate = Date.Now
                                                            End If
                                                            Dim UpdateClientTagDataSource As New ClassClientTagDataSource("ServiceTimeUpdate", tmpdate, True, tmpdate, 0)
                                                            tmpClientTagsDataSource(0) = UpdateClientTagDataSource
                                                            .UpdateValues(tmpClientTagsDataSource)
                                                        End If
                                                    End If

                                                    ' Same expiry rule as in the idle path. Kept
                                                    ' DBDataChange and buffered driver connections still
                                                    ' receive the union; an expired ordinary connection
                                                    ' does not.
                                                    If .LastSendTime.AddSeconds(.WatchdogRate + 1) < tmp_Timmenow Then
                                                        If Not .IsDBDataChangeTags And Not (.IsDriverInterfaceTags And BufferDriverIoTPublish) Then
                                                            ConnectionGUIDsToRemove.Add(.InstanceGUID)  'this close the current connection data queue
                                                            'reset the properties for a new data set
                                                        Else
                                                            If FENREVELStoreAndForward.StoreDataLogBufferToDisk Then
                                                                If .NumberInDataQueue > 200 Then
                                                                    Dim currentTime = DateTime.UtcNow
                                                                    If .LastDataBufferWriteTime.AddSeconds(60) < currentTime Or .LastDataBufferWriteTime > currentTime Then
                                                                        .StoreDataQueueToDisk()
                                                                    End If
                                                                End If
                                                            Else
                                                                If .NumberInDataQueue > MaximumDataLoggingRecords Then
                                                                    ConnectionGUIDsToRemove.Add(.InstanceGUID)
                                                                    If FENREVELLogs.m_LogErrors Then
                                                                        FENREVELLogs.LogError("ProcessClientTagValues: Data Log Data Change or Event Client Host connection removed due to watchdog loss")
                                                                    End If
                                                                End If
                                                            End If

                                                            .UpdateValues(tmpClientTagsUnionList)
                                                        End If
                                                    Else
                                                        .UpdateValues(tmpClientTagsUnionList)
                                                    End If

                                                Else
                                                    ' Non-sync connections that reach this point have no
                                                    ' watchdog and get the union.
                                                    .UpdateValues(tmpClientTagsUnionList)
                                                End If
                                            End If


                                        End With
                                    Catch ex As Exception
                                    End Try
                                Next

                                If ConnectionGUIDsToRemove.Count > 0 Then
                                    For Each ClientConnectionGUID As String In ConnectionGUIDsToRemove
                                        Try
                                            With CType(colClientTagsHostData(ClientConnectionGUID), ClassClientTagsHostData)
                                                TagsToBeRemoved = .AllTagsToBeRemoved()
                                                If TagsToBeRemoved.GetLength(0) > 0 Then
                                                    For Each tagbasetoberemove In TagsToBeRemoved
                                                        If dicAllTagsToBeRemoved.ContainsKey(tagbasetoberemove) = False Then
                                                            dicAllTagsToBeRemoved.Add(tagbasetoberemove, tagbasetoberemove)
                                                        End If
                                                    Next
                                                End If
                                                CountOfRemoveClientTagBroadcasts += 1
                                                colClientTagsHostData.Remove(ClientConnectionGUID)
                                            End With
                                        Catch Exp As Exception
                                        End Try
                                    Next
                                End If

                                If dicAllTagsToBeRemoved.Count > 0 Then
                                    'now we must check for the presence of these tags in other Client Host Connections
                                    Dim colAllKeysToRemove As New List(Of Object)
                                    Dim tmpbasetagfromAllRemoveTags As String
                                    Dim tmpClientTagsHostData2 As ClassClientTagsHostData
                                    For Each tmpClientTagsHostData2 In colClientTagsHostData.Values
                                        'ok now for each tag in the remove list
                                        colAllKeysToRemove.Clear()

                                        SyncLock tmpClientTagsHostData2.colClientTagPoints

                                            For Each tmpbasetagfromAllRemoveTags In dicAllTagsToBeRemoved.Keys
                                                If tmpClientTagsHostData2.colClientTagPoints.ContainsKey(tmpbasetagfromAllRemoveTags) Then
                                                    colAllKeysToRemove.Add(tmpbasetagfromAllRemoveTags)
                                                End If
                                            Next
                                        End SyncLock

                                        'ok remove tags from the remove list that were still in competeting hosts
                                        If colAllKeysToRemove.Count > 0 Then

                                            For Each removeKey As String In colAllKeysToRemove
                                                If dicAllTagsToBeRemoved.ContainsKey(removeKey) = True Then
                                                    dicAllTagsToBeRemoved.Remove(removeKey)
                                                End If
                                            Next

                                        End If

                                    Next 'tmpClientTagsHostData

                                    'ok now at this point the only tags in the dicAllTagsToBeRemoved dictionary
                                    'are the old tags that were found in this closing host and no where else
                                    'we can present them to be removed
                                    If dicAllTagsToBeRemoved.Count > 0 Then

                                        'and remove them 
                                        SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                                            For Each KeyItemToRemove As String In dicAllTagsToBeRemoved.Keys
                                                If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(KeyItemToRemove) = False Then
                                                    ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Add(KeyItemToRemove, "")
                                                End If
                                            Next
                                        End SyncLock
                                    End If

                                End If


                            End If

                        End SyncLock

                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then
                            FENREVELLogs.LogError("ProcessClientTagValues: Exception: " & ex.Message)
                        End If
                    End Try

                    ' Send pass: each connection with queued data, or every connection on a
                    ' ProcessNow tick, is serviced.
                    SyncLock colClientTagsHostData
                        If colClientTagsHostData.Count > 0 Then
                            Dim tmpClientTagsHostData As ClassClientTagsHostData

                            m_LastIndexInProcessValuesStep26 = 5

                            Try

                                For Each keyvalue As KeyValuePair(Of String, Object) In colClientTagsHostData
                                    Try
                                        tmpClientTagsHostData = CType(keyvalue.Value, ClassClientTagsHostData)
                                        If tmpClientTagsHostData.NumberInDataQueue > 0 Or ProcessNow Then
                                            m_LastIndexInProcessValuesStep26 = 6

                                            ' Non-sync connections are pushed through
                                            ' BroadcastClientTagData. Sync connections only have
                                            ' their queue converted by ProcessDataToByteQueue, to
                                            ' be collected by their next poll.
                                            If tmpClientTagsHostData.SyncConnection = False Then
                                                m_LastIndexInProcessValuesStep26 = 7
                                                BroadcastClientTagData(CType(tmpClientTagsHostData.localGetDataToSend(0, False, False, False, False, False), Object()))
                                            Else
                                                'queue the data in the Client Host to be picked up in a RefreshTags call.
                                                If tmpClientTagsHostData.NumberInDataQueue > 0 Then
                                                    tmpClientTagsHostData.ProcessDataToByteQueue()
                                                End If
                                            End If

                                        End If
                                    Catch ex As Exception
                                    End Try
                                Next

                            Catch Exp As Exception
                            End Try

                            m_LastIndexInProcessValuesStep26 = 8

                            If ClientTagBufferFileConnectionGUIDsUsed.Count > 0 Then

                                SyncLock m_colClientTagThreadInstanceGUIDs
                                    m_LastIndexInProcessValuesStep26 = 9

                                    Dim dicAllTagsToBeRemoved As New Dictionary(Of String, Object)()

                                    Dim TagsToBeRemoved() As String
                                    Dim tagbasetoberemove As String
                                    Dim colAllKeysToRemove As New List(Of Object)

                                    Dim tmpGuidItem As String

                                    For Each tmpGuidItem In ClientTagBufferFileConnectionGUIDsUsed

                                        Try
                                            tmpClientTagsHostData = CType(colClientTagsHostData(tmpGuidItem), ClassClientTagsHostData)
                                            m_LastIndexInProcessValuesStep26 = 10
                                            TagsToBeRemoved = tmpClientTagsHostData.AllTagsToBeRemoved()
                                            m_LastIndexInProcessValuesStep26 = 11

                                            If TagsToBeRemoved.GetLength(0) > 0 Then
                                                For Each tagbasetoberemove In TagsToBeRemoved
                                                    If dicAllTagsToBeRemoved.ContainsKey(tagbasetoberemove) = False Then
                                                        dicAllTagsToBeRemoved.Add(tagbasetoberemove, tagbasetoberemove)
                                                    End If

                                                Next
                                            End If

                                            m_LastIndexInProcessValuesStep26 = 12
                                            CountOfRemoveClientTagBroadcasts += 1
                                            colClientTagsHostData.Remove(tmpGuidItem)

                                            If m_colClientTagThreadInstanceGUIDs.ContainsKey(tmpGuidItem) Then
                                                m_colClientTagThreadInstanceGUIDs.Remove(tmpGuidItem)
                                            End If

                                            m_LastIndexInProcessValuesStep26 = 13
                                        Catch exp As Exception
                                        End Try

                                    Next 'tmpGuidItem

                                    m_LastIndexInProcessValuesStep26 = 14

                                    If dicAllTagsToBeRemoved.Count > 0 Then
                                        m_LastIndexInProcessValuesStep26 = 15

                                        'now we must check for the presence of these tags in other Client Host Connections
                                        Dim tmpbasetagfromAllRemoveTags As String
                                        Dim tmpClientTagsHostData2 As ClassClientTagsHostData
                                        For Each tmpClientTagsHostData2 In colClientTagsHostData.Values
                                            'ok now for each tag in the remove list
                                            colAllKeysToRemove.Clear()

                                            SyncLock tmpClientTagsHostData2.colClientTagPoints

                                                For Each tmpbasetagfromAllRemoveTags In dicAllTagsToBeRemoved.Keys
                                                    If tmpClientTagsHostData2.colClientTagPoints.ContainsKey(tmpbasetagfromAllRemoveTags) Then
                                                        colAllKeysToRemove.Add(tmpbasetagfromAllRemoveTags)
                                                    End If
                                                Next
                                            End SyncLock

                                            'ok remove tags from the remove list that were still in competeting hosts
                                            If colAllKeysToRemove.Count > 0 Then

                                                For Each removeKey As String In colAllKeysToRemove
                                                    If dicAllTagsToBeRemoved.ContainsKey(removeKey) = True Then
                                                        dicAllTagsToBeRemoved.Remove(removeKey)
                                                    End If
                                                Next

                                            End If

                                        Next 'tmpClientTagsHostData

                                        m_LastIndexInProcessValuesStep26 = 16

                                        'ok now at this point the only tags in the dicAllTagsToBeRemoved dictionary
                                        'are the old tags that were found in this closing host and no where else
                                        'we can present them to be removed
                                        If dicAllTagsToBeRemoved.Count > 0 Then
                                            m_LastIndexInProcessValuesStep26 = 17
                                            'and remove them 
                                            SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                                                SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                                                    m_LastIndexInProcessValuesStep26 = 19
                                                    For Each KeyItemToRemove As String In dicAllTagsToBeRemoved.Keys
                                                        If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(KeyItemToRemove) = False Then
                                                            ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Add(KeyItemToRemove, "")
                                                        End If
                                                        If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(KeyItemToRemove) Then
                                                            ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Remove(KeyItemToRemove)
                                                        End If
                                                    Next
                                                End SyncLock
                                            End SyncLock
                                        End If

                                    End If
                                End SyncLock
                            End If  'ClientTagBufferFileConnectionGUIDsUsed.Count > 0

                        End If
                    End SyncLock

                Catch ex As Exception
                    If FENREVELLogs.m_LogErrors Then
                        FENREVELLogs.LogError("ModuleOPCSystems: ProcessClientTagValues: Main Exception: " & ex.Message)
                    End If
                End Try

                ' Cleared after every tick that reached this point, including one that ended in a
                ' logged exception.
                m_InProcessClientTagValues = False

            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the packet was handed to a send thread or the connection is sync.
    ''' </summary>
    Private Shared Function BroadcastClientTagData(clientTagData As Object()) As Boolean

        Return SafeInvokeClientTagsDataEvent(clientTagData)

    End Function

    ''' <summary>
    ''' Hands one packet to the send thread registered for the connection named in element 3.
    ''' Packets shorter than five elements return False. Sync connections count as sent without any
    ''' work. A failed thread, or any exception while handling it, removes the thread record and the
    ''' connection and queues its orphaned tags. Otherwise the packet goes to the thread only if its
    ''' previous run is Done; a busy thread, or an unknown host, returns False.
    ''' </summary>
    Private Shared Function SafeInvokeClientTagsDataEvent(clientTagData As Object()) As Boolean
        Try

            Dim Sent As Boolean = False

            ' Exit Try jumps past the Catch to the end of the function, which returns the Boolean
            ' default False.
            If clientTagData.GetLength(0) < 5 Then Exit Try

            CountOfSafeInvokeClientTagsDataEvent += 1

            Dim hostName As String

            hostName = CStr(clientTagData(3))
            ' Here the send-thread table is locked first and the connection dictionary inside it.
            SyncLock m_colClientTagThreadInstanceGUIDs
                If m_colClientTagThreadInstanceGUIDs.ContainsKey(hostName) Then
                    Dim clsClientTagThreadSend As ClassClientTagSendThread = CType(m_colClientTagThreadInstanceGUIDs(hostName), ClassClientTagSendThread)
                    If clsClientTagThreadSend IsNot Nothing Then
                        Try
                            If clsClientTagThreadSend.SyncConnection Then
                                Sent = True
                            Else
                                ' A failed thread takes its connection with it, and the
                                ' connection's tags go through the same orphan check as the other
                                ' removal paths.
                                If clsClientTagThreadSend.Failed Then
                                    Try
                                        m_colClientTagThreadInstanceGUIDs.Remove(hostName)
                                    Catch Exp As Exception
                                    End Try
                                    Try
                                        SyncLock colClientTagsHostData


                                            Dim dicAllTagsToBeRemoved As New Dictionary(Of String, Object)()
                                            Dim TagsToBeRemoved() As String
                                            Dim tagbasetoberemove As String
                                            Dim colAllKeysToRemove As New List(Of Object)
                                            Dim tmpClientTagsHostDataRemoved As ClassClientTagsHostData

                                            Try
                                                tmpClientTagsHostDataRemoved = CType(colClientTagsHostData(hostName), ClassClientTagsHostData)
                                                TagsToBeRemoved = tmpClientTagsHostDataRemoved.AllTagsToBeRemoved()
                                                If TagsToBeRemoved.GetLength(0) > 0 Then
                                                    For Each tagbasetoberemove In TagsToBeRemoved
                                                        If dicAllTagsToBeRemoved.ContainsKey(tagbasetoberemove) = False Then
                                                            dicAllTagsToBeRemoved.Add(tagbasetoberemove, tagbasetoberemove)
                                                        End If
                                                    Next
                                                End If
                                                CountOfRemoveClientTagBroadcasts += 1
                                                colClientTagsHostData.Remove(hostName)
                                            Catch Exp As Exception
                                            End Try

                                            If dicAllTagsToBeRemoved.Count > 0 Then
                                                'now we must check for the presence of these tags in other Client Host Connections
                                                For Each tmpClientTagsHostData2 As ClassClientTagsHostData In colClientTagsHostData.Values
                                                    'ok now for each tag in the remove list
                                                    colAllKeysToRemove.Clear()

                                                    SyncLock tmpClientTagsHostData2.colClientTagPoints

                                                        For Each tagbasetoberemove In dicAllTagsToBeRemoved.Keys
                                                            If tmpClientTagsHostData2.colClientTagPoints.ContainsKey(tagbasetoberemove) Then
                                                                colAllKeysToRemove.Add(tagbasetoberemove)
                                                            End If
                                                        Next
                                                    End SyncLock

                                                    'ok remove tags from the remove list that were still in competeting hosts
                                                    If colAllKeysToRemove.Count > 0 Then

                                                        For Each removeKey As String In colAllKeysToRemove
                                                            If dicAllTagsToBeRemoved.ContainsKey(removeKey) = True Then
                                                                dicAllTagsToBeRemoved.Remove(removeKey)
                                                            End If
                                                        Next

                                                    End If

                                                Next 'tmpClientTagsHostData

                                                'ok now at this point the only tags in the dicAllTagsToBeRemoved dictionary
                                                'are the old tags that were found in this closing host and no where else
                                                'we can present them to be removed
                                                If dicAllTagsToBeRemoved.Count > 0 Then

                                                    'and remove them 
                                                    SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                                                        SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                                                            For Each KeyItemToRemove As String In dicAllTagsToBeRemoved.Keys
                                                                If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(KeyItemToRemove) = False Then
                                                                    ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Add(KeyItemToRemove, "")
                                                                End If
                                                                If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(KeyItemToRemove) Then
                                                                    ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Remove(KeyItemToRemove)
                                                                End If
                                                            Next
                                                        End SyncLock
                                                    End SyncLock
                                                End If

                                            End If

                                        End SyncLock
                                    Catch ex As Exception
                                    End Try
                                Else
                                    ' Done is cleared before Execute, so a packet arriving during
                                    ' the send is not handed to the same thread.
                                    If clsClientTagThreadSend.Done Then
                                        clsClientTagThreadSend.Done = False
                                        clsClientTagThreadSend.clientTagData = clientTagData
                                        clsClientTagThreadSend.Execute()
                                        Sent = True
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' Any exception while handling the thread leads to the same removal as
                            ' a failed thread.
                            Try
                                m_colClientTagThreadInstanceGUIDs.Remove(hostName)
                            Catch exp As Exception
                            End Try
                            Try
                                SyncLock colClientTagsHostData


                                    Dim dicAllTagsToBeRemoved As New Dictionary(Of String, Object)()
                                    Dim TagsToBeRemoved() As String
                                    Dim tagbasetoberemove As String
                                    Dim colAllKeysToRemove As New List(Of Object)
                                    Dim tmpClientTagsHostDataRemoved As ClassClientTagsHostData

                                    Try
                                        tmpClientTagsHostDataRemoved = CType(colClientTagsHostData(hostName), ClassClientTagsHostData)
                                        TagsToBeRemoved = tmpClientTagsHostDataRemoved.AllTagsToBeRemoved()
                                        If TagsToBeRemoved.GetLength(0) > 0 Then
                                            For Each tagbasetoberemove In TagsToBeRemoved
                                                If dicAllTagsToBeRemoved.ContainsKey(tagbasetoberemove) = False Then
                                                    dicAllTagsToBeRemoved.Add(tagbasetoberemove, tagbasetoberemove)
                                                End If
                                            Next
                                        End If
                                        CountOfRemoveClientTagBroadcasts += 1
                                        colClientTagsHostData.Remove(hostName)
                                    Catch Exp As Exception
                                    End Try

                                    If dicAllTagsToBeRemoved.Count > 0 Then
                                        'now we must check for the presence of these tags in other Client Host Connections
                                        For Each tmpClientTagsHostData2 As ClassClientTagsHostData In colClientTagsHostData.Values
                                            'ok now for each tag in the remove list
                                            colAllKeysToRemove.Clear()

                                            SyncLock tmpClientTagsHostData2.colClientTagPoints

                                                For Each tagbasetoberemove In dicAllTagsToBeRemoved.Keys
                                                    If tmpClientTagsHostData2.colClientTagPoints.ContainsKey(tagbasetoberemove) Then
                                                        colAllKeysToRemove.Add(tagbasetoberemove)
                                                    End If
                                                Next
                                            End SyncLock

                                            'ok remove tags from the remove list that were still in competeting hosts
                                            If colAllKeysToRemove.Count > 0 Then

                                                For Each removeKey As String In colAllKeysToRemove
                                                    If dicAllTagsToBeRemoved.ContainsKey(removeKey) = True Then
                                                        dicAllTagsToBeRemoved.Remove(removeKey)
                                                    End If
                                                Next

                                            End If

                                        Next 'tmpClientTagsHostData

                                        'ok now at this point the only tags in the dicAllTagsToBeRemoved dictionary
                                        'are the old tags that were found in this closing host and no where else
                                        'we can present them to be removed
                                        If dicAllTagsToBeRemoved.Count > 0 Then

                                            'and remove them 
                                            SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                                                SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                                                    For Each KeyItemToRemove As String In dicAllTagsToBeRemoved.Keys
                                                        If ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.ContainsKey(KeyItemToRemove) = False Then
                                                            ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Add(KeyItemToRemove, "")
                                                        End If
                                                        If ModuleCommon.ListOfTagsToAddDriverInterfaceItems.ContainsKey(KeyItemToRemove) Then
                                                            ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Remove(KeyItemToRemove)
                                                        End If
                                                    Next
                                                End SyncLock
                                            End SyncLock
                                        End If

                                    End If

                                End SyncLock
                            Catch ex2 As Exception
                            End Try
                        End Try
                    End If
                End If
            End SyncLock

            Return Sent

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: SafeInvokeClientTagsDataEvent: Main Exception: " & ex.Message)
            End If

            Return False

        End Try

    End Function

#End Region

    ''' <summary>
    ''' In AddClientTags, this selects both the suffix added to the parameter path and which
    ''' parameter update method becomes the delegate. None, or any value not listed there, uses the
    ''' bare path and TagClientValueUpdate. CalcTagsAdded and SetAlarmTextCalcTagsAdded register
    ''' calculation delegates instead.
    ''' </summary>
    Friend Enum ClientTagValueUpdateType As Integer
        None = 0
        CalcTagsAdded = 1
        SetAlarmText = 2
        ResetTimeOnAndCount = 3
        ExecuteDeviceRead = 4
        SourceTagValueForBadQuality = 5
        IsOPCEnableCommTag = 6
        AlarmEnableWithTag = 7
        SetAlarmTextCalcTagsAdded = 8
        IsDriverInterfaceEnableCommTag = 9
        IsTargetTag = 10
        Total_Active_By_Tag = 11
        Total_Gain_By_Tag = 12
        Total_Reset_By_Tag = 13
        IsQualityStatsResetByTag = 14
        TableName = 15
        WhereString = 16
        OrderByString = 17
    End Enum

End Class
