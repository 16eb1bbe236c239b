' Coordinates all driver-interface runtimes from a single 30 ms timer callback. On each tick it
' drains the shared queues filled by other parts of the program and hands their contents, by
' driver name, to the matching ClassDriverInterfaceRuntime. In order, a tick routes published host
' values, creates, updates and removes runtimes as the driver configuration changes, applies tag
' additions and removals, and forwards writes and device reads. It then starts idle runtimes on
' the thread pool, longest-waiting first, never letting more than MaxDriverInterfaceThreads be
' pending at once. The Runtime flag is sampled once per tick and compared with the previous tick's
' value to detect starting and stopping.
Imports System.Collections.Concurrent
Imports System.Threading

Public Class ClassDriverInterfacesAll

    ''' <summary>
    ''' Set when a tick throws. The next tick that completes without an exception clears it and logs
    ''' the recovery message, so a run of failures followed by a success produces a single "Main OK"
    ''' entry.
    ''' </summary>
    Private m_SystemError01 As Boolean = False
    ''' <summary>
    ''' Created with the instance, with a due time and a period of 30 ms each. TimerRoutine first
    ''' fires 30 ms after construction and then every 30 ms on thread-pool threads, whether or not
    ''' the previous callback has finished.
    ''' </summary>
    Private localTimer As Threading.Timer = New Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' Reentrancy guard that stays True while a tick is being processed. A callback that finds it
    ''' True returns at once, so a slow tick causes later ticks to be skipped rather than run at the
    ''' same time. One example is a tick blocked in the GUI config handshake or waiting for a
    ''' runtime to shut down.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    ''' <summary>
    ''' Private lock used only for the test-and-set of m_InTimerRoutine, so two overlapping timer
    ''' callbacks cannot both enter the tick body.
    ''' </summary>
    Private ReadOnly m_InTimerRoutineLock As New Object

    ''' <summary>
    ''' Maps each driver name to its ClassDriverInterfaceRuntime, one runtime per name. Entries are
    ''' added and removed only inside TimerRoutine, which takes this dictionary's own lock around
    ''' each Add and Remove. The Friend methods that enumerate it take the same lock.
    ''' </summary>
    Friend m_RuntimeInterfaces As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Maps a driver name to a DelegateTimerRoutine bound to that runtime's EnableToRun. The
    ''' dispatcher at the end of a tick starts a driver only if it has an entry here. This map is
    ''' kept in step with m_RuntimeInterfaces on every add and remove.
    ''' </summary>
    Private m_ListOfDriverInterfaceDelegates As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps a driver name to a ClassDriverInterfaceOrder. The order record tracks whether the
    ''' driver is pending (launched and not yet reported done) and the tick count at its last
    ''' launch. That count decides the launch order.
    ''' </summary>
    Private m_ListOfDriverInterfaceOrder As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Counts ticks that reach the dispatcher. The value is copied into LastExecuteCount when a
    ''' driver is launched, so a smaller stored value means that driver has waited longer.
    ''' </summary>
    Private m_ExecuteCount As Long = 0

    ''' <summary>
    ''' Parameterless signature matching EnableToRun, which lets a runtime be started through
    ''' Task.Run from m_ListOfDriverInterfaceDelegates.
    ''' </summary>
    Public Delegate Sub DelegateTimerRoutine()

    ''' <summary>
    ''' Set from outside this class. TimerRoutine copies it once into lastRuntime at the start of
    ''' each tick, so every step of one tick sees the same value even if it changes meanwhile.
    ''' </summary>
    Friend Runtime As Boolean = False
    ''' <summary>
    ''' Value of Runtime as seen by the last tick that finished without an exception. It is compared
    ''' with the current tick's value to detect the inactive-to-active and active-to-inactive
    ''' transitions.
    ''' </summary>
    Private m_LastRuntime As Boolean = False
    ''' <summary>
    ''' Becomes True on the first tick that sees Runtime active and is never reset in this class. As
    ''' a result, the restart signals are raised only when runtime becomes active again after an
    ''' earlier active period, not on the very first start.
    ''' </summary>
    Private m_RuntimeHasBeenActive As Boolean = False

    ''' <summary>
    ''' Maps a driver name to an inner map of full tag path to ClassDriverInterfaceTagAndDelegate,
    ''' holding tags added since the last delivery. Each tick sends these to the runtimes through
    ''' UpdateTagConfigs and then clears the map.
    ''' </summary>
    Private DriverInterfacesListContainingTagChanges As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps a driver name to all tags currently assigned to it, dynamic tags included. Unlike the
    ''' changes map, it persists while runtime is active and is replayed in full to a runtime
    ''' created in the same tick. A driver's entry is dropped once its last tag is removed.
    ''' </summary>
    Private DriverInterfacesListContainingAllTags As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Maps a full tag path to the driver name it is currently assigned to, for non-dynamic tags
    ''' only. It is used to find the previous driver when a tag is reassigned or removed.
    ''' </summary>
    Private ListOfTagsDefinedToConfigList As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Set by HostTagChanged from any thread. The next tick consumes it, resetting it before it
    ''' notifies every runtime.
    ''' </summary>
    Private m_HostTagChanged As Boolean = False

    ''' <summary>
    ''' Maps a driver name to its host and client ID for drivers currently flagged with a duplicate
    ''' MQTT client ID. This lets the error be logged once when a duplicate appears and cleared once
    ''' when it goes away. The dictionary also serves as the lock for that bookkeeping.
    ''' </summary>
    Private m_SystemErrorClientsDup As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Concurrent queue that hands MQTT write arrays from MQTT_WriteValues callers to the timer
    ''' tick, which drains it completely each time.
    ''' </summary>
    Private m_MQTT_WriteValuesQueue As New ConcurrentQueue(Of Object())

    ''' <summary>
    ''' Only raises a flag. Several calls within one 30 ms period therefore result in a single
    ''' HostTagChanged call on each runtime at the next tick.
    ''' </summary>
    Friend Sub HostTagChanged()
        m_HostTagChanged = True
    End Sub
    ''' <summary>
    ''' The array is expected to hold consecutive 9-element records whose element 1 is the driver
    ''' name. The next tick splits it into records and groups them per driver.
    ''' </summary>
    Friend Sub MQTT_WriteValues(FullWriteValuesArray As Object())
        m_MQTT_WriteValuesQueue.Enqueue(FullWriteValuesArray)
    End Sub

    ''' <summary>
    ''' Appends each runtime's ModbusStats one after another, in dictionary order and with no
    ''' separator. Returns an empty string when no runtimes exist.
    ''' </summary>
    Friend Function GetModbusStats() As String
        Dim returnStr As New Text.StringBuilder
        SyncLock m_RuntimeInterfaces
            For Each localDriverInterfaceRuntime As ClassDriverInterfaceRuntime In m_RuntimeInterfaces.Values
                returnStr.Append(localDriverInterfaceRuntime.ModbusStats)
            Next
        End SyncLock
        Return returnStr.ToString
    End Function
    ''' <summary>
    ''' Asks every current runtime to reset its own Modbus counters. The runtime dictionary lock is
    ''' held throughout, so no runtime is added or removed mid-loop.
    ''' </summary>
    Friend Sub ResetModbusStats()
        SyncLock m_RuntimeInterfaces
            For Each localDriverInterfaceRuntime As ClassDriverInterfaceRuntime In m_RuntimeInterfaces.Values
                localDriverInterfaceRuntime.ResetModbusStats()
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Each runtime adds its own counters into the caller's dictionary d. How keys are combined is
    ''' up to each runtime's AddDiagnostics.
    ''' </summary>
    Friend Sub AddDiagnostics(d As Dictionary(Of String, Long))
        SyncLock m_RuntimeInterfaces
            For Each localDriverInterfaceRuntime As ClassDriverInterfaceRuntime In m_RuntimeInterfaces.Values
                localDriverInterfaceRuntime.AddDiagnostics(d)
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Looks the name up without taking the dictionary lock. Returns Nothing when no runtime with
    ''' that name exists.
    ''' </summary>
    Friend Function GetDriverRuntime(Name As String) As ClassDriverInterfaceRuntime
        If m_RuntimeInterfaces.ContainsKey(Name) Then
            GetDriverRuntime = DirectCast(m_RuntimeInterfaces(Name), ClassDriverInterfaceRuntime)
        Else
            GetDriverRuntime = Nothing
        End If
    End Function
    ''' <summary>
    ''' Forwards the check to the named runtime. A name with no runtime yields False.
    ''' </summary>
    Friend Function CheckDriverDisabledAndQualityOverride(Name As String) As Boolean
        If m_RuntimeInterfaces.ContainsKey(Name) Then
            CheckDriverDisabledAndQualityOverride = DirectCast(m_RuntimeInterfaces(Name), ClassDriverInterfaceRuntime).CheckDriverDisabledAndQualityOverride
        Else
            CheckDriverDisabledAndQualityOverride = False
        End If
    End Function
    ''' <summary>
    ''' Flags every driver whose MQTTHostAndClientID matches that of a driver seen earlier in
    ''' enumeration order. It raises a system error for each newly flagged driver and clears it for
    ''' drivers that are no longer duplicates. Example: if A, B and C all report the same ID, A is
    ''' registered first and B and C are flagged. If C later changes its ID, only B stays flagged
    ''' and C's error is cleared.
    ''' </summary>
    Friend Sub CheckForDuplicateMQTTClientIDs()

        ' Maps each client ID to the first driver name seen with it.
        Dim SearchForDuplicates As New Dictionary(Of String, Object)
        ' Maps each driver name to its client ID, for every driver after the first one sharing
        ' that ID.
        Dim DuplicatesFound As New Dictionary(Of String, Object)

        SyncLock m_RuntimeInterfaces
            For Each DriverRuntime As ClassDriverInterfaceRuntime In m_RuntimeInterfaces.Values
                Dim AClientID As String = DriverRuntime.MQTTHostAndClientID
                ' Runtimes reporting "Shutdown" or an empty string take no part in the check, so
                ' several such drivers are never reported as duplicates of each other.
                If AClientID = "Shutdown" OrElse AClientID = "" Then Continue For
                If SearchForDuplicates.ContainsKey(AClientID) Then
                    ' Keeps a driver name from being added twice if it is seen more than once.
                    If DuplicatesFound.ContainsKey(DriverRuntime.Name) = False Then
                        DuplicatesFound.Add(DriverRuntime.Name, AClientID)
                    End If
                Else
                    SearchForDuplicates.Add(AClientID, DriverRuntime.Name)
                End If
            Next

        End SyncLock

        ' Raise phase: only drivers not already in m_SystemErrorClientsDup are logged, so a
        ' duplicate that persists across calls is reported once rather than on every call.
        SyncLock m_SystemErrorClientsDup
            For Each Entity As KeyValuePair(Of String, Object) In DuplicatesFound
                Dim DriverName As String = Entity.Key
                Dim ClientIDAndHost As String = CStr(Entity.Value)
                If m_SystemErrorClientsDup.ContainsKey(DriverName) = False Then
                    m_SystemErrorClientsDup.Add(DriverName, ClientIDAndHost)
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", DriverName, "Duplicate Client ID", 1, "Cannot assign the same Client ID to the same host from multiple drivers" + vbCrLf + ClientIDAndHost, False, False, "", New StackFrame(0, True))
                End If
            Next

            ' Names are collected here and removed afterwards, because a Dictionary cannot be
            ' modified while it is being enumerated.
            Dim RemoveList As New List(Of Object)

            For Each Entity As KeyValuePair(Of String, Object) In m_SystemErrorClientsDup
                Dim DriverName As String = Entity.Key
                ' A previously flagged driver that is absent from this call's duplicates is logged
                ' with the "unique or removed" message and then forgotten.
                If DuplicatesFound.ContainsKey(DriverName) = False Then
                    Dim ClientIDAndHost As String = CStr(Entity.Value)
                    FENREVELLogs.LogSystemError(0, False, "MQTT", DriverName, "Duplicate Client ID", 1, "Client ID is unique or removed" + vbCrLf + ClientIDAndHost, False, False, "")
                    RemoveList.Add(DriverName)
                End If
            Next

            For Each DriverName As String In RemoveList
                m_SystemErrorClientsDup.Remove(DriverName)
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' One tick of the coordinator, run on a thread-pool thread by localTimer. Steps run in a fixed
    ''' order: published values, host-tag broadcast, GUI config handshake, runtime
    ''' add/update/remove, tag removals, tag additions, dynamic tags, start/stop handling with
    ''' writes, device reads, host value queues, MQTT writes, and dispatch. Every queue is drained
    ''' completely, so items addressed to a driver with no runtime are discarded.
    ''' </summary>
    Private Sub TimerRoutine(ByVal State As Object)

        ' Test-and-set under the lock: only the callback that flips the flag from False to True
        ' does the work, and any overlapping callback returns without doing anything.
        Dim enterRoutine As Boolean = False
        SyncLock m_InTimerRoutineLock
            If m_InTimerRoutine = False Then
                m_InTimerRoutine = True
                enterRoutine = True
            End If
        End SyncLock
        If enterRoutine Then

            ' Snapshot of Runtime used by every runtime-dependent step of this tick.
            Dim lastRuntime As Boolean = Runtime

            ' Increments the shared counter once for each tick that passes the reentrancy guard.
            FENREVELProcess.ThreadCountDriverInterfacesAll += 1

            Try
                ' Get the host values into the driver
                Dim LocalValues As New List(Of Object)
                Dim CurrentValues As Object()
                ' Drains every array queued since the last tick. Each array is a flat list of
                ' 5-element records.
                While FENREVELClientTags.DriverRawValuesQueue.TryDequeue(CurrentValues)
                    LocalValues.Add(CurrentValues)
                End While

                Dim LocalProcessValuesArray As Object() = LocalValues.ToArray
                Dim LocalDriverRuntime As ClassDriverInterfaceRuntime
                Dim DestNameValuesHashList As New Dictionary(Of String, Object)


                If LocalProcessValuesArray.Length > 0 Then
                    ' Use the destinatun name to give all the values to the appropriate driver interfaces
                    SyncLock ModuleCommon.ListOfTagsForDrivers
                        For Each DestNameValue As Object() In LocalProcessValuesArray
                            ' Number of 5-element records in the array. For a 10-element array
                            ' this gives 2, with records starting at indexes 0 and 5.
                            Dim DestNameCount As Integer = DestNameValue.GetLength(0) / 5
                            If DestNameCount > 0 Then
                                For i As Integer = 0 To DestNameCount - 1
                                    ' Element 0 of each record is the destination name, which is
                                    ' the key into ListOfTagsForDrivers. Names not found there are
                                    ' skipped.
                                    Dim DestFN As String = DestNameValue(i * 5)
                                    If ModuleCommon.ListOfTagsForDrivers.ContainsKey(DestFN) Then
                                        ' Each name in the set gets its own copy of the full
                                        ' 5-element record appended to its list. These names are
                                        ' matched against runtime names below, so a record mapped
                                        ' to {"D1","D2"} reaches both drivers.
                                        Dim tagset As HashSet(Of String) = ModuleCommon.ListOfTagsForDrivers(DestFN)
                                        Dim ATagFN As String
                                        For Each ATagFN In tagset
                                            Dim localCache As List(Of Object)
                                            If DestNameValuesHashList.ContainsKey(ATagFN) Then
                                                localCache = DestNameValuesHashList(ATagFN)
                                            Else
                                                localCache = New List(Of Object)
                                                DestNameValuesHashList.Add(ATagFN, localCache)
                                            End If
                                            localCache.Add(DestNameValue(i * 5))
                                            localCache.Add(DestNameValue(i * 5 + 1))
                                            localCache.Add(DestNameValue(i * 5 + 2))
                                            localCache.Add(DestNameValue(i * 5 + 3))
                                            localCache.Add(DestNameValue(i * 5 + 4))
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End SyncLock
                End If

                ' Update all drivers with the new values
                If DestNameValuesHashList.Count > 0 Then
                    ' Only runtimes with PublishTagsFeature set receive values. Records collected
                    ' for names with no runtime, or for runtimes without the feature, are dropped.
                    SyncLock m_RuntimeInterfaces
                        For Each LocalDriverRuntime In m_RuntimeInterfaces.Values
                            If LocalDriverRuntime.PublishTagsFeature Then
                                If DestNameValuesHashList.ContainsKey(LocalDriverRuntime.Name) Then
                                    Dim Values As List(Of Object) = DestNameValuesHashList(LocalDriverRuntime.Name)
                                    ' The runtime receives one flat array of 5-element records, in
                                    ' the order the records were dequeued.
                                    LocalDriverRuntime.UpdatePublishValues(Values.ToArray)
                                End If
                            End If
                        Next
                    End SyncLock
                End If


                ' The flag is cleared before the broadcast, so a HostTagChanged call arriving
                ' during the loop sets it again and is handled on the next tick rather than lost.
                If m_HostTagChanged Then
                    m_HostTagChanged = False
                    SyncLock m_RuntimeInterfaces
                        ' Loop through drivers
                        For Each LocalDriverInterfaceRuntime As ClassDriverInterfaceRuntime In m_RuntimeInterfaces.Values
                            LocalDriverInterfaceRuntime.HostTagChanged()
                        Next
                    End SyncLock

                End If

                ' Don't let GUI affect Driver threads until config has been downloaded
                If ModuleCommon.DriverInterfaceConfigRequest Then
                    ' Handshake with the GUI: the tick sets OKToDriverInterfaceConfig and then
                    ' blocks, polling every 10 ms, until another thread sets it back to False.
                    ' While blocked, the reentrancy guard stays set, so other ticks are skipped
                    ' and no driver is dispatched.
                    ModuleCommon.OKToDriverInterfaceConfig = True
                    Do While ModuleCommon.OKToDriverInterfaceConfig  ' Wait for GUI
                        Thread.Sleep(10)
                    Loop
                End If
                ' Collects the names of runtimes created in this tick. After the tag steps, each
                ' of them receives all tags already known for it.
                Dim ListOfDriversAdded As New List(Of Object)
                ' Configuration changes are applied only when runtime was active at the start of
                ' the tick. Otherwise ADriverInterfaceRuntimesChanged stays set and is acted on
                ' after runtime becomes active.
                If DriverInterfaceManager.Instance.ADriverInterfaceRuntimesChanged And lastRuntime Then
                    DriverInterfaceManager.Instance.ADriverInterfaceRuntimesChanged = False
                    ' RuntimeChangedToActive is raised further down when runtime restarts. Here it
                    ' forces every configured driver through the update-or-create path, even when
                    ' its PropertyChanged is False.
                    Dim DriverAdded As Boolean = FENREVELDrivers.RuntimeChangedToActive
                    FENREVELDrivers.RuntimeChangedToActive = False

                    Dim localListOfDriversRemoved As New List(Of Object)

                    ' Any runtime whose name no longer has a configuration is marked for shutdown.
                    ' The GPIO runtime is excluded because it is created from tag assignments, not
                    ' from the configuration list.
                    For Each Nam As String In m_RuntimeInterfaces.Keys
                        If DriverInterfaceManager.Instance.DriverInterfaceConfigsForRuntime.ContainsKey(Nam) = False And Nam <> "GPIO_Driver_X" Then ' no longer exists
                            ' Stop and remove from runtimes
                            localListOfDriversRemoved.Add(Nam)
                        End If
                    Next


                    ' Handles each configured driver whose properties changed. An existing runtime
                    ' gets the new property set and recomputes its execute values. A missing
                    ' runtime is created and registered with a launch delegate and an order record
                    ' whose LastExecuteCount is 0, so it sorts ahead of drivers that have already
                    ' run.
                    For Each DriverNameValuePair As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.DriverInterfaceConfigsForRuntime
                        Dim localDriverInterface As ClassDriverInterface = DriverNameValuePair.Value
                        If localDriverInterface.PropertyChanged Or DriverAdded Then  ' If the config changed
                            localDriverInterface.PropertyChanged = False

                            If m_RuntimeInterfaces.ContainsKey(DriverNameValuePair.Key) Then ' Update the runtime if it exist
                                Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(DriverNameValuePair.Key), ClassDriverInterfaceRuntime)
                                localDriverInterfaceRuntime.ApplyPropertySet(localDriverInterface.GetPropertySet)
                                ' Setting the values required for execute
                                localDriverInterfaceRuntime.ProcessTagValueForExecute()
                            Else
                                ' Create the runtime Then
                                Dim localDriverInterfaceRuntime As New ClassDriverInterfaceRuntime(localDriverInterface.GetPropertyNames, localDriverInterface.GetProperties(True))
                                ' Only the Add is locked. The runtime is fully constructed before
                                ' the Friend methods can see it.
                                SyncLock m_RuntimeInterfaces
                                    m_RuntimeInterfaces.Add(DriverNameValuePair.Key, localDriverInterfaceRuntime)
                                End SyncLock

                                localDriverInterfaceRuntime.ProcessTagValueForExecute()

                                ' Adding to the list of added DriverInterfaces for later pickup of the host tags for the new driver
                                ListOfDriversAdded.Add(DriverNameValuePair.Key)

                                ' An existing entry under the same name is overwritten instead of
                                ' added, so Dictionary.Add cannot throw on a leftover key.
                                If m_ListOfDriverInterfaceDelegates.ContainsKey(DriverNameValuePair.Key) Then
                                    m_ListOfDriverInterfaceDelegates.Item(DriverNameValuePair.Key) = New DelegateTimerRoutine(AddressOf localDriverInterfaceRuntime.EnableToRun)
                                Else
                                    m_ListOfDriverInterfaceDelegates.Add(DriverNameValuePair.Key, New DelegateTimerRoutine(AddressOf localDriverInterfaceRuntime.EnableToRun))
                                End If

                                If m_ListOfDriverInterfaceOrder.ContainsKey(DriverNameValuePair.Key) Then
                                    m_ListOfDriverInterfaceOrder.Item(DriverNameValuePair.Key) = New ClassDriverInterfaceOrder(DriverNameValuePair.Key, 0)
                                Else
                                    m_ListOfDriverInterfaceOrder.Add(DriverNameValuePair.Key, New ClassDriverInterfaceOrder(DriverNameValuePair.Key, 0))
                                End If


                                ' When the runtime count reaches MaxDriverInterfaceThreads,
                                ' ThreadControlForDriverInterfaces becomes True and
                                ' AllDriverInterfacesAllowedToRun becomes False. For example, with
                                ' a maximum of 8, adding the eighth runtime flips both flags.
                                ' Below 8, ThreadControl is set False.
                                If m_RuntimeInterfaces.Count >= ModuleCommon.MaxDriverInterfaceThreads Then
                                    ModuleCommon.ThreadControlForDriverInterfaces = True
                                Else
                                    ModuleCommon.ThreadControlForDriverInterfaces = False
                                End If

                                If m_RuntimeInterfaces.Count >= ModuleCommon.MaxDriverInterfaceThreads Then
                                    ModuleCommon.AllDriverInterfacesAllowedToRun = False
                                End If

                            End If

                        End If
                    Next

                    ' Removals run after the add/update loop. Each removed runtime is shut down
                    ' before it is taken out of all three dictionaries.
                    If localListOfDriversRemoved.Count > 0 Then
                        For Each DriverInterfaceName As String In localListOfDriversRemoved
                            If m_RuntimeInterfaces.ContainsKey(DriverInterfaceName) Then
                                Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(DriverInterfaceName), ClassDriverInterfaceRuntime)
                                localDriverInterfaceRuntime.Shutdown("Driver Interface Changed")
                                SyncLock m_RuntimeInterfaces
                                    m_RuntimeInterfaces.Remove(DriverInterfaceName)
                                End SyncLock
                                If m_ListOfDriverInterfaceDelegates.ContainsKey(DriverInterfaceName) Then
                                    m_ListOfDriverInterfaceDelegates.Remove(DriverInterfaceName)
                                End If
                                If m_ListOfDriverInterfaceOrder.ContainsKey(DriverInterfaceName) Then
                                    m_ListOfDriverInterfaceOrder.Remove(DriverInterfaceName)
                                End If
                                ' Hysteresis: ThreadControl is cleared only once the count drops
                                ' below half the maximum. With a maximum of 8, that happens at 3
                                ' runtimes but not at 4. AllDriverInterfacesAllowedToRun, by
                                ' contrast, returns to True as soon as the count is below 8.
                                If m_RuntimeInterfaces.Count < ModuleCommon.MaxDriverInterfaceThreads / 2 Then
                                    ModuleCommon.ThreadControlForDriverInterfaces = False
                                End If
                                If m_RuntimeInterfaces.Count < ModuleCommon.MaxDriverInterfaceThreads Then
                                    ModuleCommon.AllDriverInterfacesAllowedToRun = True
                                End If

                            End If
                        Next
                    End If

                End If

                ' Tag removals. The pending removals are snapshotted and cleared even while
                ' runtime is inactive, so removals that arrive while stopped are discarded rather
                ' than applied later.
                If FENREVELDrivers.ADriverInterfaceTagRemoved Then
                    Dim DriverInterfaceTagFullPath As String
                    FENREVELDrivers.ADriverInterfaceTagRemoved = False

                    Dim LocalListOfDriverInterfaceFullPaths As String() = Array.Empty(Of String)()

                    ' This step and the tag-addition step take the two manager tables' locks in
                    ' the same order: add table first, then remove table.
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable
                        SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable
                            Dim NumberOfDriverInterfaces As Integer = DriverInterfaceManager.Instance.DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable.Count
                            If NumberOfDriverInterfaces > 0 Then
                                ' Copying and clearing under the locks means that a removal queued
                                ' by another thread after this point is kept for the next tick.
                                ReDim LocalListOfDriverInterfaceFullPaths(NumberOfDriverInterfaces - 1)
                                DriverInterfaceManager.Instance.DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable.Values.CopyTo(LocalListOfDriverInterfaceFullPaths, 0)
                                DriverInterfaceManager.Instance.DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable.Clear()
                            End If
                        End SyncLock
                    End SyncLock

                    If lastRuntime Then
                        If LocalListOfDriverInterfaceFullPaths.Length > 0 Then
                            Dim AllDriversHashtable As New Dictionary(Of String, Object) ' Project the driver/tag list that changed
                            Dim localHashtableOfTags As Dictionary(Of String, Object)
                            For Each DriverInterfaceTagFullPath In LocalListOfDriverInterfaceFullPaths
                                ' Remove old entries in the allTagsList when driver assignment changed
                                If ListOfTagsDefinedToConfigList.ContainsKey(DriverInterfaceTagFullPath) Then
                                    Dim OldDriverInterface As String = CStr(ListOfTagsDefinedToConfigList.Item(DriverInterfaceTagFullPath))
                                    ListOfTagsDefinedToConfigList.Remove(DriverInterfaceTagFullPath)
                                    If DriverInterfacesListContainingTagChanges.ContainsKey(OldDriverInterface) Then
                                        localHashtableOfTags = DirectCast(DriverInterfacesListContainingTagChanges(OldDriverInterface), Dictionary(Of String, Object))
                                        If localHashtableOfTags.ContainsKey(DriverInterfaceTagFullPath) Then
                                            localHashtableOfTags.Remove(DriverInterfaceTagFullPath)
                                            If localHashtableOfTags.Count < 1 Then
                                                DriverInterfacesListContainingTagChanges.Remove(OldDriverInterface)
                                            End If
                                        End If
                                    End If
                                    If DriverInterfacesListContainingAllTags.ContainsKey(OldDriverInterface) Then
                                        localHashtableOfTags = DirectCast(DriverInterfacesListContainingAllTags(OldDriverInterface), Dictionary(Of String, Object))
                                        If localHashtableOfTags.ContainsKey(DriverInterfaceTagFullPath) Then
                                            localHashtableOfTags.Remove(DriverInterfaceTagFullPath)
                                            If localHashtableOfTags.Count < 1 Then
                                                DriverInterfacesListContainingAllTags.Remove(OldDriverInterface)
                                            End If
                                        End If
                                    End If

                                    ' Groups the removed paths by their old driver, collapsing
                                    ' duplicates, so each runtime receives a single RemoveTags
                                    ' call per tick.
                                    If AllDriversHashtable.ContainsKey(OldDriverInterface) = False Then ' Driver Not in list
                                        localHashtableOfTags = New Dictionary(Of String, Object)
                                        AllDriversHashtable.Add(OldDriverInterface, localHashtableOfTags)
                                    Else
                                        localHashtableOfTags = DirectCast(AllDriversHashtable(OldDriverInterface), Dictionary(Of String, Object))
                                    End If
                                    If localHashtableOfTags.ContainsKey(DriverInterfaceTagFullPath) = False Then
                                        localHashtableOfTags.Add(DriverInterfaceTagFullPath, DriverInterfaceTagFullPath)

                                    End If
                                End If
                            Next

                            If AllDriversHashtable.Count > 0 Then
                                For Each AllDriversHashtableEntry As KeyValuePair(Of String, Object) In AllDriversHashtable
                                    If m_RuntimeInterfaces.ContainsKey(AllDriversHashtableEntry.Key) Then
                                        Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(AllDriversHashtableEntry.Key), ClassDriverInterfaceRuntime)
                                        localHashtableOfTags = DirectCast(AllDriversHashtableEntry.Value, Dictionary(Of String, Object))
                                        ' The declared size is Count - 1 because VB array bounds
                                        ' are upper indexes. Every grouped driver holds at least
                                        ' one path, so the bound is never negative.
                                        Dim localListOfDriverInterfacesFullPath(localHashtableOfTags.Count - 1) As String
                                        localHashtableOfTags.Values.CopyTo(localListOfDriverInterfacesFullPath, 0)
                                        localDriverInterfaceRuntime.RemoveTags(localListOfDriverInterfacesFullPath)
                                    End If
                                Next
                            End If
                        End If
                    End If

                End If

                ' Tag additions reported through the manager. The add table is snapshotted and
                ' cleared under both locks even when runtime is inactive, and in that case the
                ' additions are dropped.
                If DriverInterfaceManager.Instance.ADriverInterfaceTagChanged Then
                    DriverInterfaceManager.Instance.ADriverInterfaceTagChanged = False

                    If FENREVELLogs.m_LogTransactionsDriverInterface Then
                        FENREVELLogs.LogTransaction("ClassDriverInterfaceAll: TimerRoutine: ADriverInterfaceTagChanged")
                    End If

                    Dim localDriverInterfaceTagsToAddToRuntimeAllArray As ClassDriverInterfaceTagAndDelegate() = Array.Empty(Of ClassDriverInterfaceTagAndDelegate)()
                    Dim numberOfClassTagAndDelegates As Integer
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable
                        SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable
                            numberOfClassTagAndDelegates = DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable.Count
                            If numberOfClassTagAndDelegates > 0 Then
                                ReDim localDriverInterfaceTagsToAddToRuntimeAllArray(numberOfClassTagAndDelegates - 1)
                                DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable.Values.CopyTo(localDriverInterfaceTagsToAddToRuntimeAllArray, 0)
                                DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable.Clear()
                            End If
                        End SyncLock
                    End SyncLock

                    If lastRuntime Then
                        If numberOfClassTagAndDelegates > 0 Then
                            Dim ListOfTagsHashtable As Dictionary(Of String, Object)
                            Dim LocalClassTagAndDelegate As ClassDriverInterfaceTagAndDelegate
                            ' A tag whose assignment moved to another driver is first removed from
                            ' the previous driver's maps. It is then upserted into both maps for
                            ' its new driver, and the assignment map is updated. If a path appears
                            ' twice in one snapshot, the later entry replaces the earlier one.
                            For Each LocalClassTagAndDelegate In localDriverInterfaceTagsToAddToRuntimeAllArray

                                ' Remove old entries in the allTagsList when driver assignment changed
                                If ListOfTagsDefinedToConfigList.ContainsKey(LocalClassTagAndDelegate.FullTagPath) Then
                                    Dim OldDriverInterface As String = CStr(ListOfTagsDefinedToConfigList.Item(LocalClassTagAndDelegate.FullTagPath))
                                    If OldDriverInterface <> LocalClassTagAndDelegate.DriverInterface Then ' Only check for change
                                        If DriverInterfacesListContainingTagChanges.ContainsKey(OldDriverInterface) Then
                                            ListOfTagsHashtable = DirectCast(DriverInterfacesListContainingTagChanges(OldDriverInterface), Dictionary(Of String, Object))
                                            If ListOfTagsHashtable.ContainsKey(LocalClassTagAndDelegate.FullTagPath) Then
                                                ListOfTagsHashtable.Remove(LocalClassTagAndDelegate.FullTagPath)
                                                If ListOfTagsHashtable.Count < 1 Then
                                                    DriverInterfacesListContainingTagChanges.Remove(OldDriverInterface)
                                                End If
                                            End If
                                        End If
                                        If DriverInterfacesListContainingAllTags.ContainsKey(OldDriverInterface) Then
                                            ListOfTagsHashtable = DirectCast(DriverInterfacesListContainingAllTags(OldDriverInterface), Dictionary(Of String, Object))
                                            If ListOfTagsHashtable.ContainsKey(LocalClassTagAndDelegate.FullTagPath) Then
                                                ListOfTagsHashtable.Remove(LocalClassTagAndDelegate.FullTagPath)
                                                If ListOfTagsHashtable.Count < 1 Then
                                                    DriverInterfacesListContainingAllTags.Remove(OldDriverInterface)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                If DriverInterfacesListContainingTagChanges.ContainsKey(LocalClassTagAndDelegate.DriverInterface) = False Then ' Driver Not in list
                                    ListOfTagsHashtable = New Dictionary(Of String, Object)
                                    DriverInterfacesListContainingTagChanges.Add(LocalClassTagAndDelegate.DriverInterface, ListOfTagsHashtable)
                                Else
                                    ListOfTagsHashtable = DirectCast(DriverInterfacesListContainingTagChanges(LocalClassTagAndDelegate.DriverInterface), Dictionary(Of String, Object))
                                End If
                                If ListOfTagsHashtable.ContainsKey(LocalClassTagAndDelegate.FullTagPath) = False Then
                                    ListOfTagsHashtable.Add(LocalClassTagAndDelegate.FullTagPath, LocalClassTagAndDelegate)
                                Else
                                    ListOfTagsHashtable.Item(LocalClassTagAndDelegate.FullTagPath) = LocalClassTagAndDelegate
                                End If

                                If DriverInterfacesListContainingAllTags.ContainsKey(LocalClassTagAndDelegate.DriverInterface) = False Then ' Driver Not in list
                                    ListOfTagsHashtable = New Dictionary(Of String, Object)
                                    DriverInterfacesListContainingAllTags.Add(LocalClassTagAndDelegate.DriverInterface, ListOfTagsHashtable)
                                Else
                                    ListOfTagsHashtable = DirectCast(DriverInterfacesListContainingAllTags(LocalClassTagAndDelegate.DriverInterface), Dictionary(Of String, Object))
                                End If
                                If ListOfTagsHashtable.ContainsKey(LocalClassTagAndDelegate.FullTagPath) = False Then
                                    ListOfTagsHashtable.Add(LocalClassTagAndDelegate.FullTagPath, LocalClassTagAndDelegate)
                                Else
                                    ListOfTagsHashtable.Item(LocalClassTagAndDelegate.FullTagPath) = LocalClassTagAndDelegate
                                End If


                                If ListOfTagsDefinedToConfigList.ContainsKey(LocalClassTagAndDelegate.FullTagPath) Then
                                    ListOfTagsDefinedToConfigList.Item(LocalClassTagAndDelegate.FullTagPath) = LocalClassTagAndDelegate.DriverInterface
                                Else
                                    ListOfTagsDefinedToConfigList.Add(LocalClassTagAndDelegate.FullTagPath, LocalClassTagAndDelegate.DriverInterface)
                                End If

                                ' ***** GPIO Driver support *****
                                If LocalClassTagAndDelegate.DriverInterface = "GPIO_Driver_X" Then
                                    If Not m_RuntimeInterfaces.ContainsKey(LocalClassTagAndDelegate.DriverInterface) Then ' Haven't added this tag yet

                                        Dim localDriverInterfaceRuntime As New ClassDriverInterfaceRuntime({"Name", "Driver"}, {"GPIO_Driver_X", "GPIO"})
                                        SyncLock m_RuntimeInterfaces
                                            m_RuntimeInterfaces.Add(LocalClassTagAndDelegate.DriverInterface, localDriverInterfaceRuntime)
                                        End SyncLock

                                        If m_ListOfDriverInterfaceDelegates.ContainsKey(LocalClassTagAndDelegate.DriverInterface) Then
                                            m_ListOfDriverInterfaceDelegates.Item(LocalClassTagAndDelegate.DriverInterface) = New DelegateTimerRoutine(AddressOf localDriverInterfaceRuntime.EnableToRun)
                                        Else
                                            m_ListOfDriverInterfaceDelegates.Add(LocalClassTagAndDelegate.DriverInterface, New DelegateTimerRoutine(AddressOf localDriverInterfaceRuntime.EnableToRun))
                                        End If

                                        If m_ListOfDriverInterfaceOrder.ContainsKey(LocalClassTagAndDelegate.DriverInterface) Then
                                            m_ListOfDriverInterfaceOrder.Item(LocalClassTagAndDelegate.DriverInterface) = New ClassDriverInterfaceOrder(LocalClassTagAndDelegate.DriverInterface, 0)
                                        Else
                                            m_ListOfDriverInterfaceOrder.Add(LocalClassTagAndDelegate.DriverInterface, New ClassDriverInterfaceOrder(LocalClassTagAndDelegate.DriverInterface, 0))
                                        End If

                                        ' Applies the same thread thresholds used when configured
                                        ' runtimes are created.
                                        If m_RuntimeInterfaces.Count >= ModuleCommon.MaxDriverInterfaceThreads Then
                                            ModuleCommon.ThreadControlForDriverInterfaces = True
                                        Else
                                            ModuleCommon.ThreadControlForDriverInterfaces = False
                                        End If

                                        If m_RuntimeInterfaces.Count >= ModuleCommon.MaxDriverInterfaceThreads Then
                                            ModuleCommon.AllDriverInterfacesAllowedToRun = False
                                        End If
                                    End If

                                End If
                                ' ***** End GPIO Driver support *****


                            Next
                        End If

                        ' Delivers the accumulated changes per driver. A driver with a runtime
                        ' receives them through UpdateTagConfigs with False. For a driver with no
                        ' runtime, each tag's value delegate is invoked once with Nothing, the
                        ' current time (UTC when TimeStampIsUTC), False and False. The map is then
                        ' cleared in both cases.
                        If DriverInterfacesListContainingTagChanges.Count > 0 Then
                            For Each de As KeyValuePair(Of String, Object) In DriverInterfacesListContainingTagChanges
                                If m_RuntimeInterfaces.ContainsKey(de.Key) Then
                                    Dim localHashtableOfTags As Dictionary(Of String, Object) = CType(de.Value, Dictionary(Of String, Object))
                                    Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(de.Key), ClassDriverInterfaceRuntime)

                                    localDriverInterfaceRuntime.UpdateTagConfigs(localHashtableOfTags, False)
                                    If FENREVELLogs.m_LogTransactionsDriverInterface Then
                                        FENREVELLogs.LogTransaction("ClassDriverInterfaceAll: TimerRoutine: localDriverInterfaceRuntime.UpdateTagConfigs(de.Value) de.Key: " + de.Key.ToString)
                                    End If
                                Else
                                    Dim localTS As DateTime
                                    If ModuleCommon.TimeStampIsUTC Then
                                        localTS = DateTime.UtcNow
                                    Else
                                        localTS = DateTime.Now
                                    End If
                                    For Each drv As ClassDriverInterfaceTagAndDelegate In DirectCast(de.Value, Dictionary(Of String, Object)).Values
                                        drv.DelegateForValueUpdate.Invoke(Nothing, localTS, False, False)
                                    Next
                                End If
                            Next
                            DriverInterfacesListContainingTagChanges.Clear()
                        End If
                    End If
                End If

                ' Dynamic tags queued through FENREVELDrivers. As with the other tables, this one
                ' is emptied even while runtime is inactive.
                If FENREVELDrivers.ADriverInterfaceDynamicTagChanged Then

                    FENREVELDrivers.ADriverInterfaceDynamicTagChanged = False

                    Dim localDriverInterfaceTagsToAddToRuntimeDynamicArray As ClassDriverInterfaceTagAndDelegate() = Array.Empty(Of ClassDriverInterfaceTagAndDelegate)
                    Dim numberOfDynamicTags As Integer
                    SyncLock FENREVELDrivers.DriverInterfaceTagsToAddToRuntimeDynamic_Hashtable
                        numberOfDynamicTags = FENREVELDrivers.DriverInterfaceTagsToAddToRuntimeDynamic_Hashtable.Count
                        If numberOfDynamicTags > 0 Then
                            ReDim localDriverInterfaceTagsToAddToRuntimeDynamicArray(numberOfDynamicTags - 1)
                            FENREVELDrivers.DriverInterfaceTagsToAddToRuntimeDynamic_Hashtable.Values.CopyTo(localDriverInterfaceTagsToAddToRuntimeDynamicArray, 0)
                            FENREVELDrivers.DriverInterfaceTagsToAddToRuntimeDynamic_Hashtable.Clear()
                        End If
                    End SyncLock

                    If lastRuntime Then
                        ' Per-driver group holding only this tick's dynamic tags. These tags are
                        ' also merged into the all-tags map but are not recorded in the assignment
                        ' map, so the reassignment and removal steps never find them there.
                        Dim localListOfDriversDyn As New Dictionary(Of String, Object)
                        If numberOfDynamicTags > 0 Then
                            Dim localListOfTags As Dictionary(Of String, Object)
                            Dim ALocalClassTagAndDelegate As ClassDriverInterfaceTagAndDelegate
                            For Each ALocalClassTagAndDelegate In localDriverInterfaceTagsToAddToRuntimeDynamicArray

                                If localListOfDriversDyn.ContainsKey(ALocalClassTagAndDelegate.DriverInterface) = False Then ' Datasource Not in list
                                    localListOfTags = New Dictionary(Of String, Object)
                                    localListOfDriversDyn.Add(ALocalClassTagAndDelegate.DriverInterface, localListOfTags)
                                Else
                                    localListOfTags = DirectCast(localListOfDriversDyn(ALocalClassTagAndDelegate.DriverInterface), Dictionary(Of String, Object))
                                End If
                                If localListOfTags.ContainsKey(ALocalClassTagAndDelegate.FullTagPath) = False Then
                                    localListOfTags.Add(ALocalClassTagAndDelegate.FullTagPath, ALocalClassTagAndDelegate)
                                Else
                                    localListOfTags.Item(ALocalClassTagAndDelegate.FullTagPath) = ALocalClassTagAndDelegate
                                End If
                                If DriverInterfacesListContainingAllTags.ContainsKey(ALocalClassTagAndDelegate.DriverInterface) = False Then ' Datasource Not in list
                                    localListOfTags = New Dictionary(Of String, Object)
                                    DriverInterfacesListContainingAllTags.Add(ALocalClassTagAndDelegate.DriverInterface, localListOfTags)
                                Else
                                    localListOfTags = DirectCast(DriverInterfacesListContainingAllTags(ALocalClassTagAndDelegate.DriverInterface), Dictionary(Of String, Object))
                                End If
                                If localListOfTags.ContainsKey(ALocalClassTagAndDelegate.FullTagPath) = False Then
                                    localListOfTags.Add(ALocalClassTagAndDelegate.FullTagPath, ALocalClassTagAndDelegate)
                                Else
                                    localListOfTags.Item(ALocalClassTagAndDelegate.FullTagPath) = ALocalClassTagAndDelegate
                                End If

                            Next
                        End If

                        If localListOfDriversDyn.Count > 0 Then
                            For Each de As KeyValuePair(Of String, Object) In localListOfDriversDyn
                                If m_RuntimeInterfaces.ContainsKey(de.Key) Then
                                    Dim localListOfTags As Dictionary(Of String, Object) = DirectCast(de.Value, Dictionary(Of String, Object))
                                    Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(de.Key), ClassDriverInterfaceRuntime)
                                    ' Dynamic tags are delivered with True as the second argument.
                                    ' Drivers without a runtime get the same Nothing-value
                                    ' delegate call as regular tags.
                                    localDriverInterfaceRuntime.UpdateTagConfigs(localListOfTags, True)
                                    If FENREVELLogs.m_LogTransactionsDriverInterface Then
                                        FENREVELLogs.LogTransaction("ClassDriverInterfaceAll: TimerRoutine: localDriverInterfaceRuntime.UpdateTagConfigs(de.Value) de.Key: " + de.Key.ToString)
                                    End If
                                Else
                                    Dim localListOfTags As Dictionary(Of String, Object) = DirectCast(de.Value, Dictionary(Of String, Object))
                                    Dim localTS As DateTime
                                    If ModuleCommon.TimeStampIsUTC Then
                                        localTS = DateTime.UtcNow
                                    Else
                                        localTS = DateTime.Now
                                    End If

                                    For Each drv As ClassDriverInterfaceTagAndDelegate In localListOfTags.Values
                                        drv.DelegateForValueUpdate.Invoke(Nothing, localTS, False, False)
                                    Next
                                End If
                            Next

                        End If
                    End If

                End If

                ' End add tags to runtime code


                If lastRuntime Then
                    ' Inactive-to-active transition after an earlier active period. Raising
                    ' RuntimeChangedToActive makes the next configuration pass re-apply every
                    ' driver, and ADriverPropertyChanged is raised with it. The first activation
                    ' raises neither, because m_RuntimeHasBeenActive is still False.
                    If Not m_LastRuntime AndAlso m_RuntimeHasBeenActive Then
                        FENREVELDrivers.RuntimeChangedToActive = True
                        FENREVELDrivers.ADriverPropertyChanged = True ' Indicate that all tags in runtime must be polled at least once
                    End If
                    m_RuntimeHasBeenActive = True
                    ' Each runtime created this tick receives every tag already assigned to its
                    ' name in one UpdateTagConfigs call. This covers tags that arrived before the
                    ' runtime existed.
                    If ListOfDriversAdded.Count > 0 Then
                        If DriverInterfacesListContainingAllTags.Count > 0 Then
                            For Each Nam As String In ListOfDriversAdded
                                If DriverInterfacesListContainingAllTags.ContainsKey(Nam) AndAlso m_RuntimeInterfaces.ContainsKey(Nam) Then
                                    Dim localHashtableOfTags As Dictionary(Of String, Object) = DirectCast(DriverInterfacesListContainingAllTags(Nam), Dictionary(Of String, Object))
                                    Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(Nam), ClassDriverInterfaceRuntime)
                                    localDriverInterfaceRuntime.UpdateTagConfigs(localHashtableOfTags, False)
                                    If FENREVELLogs.m_LogTransactionsDriverInterface Then
                                        FENREVELLogs.LogTransaction("ClassDriverInterfaceAll: TimerRoutine: localListOfDriversAdded.Count > 0 Calling localDriverInterfaceRuntime.UpdateTagConfigs(localHashtableOfTags)")
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' Place writes in to the driver read tasks
                    Dim WriteTask As Object()

                    Dim WriteValues As New List(Of Object())
                    Dim TempValues As Object()
                    ' Each write entry is [driver name, value]. Values are grouped per driver and
                    ' handed over in queue order, with one UpdateWriteValues call per driver.
                    ' Writes for names with no runtime are dropped.
                    While DriverInterfaceManager.Instance.DriverInterfaceWriteQueue.TryDequeue(TempValues)
                        WriteValues.Add(TempValues)
                    End While

                    ' WriteTask stays an empty array when nothing was dequeued.
                    WriteTask = Array.Empty(Of Object)
                    Dim LocalValuesCount As Integer = WriteValues.Count
                    If LocalValuesCount > 0 Then WriteTask = WriteValues.ToArray

                    If LocalValuesCount > 0 Then
                        Dim LocalArray As Object()
                        Dim DriverName As String
                        Dim tDriverValues As New Dictionary(Of String, Object)
                        Dim tvalues As List(Of Object)
                        For Each LocalArray In WriteTask
                            DriverName = CStr(LocalArray(0))
                            If tDriverValues.ContainsKey(DriverName) Then
                                tvalues = CType(tDriverValues(DriverName), List(Of Object))
                            Else
                                tvalues = New List(Of Object)
                                tDriverValues.Add(DriverName, tvalues)
                            End If
                            tvalues.Add(LocalArray(1))
                        Next
                        For Each ValuePair As KeyValuePair(Of String, Object) In tDriverValues
                            If m_RuntimeInterfaces.ContainsKey(ValuePair.Key) Then
                                Dim valueRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(ValuePair.Key), ClassDriverInterfaceRuntime)
                                tvalues = CType(ValuePair.Value, List(Of Object))
                                valueRuntime.UpdateWriteValues(tvalues.ToArray)
                            End If
                        Next
                    End If

                    ' Azure IoT writes sit in a shared table mapping a driver name to a list. Each
                    ' known runtime receives its list, then the whole table is cleared under the
                    ' same lock, which drops lists for unknown names.
                    SyncLock ModuleCommon.WritesToAzureIoTHashtable
                        If ModuleCommon.WritesToAzureIoTHashtable.Count > 0 Then
                            For Each localWritesArrayListValue As KeyValuePair(Of String, Object) In ModuleCommon.WritesToAzureIoTHashtable
                                If m_RuntimeInterfaces.ContainsKey(localWritesArrayListValue.Key) Then
                                    Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(localWritesArrayListValue.Key), ClassDriverInterfaceRuntime)
                                    Dim localWritesArrayNeedsConverting As List(Of Object) = CType(localWritesArrayListValue.Value, List(Of Object))
                                    localDriverInterfaceRuntime.AzureWriteValues(localWritesArrayNeedsConverting)
                                End If
                            Next
                            ModuleCommon.WritesToAzureIoTHashtable.Clear()
                        End If
                    End SyncLock
                Else
                    ' Active-to-inactive transition. All tag bookkeeping is cleared, and every
                    ' runtime except a Modbus slave is shut down and removed, so Modbus slave
                    ' runtimes stay registered while runtime is stopped.
                    If m_LastRuntime Then ' was true now false
                        DriverInterfacesListContainingTagChanges.Clear()
                        DriverInterfacesListContainingAllTags.Clear()
                        ListOfTagsDefinedToConfigList.Clear()
                        Dim listToRemove As New List(Of Object)
                        If m_RuntimeInterfaces.Count > 0 Then
                            For Each de As KeyValuePair(Of String, Object) In m_RuntimeInterfaces
                                Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = CType(de.Value, ClassDriverInterfaceRuntime)
                                If localDriverInterfaceRuntime.Driver = DriverTypes.Modbus AndAlso localDriverInterfaceRuntime.ModbusType = ModbusTypes.Slave Then
                                    ' Leave threads running for servers
                                Else
                                    localDriverInterfaceRuntime.Shutdown("Runtime Stopped")
                                    ' The tick stays here until the runtime reports IsShutdown,
                                    ' calling EnableToRun every 10 ms in the meantime. Throughout
                                    ' this wait the reentrancy guard stays set.
                                    Do Until localDriverInterfaceRuntime.IsShutdown
                                        localDriverInterfaceRuntime.EnableToRun()
                                        Thread.Sleep(10)
                                    Loop
                                    listToRemove.Add(de.Key)
                                End If
                            Next
                            ' Removal is deferred until after the enumeration, because
                            ' m_RuntimeInterfaces cannot change while it is being enumerated.
                            For Each s1 As String In listToRemove
                                SyncLock m_RuntimeInterfaces
                                    m_RuntimeInterfaces.Remove(s1)
                                End SyncLock
                                If m_ListOfDriverInterfaceDelegates.ContainsKey(s1) Then
                                    m_ListOfDriverInterfaceDelegates.Remove(s1)
                                End If
                                If m_ListOfDriverInterfaceOrder.ContainsKey(s1) Then
                                    m_ListOfDriverInterfaceOrder.Remove(s1)
                                End If
                            Next
                        End If
                    End If
                End If

                ' Any exception while routing device reads is ignored, so the remaining steps of
                ' the tick still run. Items already dequeued when the exception occurs are not
                ' retried.
                Try
                    ' Reads were sent to the driver already
                    ' Process all values read requested by Drivers and update values for all tags in runtime
                    ' Process all known device reads

                    Dim ALocalClassTagAndDelegate As ClassDriverInterfaceTagAndDelegate
                    Dim ALocalClassTagAndDelegateAsObject As Object = Nothing
                    Dim DeviceReadValues As New List(Of ClassDriverInterfaceTagAndDelegate)
                    ' Device-read items are dequeued every tick. While runtime is inactive they
                    ' are discarded. While active, they are grouped by driver and passed to
                    ' UpdateDeviceReadItems as a typed array.
                    While ModuleCommon.DeviceReadDriverInterfaceItems.TryDequeue(ALocalClassTagAndDelegateAsObject)
                        ALocalClassTagAndDelegate = CType(ALocalClassTagAndDelegateAsObject, ClassDriverInterfaceTagAndDelegate)
                        DeviceReadValues.Add(ALocalClassTagAndDelegate)
                    End While

                    Dim localDriverInterfaceTagsToAddToRuntimeAllArray As ClassDriverInterfaceTagAndDelegate() = DeviceReadValues.ToArray
                    If lastRuntime Then
                        If localDriverInterfaceTagsToAddToRuntimeAllArray.GetLength(0) > 0 Then
                            Dim tLocalListOfDevice As New Dictionary(Of String, Object)
                            Dim localListOfTagAndDelegates As List(Of Object)

                            For Each LocalDataPoint As ClassDriverInterfaceTagAndDelegate In localDriverInterfaceTagsToAddToRuntimeAllArray
                                If tLocalListOfDevice.ContainsKey(LocalDataPoint.DriverInterface) Then
                                    localListOfTagAndDelegates = CType(tLocalListOfDevice(LocalDataPoint.DriverInterface), List(Of Object))
                                Else
                                    localListOfTagAndDelegates = New List(Of Object)
                                    tLocalListOfDevice.Add(LocalDataPoint.DriverInterface, localListOfTagAndDelegates)
                                End If
                                localListOfTagAndDelegates.Add(LocalDataPoint)
                            Next
                            For Each Rtlder As KeyValuePair(Of String, Object) In tLocalListOfDevice
                                localListOfTagAndDelegates = CType(Rtlder.Value, List(Of Object))
                                If m_RuntimeInterfaces.ContainsKey(Rtlder.Key) Then
                                    Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(Rtlder.Key), ClassDriverInterfaceRuntime)

                                    localDriverInterfaceRuntime.UpdateDeviceReadItems(Array.ConvertAll(localListOfTagAndDelegates.ToArray(), Function(x) CType(x, ClassDriverInterfaceTagAndDelegate)))
                                End If
                            Next
                        End If
                    End If

                Catch ex As Exception
                End Try

                ' Process writes to drivers
                Dim WriteTaskHost As Object()

                ' Host values from the MQTT queue. Each entry is [driver name, Object() values]
                ' and goes to that runtime's UpdateValues. This queue and the Kafka, AWS IoT
                ' Gateway and Azure IoT queues below are processed whether or not runtime is
                ' active.
                Dim LocalListOfHostTags As New List(Of Object)
                Dim TempListOfHostTags As Object
                While ModuleCommon.MQTTValuesQueue.TryDequeue(TempListOfHostTags)
                    LocalListOfHostTags.Add(TempListOfHostTags)
                End While

                WriteTaskHost = LocalListOfHostTags.ToArray

                Dim localHostTagEntry As Object()
                Dim localHostTagValueTagName As String
                Dim localHostTagValueTagValues As Object()

                For Each localHostTagEntry In WriteTaskHost
                    localHostTagValueTagName = CStr(localHostTagEntry(0))
                    localHostTagValueTagValues = CType(localHostTagEntry(1), Object())
                    If m_RuntimeInterfaces.ContainsKey(localHostTagValueTagName) Then
                        Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(localHostTagValueTagName), ClassDriverInterfaceRuntime)

                        localDriverInterfaceRuntime.UpdateValues(localHostTagValueTagValues)
                    End If
                Next

                Dim LocalListOfValues As New List(Of Object)
                Dim TempHostTagValuesQueue As Object

                ' Same entry format and handling as the MQTT host values, with one UpdateValues
                ' call per entry rather than per driver.
                While ModuleCommon.KafkaValuesQueue.TryDequeue(TempHostTagValuesQueue)
                    LocalListOfValues.Add(TempHostTagValuesQueue)
                End While

                Dim LocalProcessValuesArraySolo As Object() = LocalListOfValues.ToArray
                If LocalProcessValuesArraySolo.Length > 0 Then
                    For Each localHostTagNameAndValueArray As Object() In LocalProcessValuesArraySolo
                        Dim localHostTagName As String = localHostTagNameAndValueArray(0)
                        Dim localHostTagValue As Object() = CType(localHostTagNameAndValueArray(1), Object())
                        If m_RuntimeInterfaces.ContainsKey(localHostTagName) Then
                            Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(localHostTagName), ClassDriverInterfaceRuntime)
                            localDriverInterfaceRuntime.UpdateValues(localHostTagValue)
                        End If
                    Next

                End If

                Dim LocalListOfValuesAWIoTGW As New List(Of Object)
                Dim TempProcessValuesAWSIoTGW As Object

                ' Same entry format and handling as the MQTT and Kafka host values.
                While ModuleCommon.AWSIoTGatewayValuesQueue.TryDequeue(TempProcessValuesAWSIoTGW)
                    LocalListOfValuesAWIoTGW.Add(TempProcessValuesAWSIoTGW)
                End While

                Dim LocalProcessValuesArrayAWIoTGW As Object() = LocalListOfValuesAWIoTGW.ToArray
                If LocalProcessValuesArrayAWIoTGW.Length > 0 Then
                    For Each localHostTagNameAndValueArray As Object() In LocalProcessValuesArrayAWIoTGW
                        Dim localHostTagName As String = localHostTagNameAndValueArray(0)
                        Dim localHostTagValue As Object() = CType(localHostTagNameAndValueArray(1), Object())
                        If m_RuntimeInterfaces.ContainsKey(localHostTagName) Then
                            Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(localHostTagName), ClassDriverInterfaceRuntime)
                            localDriverInterfaceRuntime.UpdateValues(localHostTagValue)
                        End If
                    Next

                End If


                Dim LocalListOfValuesAzureIoT As New List(Of Object)
                Dim TempProcessValuesAzureIoT As Object
                ' Same entry format and handling as the other host value queues.
                While ModuleCommon.AzureIoTValuesQueue.TryDequeue(TempProcessValuesAzureIoT)
                    LocalListOfValuesAzureIoT.Add(TempProcessValuesAzureIoT)
                End While

                Dim LocalProcessValuesArrayAzureIoT As Object() = LocalListOfValuesAzureIoT.ToArray
                If LocalProcessValuesArrayAzureIoT.Length > 0 Then
                    For Each localHostTagNameAndValueArray As Object() In LocalProcessValuesArrayAzureIoT
                        Dim localHostTagName As String = localHostTagNameAndValueArray(0)
                        Dim localHostTagValue As Object() = CType(localHostTagNameAndValueArray(1), Object())
                        If m_RuntimeInterfaces.ContainsKey(localHostTagName) Then
                            Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(localHostTagName), ClassDriverInterfaceRuntime)
                            localDriverInterfaceRuntime.UpdateValues(localHostTagValue)
                        End If
                    Next

                End If

                ' Process all runtimes for writes
                Dim ProcessMQTTWriteValues As Object() = Array.Empty(Of Object)
                Dim listOfWriteValues As New List(Of Object())
                Dim ProcessMQTTWriteValuesTemp As Object()
                ' Drains the arrays queued through MQTT_WriteValues since the last tick.
                While m_MQTT_WriteValuesQueue.TryDequeue(ProcessMQTTWriteValuesTemp)
                    listOfWriteValues.Add(ProcessMQTTWriteValuesTemp)
                End While
                If listOfWriteValues.Count > 0 Then
                    ProcessMQTTWriteValues = listOfWriteValues.ToArray
                End If

                If ProcessMQTTWriteValues.GetLength(0) > 0 Then
                    Dim DriverInterfaceValues As New Dictionary(Of String, Object)
                    Dim DriverInterfaceName As String

                    For Each MQTTWriteValueArray As Object() In ProcessMQTTWriteValues
                        ' Each array is split into 9-element records. An 18-element array gives 2
                        ' records, the second starting at index 9 with its driver name at index
                        ' 10. Each record is copied into its own 9-element array and grouped by
                        ' driver name.
                        For I As Integer = 0 To CInt(MQTTWriteValueArray.GetLength(0) / 9) - 1
                            DriverInterfaceName = CStr(MQTTWriteValueArray(I * 9 + 1))  ' the FullTagPathNoDriver/DriverInterface
                            Dim listOfWriteValues3 As List(Of Object)
                            If DriverInterfaceValues.ContainsKey(DriverInterfaceName) Then
                                listOfWriteValues3 = CType(DriverInterfaceValues(DriverInterfaceName), List(Of Object))
                            Else
                                listOfWriteValues3 = New List(Of Object)
                                DriverInterfaceValues.Add(DriverInterfaceName, listOfWriteValues3)
                            End If
                            Dim writeRecord(8) As Object
                            writeRecord(0) = MQTTWriteValueArray(I * 9)
                            writeRecord(1) = MQTTWriteValueArray(I * 9 + 1)
                            writeRecord(2) = MQTTWriteValueArray(I * 9 + 2)
                            writeRecord(3) = MQTTWriteValueArray(I * 9 + 3)
                            writeRecord(4) = MQTTWriteValueArray(I * 9 + 4)
                            writeRecord(5) = MQTTWriteValueArray(I * 9 + 5)
                            writeRecord(6) = MQTTWriteValueArray(I * 9 + 6)
                            writeRecord(7) = MQTTWriteValueArray(I * 9 + 7)
                            writeRecord(8) = MQTTWriteValueArray(I * 9 + 8)
                            listOfWriteValues3.Add(writeRecord)
                        Next
                    Next
                    ' Makes one MQTT_WriteValue call per known driver, passing its records in
                    ' arrival order. Records for unknown names are dropped.
                    For Each driverInterfaceValue As KeyValuePair(Of String, Object) In DriverInterfaceValues
                        DriverInterfaceName = driverInterfaceValue.Key
                        Dim listOfValues As List(Of Object) = CType(driverInterfaceValue.Value, List(Of Object))
                        Dim listOfValuesArray As Object() = listOfValues.ToArray
                        If m_RuntimeInterfaces.ContainsKey(DriverInterfaceName) Then
                            Dim localDriverInterfaceRuntime As ClassDriverInterfaceRuntime = DirectCast(m_RuntimeInterfaces(DriverInterfaceName), ClassDriverInterfaceRuntime)
                            localDriverInterfaceRuntime.MQTT_WriteValue(listOfValuesArray)
                        End If
                    Next
                End If

                ' The tick counter advances before dispatch, so drivers launched in this tick
                ' record the new value.
                m_ExecuteCount += 1

                Dim localDoneArray As String() = Array.Empty(Of String)
                Dim localArrayTemp As String
                Dim localList As New List(Of String)
                ' Names of drivers whose run has finished since the last tick. Clearing their
                ' Pending flag makes them eligible for launch again in this same tick.
                While FENREVELDrivers.DriverInterfacesDoneQueue.TryDequeue(localArrayTemp)
                    localList.Add(localArrayTemp)
                End While
                If localList.Count > 0 Then
                    localDoneArray = localList.ToArray
                End If

                If localDoneArray.GetLength(0) > 0 Then
                    Dim aarr As String

                    For Each aarr In localDoneArray

                        ' UPDATE THE ORDER OF DRIVERS
                        If m_ListOfDriverInterfaceOrder.ContainsKey(aarr) Then
                            Dim DriverOrder As ClassDriverInterfaceOrder = CType(m_ListOfDriverInterfaceOrder.Item(aarr), ClassDriverInterfaceOrder)
                            DriverOrder.Pending = False
                        End If

                    Next

                End If

                ' Splits drivers into pending ones, which count against MaxDriverInterfaceThreads,
                ' and idle ones, which are the launch candidates.
                Dim TotalPendingDrivers As Integer = 0
                Dim ListPending As New List(Of ClassDriverInterfaceOrder)

                ' Update the looping order and Total Pending Drivers
                For Each AKV As ClassDriverInterfaceOrder In m_ListOfDriverInterfaceOrder.Values
                    If AKV.Pending = False Then
                        ListPending.Add(AKV)
                    Else
                        TotalPendingDrivers += 1
                    End If
                Next

                ' Sort the Driver List
                If ListPending.Count > 0 Then

                    If ListPending.Count > 1 Then
                        ' Sorting by ascending LastExecuteCount puts the driver launched longest
                        ' ago first. Newly created drivers have 0, so they go first.
                        ListPending.Sort(Function(x, y) x.LastExecuteCount.CompareTo(y.LastExecuteCount))
                    End If

                    ' Launches idle drivers until the pending count reaches the maximum. Example:
                    ' with a maximum of 4, 1 pending driver and idle counts 7, 3, 9 and 5, the
                    ' drivers with 3, 5 and 7 are launched, and the loop stops. Each one is marked
                    ' Pending and stamped before launch, so it cannot start again until its name
                    ' returns on the done queue.
                    If TotalPendingDrivers < ModuleCommon.MaxDriverInterfaceThreads Then
                        For Each localDriver As ClassDriverInterfaceOrder In ListPending
                            If m_ListOfDriverInterfaceDelegates.ContainsKey(localDriver.Name) Then
                                If m_ListOfDriverInterfaceOrder.ContainsKey(localDriver.Name) Then
                                    Dim localClassOrder As ClassDriverInterfaceOrder = CType(m_ListOfDriverInterfaceOrder.Item(localDriver.Name), ClassDriverInterfaceOrder)
                                    localClassOrder.Pending = True
                                    localClassOrder.LastExecuteCount = m_ExecuteCount
                                End If
                                Dim local As DelegateTimerRoutine = CType(m_ListOfDriverInterfaceDelegates.Item(localDriver.Name), DelegateTimerRoutine)
                                ' local is declared inside the loop, so each task invokes its own
                                ' driver's EnableToRun on a thread-pool thread. The tick does not
                                ' wait for these tasks.
                                Task.Run(Sub() local.Invoke())
                                TotalPendingDrivers += 1
                                If TotalPendingDrivers >= ModuleCommon.MaxDriverInterfaceThreads Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If


                ' Stored only when the tick completes. After an exception m_LastRuntime keeps its
                ' old value, so a start or stop transition is detected again on the next tick.
                m_LastRuntime = lastRuntime
                ' Clears the failure flag and logs the recovery once after a failed tick.
                If m_SystemError01 Then
                    m_SystemError01 = False
                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", "DriverInterfaceRuntime", "System - 001", 1, "ClassDriverInterfacesAll: TimerRoutine: Main OK", False, False, "")
                End If
            Catch ex As Exception
                ' Any exception skips the rest of the tick, including dispatch, and is logged with
                ' its stack frame.
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", "DriverInterfaceRuntime", "System - 001", 1, "ClassDriverInterfacesAll: TimerRoutine: Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemError01 = True
            End Try
            ' Placed outside the Try, so the guard is released after both normal completion and a
            ' caught exception.
            m_InTimerRoutine = False
        End If
    End Sub

End Class
