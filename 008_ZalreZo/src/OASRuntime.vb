' Runs the service's runtime on and off through shared flags: localStartRuntime and
' localStopRuntime only record a request, and ProcessDemoCheckAndStartRuntime consumes pending
' requests on each call and then runs StartActualRuntime or StopActualRuntime itself.
' StartActualRuntime clears every runtime queue and cache, reloads retained data, walks all tags
' under nested locks to register update delegates and collect what each parameter listens to, then
' hands those lists to the client-tag, driver and broadcast code and raises the worker
' ShouldBeRunning flags. StopActualRuntime undoes this and stores retained data. The periodic
' method also enforces demo and developer license time and the launch countdown.
Imports System.IO
Imports System.Threading
Imports NormeTra.UaBase
Imports NormeTra.UaServer

''' <summary>
''' All state is Shared, so there is one runtime per process and every member is reached through the
''' class name; the request flags below are the only link between the callers that ask for a start
''' or stop and the periodic pass that performs it.
''' </summary>
Friend Class OASRuntime

    ''' <summary>
    ''' Requested runtime state rather than finished state: localStartRuntime sets it True before
    ''' any startup work has run, and it is set False by localStopRuntime, by the tag-limit refusal
    ''' in StartActualRuntime and by the demo and developer license checks. While it is True a
    ''' further start request is refused with an error.
    ''' </summary>
    Friend Shared m_InRuntime As Boolean
    ''' <summary>
    ''' Nothing in this class writes this value; localStartRuntimeWithConfirmationCode only compares
    ''' its argument against it before passing control to localStartRuntime.
    ''' </summary>
    Friend Shared m_StartRuntimeConfirmationCode As Integer
    ''' <summary>
    ''' When True the launch countdown in ProcessDemoCheckAndStartRuntime calls localStartRuntime
    ''' once m_StartRuntimeCount passes m_StartRuntimeDelay; when False the countdown flag is
    ''' cleared on the first counted pass and runtime is not started automatically.
    ''' </summary>
    Friend Shared m_AutoRuntime As Boolean = True
    ''' <summary>
    ''' StartDelayCount is set to 0 at the beginning of StartActualRuntime and in StopActualRuntime,
    ''' and to 1 only when StartActualRuntime has reached its end, so a value of 1 means the last
    ''' start completed.
    ''' </summary>
    Friend Shared StartDelayCount As Long = 0
    Friend Shared StartDelayTarget As Long = 10
    ''' <summary>
    ''' Number of counted passes the launch countdown must exceed; with the default of 1 the count
    ''' goes 1 on the first pass (not greater) and 2 on the second pass, which triggers the start.
    ''' </summary>
    Friend Shared m_StartRuntimeDelay As Integer = 1
    ''' <summary>
    ''' Set True by StopActualRuntime once retained data has been stored, and by the tag-limit
    ''' refusal in StartActualRuntime; cleared by localStartRuntime and again right before
    ''' StartActualRuntime runs in the request section.
    ''' </summary>
    Friend Shared m_Stopped As Boolean = True
    ''' <summary>
    ''' Only becomes True at the very end of StopActualRuntime and goes False early in
    ''' StartActualRuntime; the developer and two-hour license timer in
    ''' ProcessDemoCheckAndStartRuntime runs only while it is False.
    ''' </summary>
    Friend Shared m_FullyStopped As Boolean = True

    ''' <summary>
    ''' Private request flags consumed together in ProcessDemoCheckAndStartRuntime; the start and
    ''' stop flags are only looked at after m_CheckRuntimeRequest has been found True, so any code
    ''' setting one of them must also set that flag.
    ''' </summary>
    Private Shared m_StartRuntimeRequest As Boolean = False
    Private Shared m_StopRuntimeRequest As Boolean = False
    ''' <summary>
    ''' While True, ProcessDemoCheckAndStartRuntime runs the launch countdown on each call; nothing
    ''' in this class sets it True, and it is cleared when the countdown starts runtime or finds
    ''' m_AutoRuntime False.
    ''' </summary>
    Friend Shared m_StartRuntimeRoutine As Boolean = False
    Private Shared m_CheckRuntimeRequest As Boolean = False
    ''' <summary>
    ''' Set at the end of the first completed StartActualRuntime; real-time trends are loaded from
    ''' their retain file only while it is still False, so later restarts keep the trends already in
    ''' memory.
    ''' </summary>
    Private Shared m_RuntimeStartedOnce As Boolean = False
    ''' <summary>
    ''' Start stamp used to measure developer and two-hour demo runtime; StartActualRuntime sets it
    ''' from the clock, and the request section of ProcessDemoCheckAndStartRuntime then overwrites
    ''' it with that pass's time.
    ''' </summary>
    Private Shared m_TimeRuntimeStarted As DateTime
    ''' <summary>
    ''' Last clock reading accepted by the developer license check; a later reading that is earlier
    ''' than this one is treated as the clock having been changed and stops runtime.
    ''' </summary>
    Private Shared m_LastTimeDevloperLicenseChecked As DateTime

    ''' <summary>
    ''' Counts captured near the end of StartActualRuntime from the number of subscription entries
    ''' of each kind built in the tag walk; they are rewritten on every start and StopActualRuntime
    ''' leaves them untouched.
    ''' </summary>
    Friend Shared CountOfNumberOfOPCItemsAtStartRuntime As Integer = 0
    Friend Shared CountOfNumberOfTargetOPCItemsAtStartRuntime As Integer = 0
    Friend Shared CountOfNumberOfClientTagsAtStartRuntime As Integer = 0
    Friend Shared CountOfNumberOfCalcClientTagsAtStartRuntime As Integer = 0
    Friend Shared CountOfNumberOfAlarmTextClientTagsAtStartRuntime As Integer = 0
    Friend Shared CountOfNumberOfDriverInterfaceItemsAtStartRuntime As Integer = 0
    Friend Shared CountOfNumberOfResetTimeOnAndCountClientTags As Integer = 0
    Friend Shared CountOfNumberOfOPCEnableCommClientTags As Integer = 0
    Friend Shared CountOfNumberOfSourceTagValueForBadQuality As Integer = 0
    Friend Shared CountOfNumberOfDriverInterfaceEnableCommClientTags As Integer = 0
    ''' <summary>
    ''' Clock reading from the previous ProcessDemoCheckAndStartRuntime call, seeded with the UTC
    ''' time at class initialisation; a new reading more than 26 hours before it counts as the clock
    ''' being wound back.
    ''' </summary>
    Private Shared m_LastDateForDemoChanged As Date = Date.UtcNow
    ''' <summary>
    ''' The -1 sentinel keeps the launch countdown disarmed: ProcessDemoCheckAndStartRuntime returns
    ''' False early while m_StartRuntimeRoutine is set and this is negative, and
    ''' StartCheckForRuntime moves it to 0 so counting can begin.
    ''' </summary>
    Friend Shared m_StartRuntimeCount As Integer = -1
    ''' <summary>
    ''' Set True at the end of every successful StartActualRuntime; nothing in this class clears it.
    ''' </summary>
    Friend Shared m_StartRuntimeJustStarted As Boolean = False

    ''' <summary>
    ''' Arms the launch countdown by moving m_StartRuntimeCount from -1 to 0. Until it runs, every
    ''' call of ProcessDemoCheckAndStartRuntime with m_StartRuntimeRoutine True returns False before
    ''' the update-status, request and license sections, so queued start or stop requests wait as
    ''' well.
    ''' </summary>
    Friend Shared Sub StartCheckForRuntime()
        m_StartRuntimeCount = 0
    End Sub

    ''' <summary>
    ''' Records a start request and returns at once; the real work happens in StartActualRuntime
    ''' when ProcessDemoCheckAndStartRuntime next finds m_CheckRuntimeRequest set. The result is
    ''' {"Success"} on success, or {"Error", message} when runtime is already requested or an
    ''' exception occurs, so callers tell the cases apart by element 0 and the array length.
    ''' </summary>
    Friend Shared Function localStartRuntime() As String()
        ' Two elements are allocated for the error shape; the success path shrinks the array to
        ' one element with ReDim before returning.
        Dim GetError(1) As String
        Try
            'Runtime Active
            If m_InRuntime Then
                ' A start while m_InRuntime is already True is refused rather than queued again;
                ' the message names the engine service from OEMSettings.
                GetError(0) = "Error"
                GetError(1) = OEMSettings.OEM_Engine_Service & " is already in Runtime Mode"
                Return GetError
            End If
            ' DateRuntimeStarted records when the request was made, not when StartActualRuntime
            ' later runs; license timing uses the separate m_TimeRuntimeStarted stamp.
            ModuleCommon.DateRuntimeStarted = System.DateTime.UtcNow
            If OASLogs.m_LogTransactionsSystemStartup Then OASLogs.LogTransaction("StartRuntime")
            ' m_InRuntime goes True before any startup work, so readers of that flag see runtime
            ' as active while StartActualRuntime is still pending; m_Stopped is cleared at the
            ' same moment.
            m_InRuntime = True
            m_Stopped = False
            ' Both flags are needed: the request section of ProcessDemoCheckAndStartRuntime only
            ' reads m_StartRuntimeRequest after finding m_CheckRuntimeRequest True.
            m_StartRuntimeRequest = True
            m_CheckRuntimeRequest = True
            'Start Runtime Success
            ReDim GetError(0)
            ' Success only means the request was recorded; a later refusal inside
            ' StartActualRuntime, such as the tag limit, is not reported back through this array.
            GetError(0) = "Success"
            Return GetError
        Catch ex As Exception
            ' On an exception the generic error pair is returned, but any flags set before the
            ' failure keep their new values, so m_InRuntime may already be True.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localStartRuntime: Main Exception: " & ex.Message)
            ReDim GetError(1)
            GetError(0) = "Error"
            GetError(1) = "Error starting runtime"
            Return GetError
        End Try
    End Function
    ''' <summary>
    ''' Gate in front of localStartRuntime: a code different from m_StartRuntimeConfirmationCode
    ''' returns {"Error", "Confirmation Code does not match"} without changing any state, and a
    ''' matching code returns localStartRuntime's own result array unchanged, including its "already
    ''' in Runtime Mode" error.
    ''' </summary>
    Friend Shared Function localStartRuntimeWithConfirmationCode(ConfirmationCode As Integer) As String()
        Dim GetError(1) As String
        Try

            ' Plain integer equality; there is no attempt counter or lockout, each call is judged
            ' on its own.
            If ConfirmationCode <> m_StartRuntimeConfirmationCode Then
                GetError(0) = "Error"
                GetError(1) = "Confirmation Code does not match"
                Return GetError
            Else
                Return localStartRuntime()
            End If
        Catch ex As Exception
            ' Only reached if something outside localStartRuntime's own Try throws, since that
            ' method catches its exceptions and returns an error array itself.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localStartRuntimeWithConfirmationCode: Main Exception: " & ex.Message)
            ReDim GetError(1)
            GetError(0) = "Error"
            GetError(1) = "Error starting runtime"
            Return GetError
        End Try
    End Function

    ''' <summary>
    ''' Performs the real start on the thread running ProcessDemoCheckAndStartRuntime. The order is
    ''' fixed: reset errors and caches, refuse the start if the tag limit is exceeded, activate
    ''' client tags and drain stale queues, clear every runtime collection, reload retained files,
    ''' walk every tag under nested locks to register update delegates and build subscription lists,
    ''' pass those lists to their subsystems, register trend points, align retain timers, and
    ''' finally raise the ShouldBeRunning flags so the worker loops begin.
    ''' </summary>
    Private Shared Sub StartActualRuntime()
        ' OEM settings are read again on every start, before any message below uses OEMSettings
        ' values such as the support address.
        OEMSettings.ReadOEMSettings()
        Dim CurrentTime As DateTime
        ' CurrentTime is taken once and handed to every tag's StartingRuntime and to each enabled
        ' alarm limit's SetCommonTime, so all parameters share one start stamp; it follows
        ' TimeStampIsUTC, while the license and retain stamps further down always use UTC.
        If ModuleCommon.TimeStampIsUTC Then
            CurrentTime = Date.UtcNow
        Else
            CurrentTime = Date.Now
        End If
        Try
            ' Error state from the previous run is dropped so the new run starts with no unread
            ' system error flagged.
            ModuleCommon.SystemErrorHasOccurredAndNotRead = False
            ModuleCommon.SystemErrorExists = False

            ' Each shared collection is cleared inside a SyncLock on the collection object itself,
            ' so the clear cannot overlap another thread holding the same object's lock.
            SyncLock OASLogs.m_SystemErrorCounts
                OASLogs.m_SystemErrorCounts.Clear()
            End SyncLock
            SyncLock OASLogs.m_SystemGroupErrorCounts
                OASLogs.m_SystemGroupErrorCounts.Clear()
            End SyncLock
            SyncLock OASLogs.m_SystemErrors
                'clear all except system error restart since restart is required if it was triggered
                'this prevents another restart request without the user doing a restart manually
                Dim RemoveList As New List(Of Object)
                ' Keys are gathered into RemoveList first and removed in a second loop, because
                ' removing entries from a dictionary while enumerating its Keys throws.
                For Each Key As String In OASLogs.m_SystemErrors.Keys
                    ' Only the exact key "System Restart Required" is kept; every other system
                    ' error entry is removed, including ones whose text merely resembles it.
                    If Key <> "System Restart Required" Then
                        RemoveList.Add(Key)
                    End If
                Next
                For Each Key As String In RemoveList
                    OASLogs.m_SystemErrors.Remove(Key)
                Next
            End SyncLock

            ' Cached last values for web trends are discarded at every start.
            SyncLock OASTrends.WebTrendLastValues
                OASTrends.WebTrendLastValues.Clear()
            End SyncLock

            ' ReadUpdateStatus and checkLicenseErrors run before the tag-limit check, so any
            ' errors they raise are in place even when the start is refused below.
            JalbeRaVersion.ReadUpdateStatus()

            ' License errors are evaluated here on each start, ahead of the maintenance check
            ' further down that reads SerialNumberExpired.
            OASLicense.checkLicenseErrors()

            ' A TCP server start failure recorded earlier by OASNetwork becomes a system error
            ' with a StackFrame of this method attached and the stored failure text appended after
            ' a line break; the primary and backup servers are checked independently.
            If OASNetwork.SystemErrorBackupServerStart Then OASLogs.LogSystemErrorWithStack(0, True, "Network", "Server", "Backup", 1, "Backup TCP Server Failed to Start." & vbCrLf & OASNetwork.SystemErrorBackupServerStartMsg, False, False, "", New StackFrame(0, True))
            If OASNetwork.SystemErrorPrimaryServerStart Then OASLogs.LogSystemErrorWithStack(0, True, "Network", "Server", "Primary", 1, "Primary TCP Server Failed to Start." & vbCrLf & OASNetwork.SystemErrorPrimaryServerStartMsg, False, False, "", New StackFrame(0, True))


            If OASTags.m_TagConfigurationFilePath = "ConfigFiles" Then OASTags.m_TagConfigurationFilePath = "" 'when in the init dir, this prevents the initdir pathing.

            'delete file and empty existing memory
            SyncLock ModuleCommon.ListOfArrayItemsInUse
                ' ListOfArrayItemsInUse is emptied at every start.
                ModuleCommon.ListOfArrayItemsInUse.Clear()
            End SyncLock
            ' The tag limit only applies when RestrictedNumberOfTags is positive and the service
            ' is not running under a license hub. The comparison is strict, so with a limit of 100
            ' a configuration of 100 tags starts and 101 is refused.
            If OASLicense.RestrictedNumberOfTags > 0 Then 'if Multivariable or higher license
                If Not OASLicense.RunningUnderLicenseHub Then 'cannot use license hub more than 2 levels, multivaredevlimit should always be 10
                    If OASTags.Tags_GetCount() > OASLicense.RestrictedNumberOfTags Then
                        If OASLogs.m_LogErrors Then OASLogs.LogError("Restricted Number of Tags Exceeded, cannot Start Runtime. Allowed Tags: " & OASLicense.RestrictedNumberOfTags.ToString & " Actual Tags: " & OASTags.Tags_GetCount.ToString)
                        ' On refusal the request is rolled back: m_InRuntime goes False and
                        ' m_Stopped True, so a later start request is accepted again, while
                        ' RestrictedNumberOfTagsExceeded and m_StoppedOnTagLimit record why.
                        OASLicense.RestrictedNumberOfTagsExceeded = True
                        m_InRuntime = False
                        m_Stopped = True
                        OASLicense.m_StoppedOnTagLimit = True
                        ' Leaving here skips client tag activation, queue draining and all later
                        ' steps; m_FullyStopped keeps whatever value the last stop left it.
                        Exit Sub
                    End If
                End If
            End If

            'enable client Tags runtime
            OASClientTags.AllClientTags.RuntimeActive = True
            ' Every per-web-client tag set is switched to runtime under the hashtable's lock,
            ' matching the AllClientTags switch just before.
            SyncLock OASWebComm.WebClientTagsHashtable
                For Each WebClientTagsHashtableValue As ClassClientTags In OASWebComm.WebClientTagsHashtable.Values
                    WebClientTagsHashtableValue.RuntimeActive = True
                Next
            End SyncLock

            Dim DataItems As Object()
            ' Raw value queues are emptied by dequeuing until TryDequeue fails, before the group
            ' RuntimeActive flags below are set, so values queued before this start are dropped
            ' rather than applied.
            Do While OASClientTags.DataChangeRawValuesQueue.TryDequeue(DataItems)
            Loop
            Dim DriverRecipeItems As Object()
            Do While OASClientTags.DriverRawValuesQueue.TryDequeue(DriverRecipeItems)
            Loop
            Do While OASClientTags.RecipeRawValuesQueue.TryDequeue(DriverRecipeItems)
            Loop
            Dim QueueItem As Object
            Do While ModuleCommon.AllClientRawValuesQueue.TryDequeue(QueueItem)
            Loop
            ' The four client tag groups are activated only after their raw queues have been
            ' drained.
            OASClientTags.DataChangeClientTags.RuntimeActive = True
            OASClientTags.DataRouteClientTags.RuntimeActive = True
            OASClientTags.DriverClientTags.RuntimeActive = True
            OASClientTags.RecipeClientTags.RuntimeActive = True

            ' Marks all driver interfaces as in runtime before any driver interface tags are added
            ' later in this method.
            OASDrivers.m_DriverInterfacesRuntimeAll.Runtime = True

            ' When the serial number's maintenance has expired, the maintenance system error is
            ' raised with a stack frame and m_SystemErrorMaintenanceExpired remembers it for later
            ' starts.
            If OASLicense.SerialNumberExpired Then 'set system error if maint exp
                OASLogs.LogSystemErrorWithStack(0, True, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "", New StackFrame(0, True))
                OASLicense.m_SystemErrorMaintenanceExpired = True
            Else
                ' If an earlier start raised the maintenance error and the serial is no longer
                ' expired, the same category, keys and text are logged with the second argument
                ' False and the flag is cleared, so this happens once per change rather than on
                ' every start.
                If OASLicense.m_SystemErrorMaintenanceExpired Then
                    OASLicense.m_SystemErrorMaintenanceExpired = False
                    OASLogs.LogSystemError(0, False, "License", "Maintenance", "Expired", 1, "The Maintenance on the Serial Number has expired.  Copy License Code under Configue-License and email to " & OEMSettings.OEM_Support_Email, False, False, "")
                End If
            End If

            ' The start message carries the entry assembly's version, read through reflection at
            ' the moment of the start.
            OASLogs.LogSystemError(0, False, "Service", "Status", "Runtime", -1, "Starting Runtime - Service Version " & Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString, True, False, "")
            If OASLogs.m_LogTransactionsSystemStartup Then OASLogs.LogTransaction("Starting Runtime - Service Version " & Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString)
            ' A positive DelayToProcessAlarmsOnStartup holds alarm processing off and restarts its
            ' counter from 0; with no delay, alarms are allowed at once.
            If ModuleCommon.DelayToProcessAlarmsOnStartup > 0 Then
                ModuleCommon.StartupCountForDelayToProcessAlarmsOnStartup = 0
                ModuleCommon.OKToProcessAlarms = False
            Else
                ModuleCommon.OKToProcessAlarms = True
            End If

            ' Both license-timing stamps use UTC; ProcessDemoCheckAndStartRuntime replaces them
            ' with its own pass time right after this method returns.
            m_TimeRuntimeStarted = Date.UtcNow
            m_LastTimeDevloperLicenseChecked = Date.UtcNow

            ' m_FullyStopped goes False here, which also re-enables the developer license timer in
            ' ProcessDemoCheckAndStartRuntime; StartDelayCount stays 0 until the end of a complete
            ' start.
            m_FullyStopped = False
            StartDelayCount = 0

            'nVQT can be low anytime the runtime checks the tag values
            'data log
            ModuleCommon.m_LastDateTimeUpdateSecond = -1
            ' Startup delay counters for data logging and alarm logging restart from zero with
            ' every start.
            OASDataLog.ProcessLogStartupDelayCount = 0
            OASAlarms.ProcessAlarmLogStartupDelayCount = 0

            ' The list of users tied to web client tag values is emptied at each start and again
            ' at stop.
            SyncLock ModuleCommon.UserListForWebClientTagValues
                ModuleCommon.UserListForWebClientTagValues.Clear()
            End SyncLock

            Dim KillClientsWithUserRequest As ClassSetObjectWithUser
            ' Refresh requests queued before this start are drained and dropped without being
            ' served.
            While OASClientTags.m_RefreshClientTagDataQueue.TryDequeue(KillClientsWithUserRequest)
                'remove all request from the queue
            End While

            ' Incremental refresh state, previous client tags and both tags-to-refresh tables are
            ' emptied so nothing from the previous run is sent again.
            SyncLock OASNetwork.m_IncrementalRefreshClientTagDataHashtable
                OASNetwork.m_IncrementalRefreshClientTagDataHashtable.Clear()
            End SyncLock
            SyncLock ModuleCommon.AllPreviousClientTags
                ModuleCommon.AllPreviousClientTags.Clear()
            End SyncLock
            SyncLock ModuleCommon.TagsToRefreshFromClientsHashTable
                ModuleCommon.TagsToRefreshFromClientsHashTable.Clear()
            End SyncLock
            SyncLock ModuleCommon.TagsToRefreshFromTrendHashTable
                ModuleCommon.TagsToRefreshFromTrendHashTable.Clear()
            End SyncLock
            ' Pending alarm work and the queues of acknowledgements and latch resets bound for
            ' remote services are emptied, so none of them is replayed into the new run.
            SyncLock OASAlarms.AlarmsToProcessQueue
                OASAlarms.AlarmsToProcessQueue.Clear()
            End SyncLock
            SyncLock OASAlarms.m_AckAlarmsWithUserToRemoteServicesQueue
                OASAlarms.m_AckAlarmsWithUserToRemoteServicesQueue.Clear()
            End SyncLock
            SyncLock OASAlarms.m_LatchResetsToRemoteServicesQueue
                OASAlarms.m_LatchResetsToRemoteServicesQueue.Clear()
            End SyncLock

            ' The live alarm and new alarm collections are emptied before the retained alarms file
            ' is reloaded further down.
            OASAlarms.colAlarms.Clear()
            OASAlarms.colNewAlarms.Clear()
            SyncLock OASClientTags.KillClientsWithUserHashTable
                OASClientTags.KillClientsWithUserHashTable.Clear()
            End SyncLock
            ' All eight cached full and new alarm snapshots are set to Nothing together, so no
            ' snapshot built from the previous run's alarms survives the start.
            OASAlarms.m_FullAlarmData = Nothing
            OASAlarms.m_FullAlarmDataWithUser = Nothing
            OASAlarms.m_FullAlarmDataWithUnits = Nothing
            OASAlarms.m_FullAlarmDataWithLimitDocumentAndComment = Nothing
            OASAlarms.m_NewAlarmData = Nothing
            OASAlarms.m_NewAlarmDataWithUser = Nothing
            OASAlarms.m_NewAlarmDataWithUnits = Nothing
            OASAlarms.m_NewAlarmDataWithLimitDocumentAndComment = Nothing

            ' Pending additions and removals of driver interface items are dropped; the tag walk
            ' below rebuilds the driver interface items from scratch.
            SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Clear()
            End SyncLock
            SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Clear()
            End SyncLock
            ' Alarms waiting to be processed and all target write state are emptied at each start.
            SyncLock OASAlarms.colAlarmsNotYetProcessed
                OASAlarms.colAlarmsNotYetProcessed.Clear()
            End SyncLock
            ' Target writes, their queue and the pending removals are cleared under their own
            ' locks, one after another.
            SyncLock OASTarget.colTargetWrites
                OASTarget.colTargetWrites.Clear()
            End SyncLock
            SyncLock OASTarget.m_TargetWriteValuesQueue
                OASTarget.m_TargetWriteValuesQueue.Clear()
            End SyncLock
            SyncLock OASTarget.m_RemoveTargetWriteHashtable
                OASTarget.m_RemoveTargetWriteHashtable.Clear()
            End SyncLock
            Dim ReadOPCItemsValues As Object
            ' Responses to earlier OPC item reads are drained and dropped.
            While ModuleCommon.ReadOPCItemsValuesResponseQueue.TryDequeue(ReadOPCItemsValues)
                'remove all from the queue
            End While

            Dim WriteQueueItem As Object()
            ' Writes still queued for driver interfaces are never sent; each item is dequeued and,
            ' where it carries a completion, that completion is answered first. StopActualRuntime
            ' drains the same queue in the same way.
            While DriverInterfaceManager.Instance.DriverInterfaceWriteQueue.TryDequeue(WriteQueueItem)
                ' Slot 11 is read as a Boolean; when True, slot 12 holds a ClassOPCUAWriteData
                ' whose transaction carries the callback to complete.
                If CBool(WriteQueueItem(11)) Then 'sending completion since this values is true
                    Try
                        Dim OPCUAWriteOut As ClassOPCUAWriteData
                        ' The cast assumes slot 12 holds a ClassOPCUAWriteData; a wrong type
                        ' throws inside the Try and only this completion is skipped.
                        OPCUAWriteOut = CType(WriteQueueItem(12), ClassOPCUAWriteData)
                        ' okToUse is checked before the transaction is touched; when it is False
                        ' the completion is skipped without any log.
                        If OPCUAWriteOut.okToUse Then
                            ' The write-complete callback is invoked directly on this thread with
                            ' the operation handle, the transaction's CallbackData and a newly
                            ' constructed StatusCode; exceptions from the casts or from the
                            ' callback are swallowed by the Catch.
                            CType(CType(OPCUAWriteOut.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(OPCUAWriteOut.operationHandle, CType(OPCUAWriteOut.transaction, TransactionHandle).CallbackData, New StatusCode, False)
                        End If
                    Catch
                        'ignore completed if cannot be sent, usually because the node was disabled since was placed in the queue
                    End Try
                End If
                'remove all from the queue
                Dim MulticheckboxWrite As Boolean
                ' Slot 14 is read for every item, whether or not it carried a completion; when
                ' True, slot 15 as an Integer and slot 16 as the user name are passed to
                ' SetWriteTagsResult.
                MulticheckboxWrite = CBool(WriteQueueItem(14))
                If MulticheckboxWrite Then
                    Dim MulticheckboxValue As Integer = CInt(WriteQueueItem(15))
                    Dim MulticheckboxWriteUser As String = CStr(WriteQueueItem(16))
                    ModuleCommon_Utils.SetWriteTagsResult(MulticheckboxWrite, MulticheckboxWriteUser, MulticheckboxValue, 5) 'set result as exception
                End If

            End While
            'clear related queues - if any tag is not in runtiume, we need to clear these otherwise they will process upon tag readd.  Althought, we could leave these values since timestamps are compared.

            OASClientTags.ClearClientTagsDataQueue()

            ' Host data collected for client tags is emptied at each start.
            SyncLock OASClientTags.colClientTagsHostData
                OASClientTags.colClientTagsHostData.Clear()
            End SyncLock


            ' Per-instance GUID collections for client tags, history charts, alarms, alarm log,
            ' data log and history alarms are all emptied, so instance tracking restarts empty on
            ' every start.
            SyncLock ModuleCommon.m_colClientTagThreadInstanceGUIDs
                ModuleCommon.m_colClientTagThreadInstanceGUIDs.Clear()
            End SyncLock
            SyncLock OASTrends.m_colHistoryChartInstanceGUIDs
                OASTrends.m_colHistoryChartInstanceGUIDs.Clear()
            End SyncLock
            ' The last-polled times of history chart instances are dropped together with their
            ' GUIDs.
            SyncLock OASTrends.m_colHistoryChartLastPolled
                OASTrends.m_colHistoryChartLastPolled.Clear()
            End SyncLock
            SyncLock OASAlarms.m_colAlarmThreadInstanceGUIDs
                OASAlarms.m_colAlarmThreadInstanceGUIDs.Clear()
            End SyncLock
            SyncLock OASAlarmLog.m_colAlarmLogThreadInstanceGUIDs
                OASAlarmLog.m_colAlarmLogThreadInstanceGUIDs.Clear()
            End SyncLock
            SyncLock OASDataLog.m_colDataLogThreadInstanceGUIDs
                OASDataLog.m_colDataLogThreadInstanceGUIDs.Clear()
            End SyncLock
            SyncLock ModuleCommon.m_colHistoryAlarmInstanceGUIDs
                ModuleCommon.m_colHistoryAlarmInstanceGUIDs.Clear()
            End SyncLock

            ' Host data for data logging and alarm logging is emptied at each start.
            SyncLock OASDataLog.colLogHostData
                OASDataLog.colLogHostData.Clear()
            End SyncLock
            SyncLock OASAlarmLog.colAlarmLogHostData
                OASAlarmLog.colAlarmLogHostData.Clear()
            End SyncLock

            ' The update tables that the tag walk fills are emptied first, so each start rebuilds
            ' them from the current tag configuration instead of adding to stale entries.
            SyncLock OASTags.hashTableOfCentralTimeUpdates
                OASTags.hashTableOfCentralTimeUpdates.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfProcessAlarms
                OASTags.hashTableOfProcessAlarms.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfAVGUpdates
                OASTags.hashTableOfAVGUpdates.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfDateTimeUpdates
                OASTags.hashTableOfDateTimeUpdates.Clear()
            End SyncLock
            ' hashTableOfSystemUpdates is emptied here and refilled per tag through
            ' OASTags.RegisterTagSystemUpdates inside the walk.
            SyncLock OASTags.hashTableOfSystemUpdates
                OASTags.hashTableOfSystemUpdates.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfTotalUpdates
                OASTags.hashTableOfTotalUpdates.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfSimulationUpdates
                OASTags.hashTableOfSimulationUpdates.Clear()
            End SyncLock
            ' The file data source tables are cleared through queued commands rather than
            ' directly; these are enqueued before the AddTo commands of the tag walk, so in
            ' first-in-first-out order each clear is handled before any re-add.
            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "Clear hashTableOfUpdateFileBinaryValue", Nothing))
            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "Clear hashTableOfUpdateFileTextValue", Nothing))
            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "Clear hashTableOfUpdateFileXMLValue", Nothing))

            SyncLock OASTags.hashTableOfRefreshValues
                OASTags.hashTableOfRefreshValues.Clear()
            End SyncLock
            ' OPC client handle numbering restarts from 0, and the list of removed handles is
            ' emptied at the same time.
            ModuleCommon.HighestOPCClientHandleUsed = 0
            SyncLock OASOPCDA.RemovedOPCClientHandles
                OASOPCDA.RemovedOPCClientHandles.Clear()
            End SyncLock

            ' Each subscription kind below uses four parallel lists plus a counter: the item or
            ' source tag to watch, the owning tag's Name, its ReferencePath and the parameter row
            ' name. Entry i of the four lists describes one subscription, so every Add has to
            ' happen in all four lists together or the arrays passed on later fall out of step.
            Dim colOPCItems As New List(Of String)
            Dim colOPCAccessPaths As New List(Of String)
            Dim colOPCItemTagNames As New List(Of String)
            Dim colOPCItemReferencePaths As New List(Of String)
            Dim colOPCItemRowNames As New List(Of String)
            Dim colDriverInterfaceTagsNames As New List(Of String)
            Dim colDriverInterfaceReferencePaths As New List(Of String)
            Dim colDriverInterfaceRowNames As New List(Of String)
            ' Counters are kept next to the lists and used only to decide whether to call the add
            ' routines and to fill the CountOf fields.
            Dim NumberOfOPCItems As Integer = 0
            Dim NumberOfDriverInterfaceItems As Integer = 0

            ' Target OPC item entries, filled for Value parameters whose target destination is an
            ' OPC item.
            Dim colTargetTagOPCItems As New List(Of String)
            Dim colTargetTagAccessPaths As New List(Of String)
            Dim colTargetTagNames As New List(Of String)
            Dim colTargetTagReferencePaths As New List(Of String)
            Dim colTargetTagRowNames As New List(Of String)
            Dim NumberOftargetOPCItems As Integer = 0

            ' Client entries for parameters whose source is another tag; both Value and alarm
            ' limits add here.
            Dim colOPCItemsTagClientItems As New List(Of String)
            Dim colOPCItemsTagClientTagNames As New List(Of String)
            Dim colOPCItemsTagClientReferencePaths As New List(Of String)
            Dim colOPCItemsTagClientRowNames As New List(Of String)
            Dim NumberOfclientTagItems As Integer = 0

            ' Client entries for parameters fed by UDP client items.
            Dim colOPCItemsUDPClientItems As New List(Of String)
            Dim colOPCItemsUDPClientTagNames As New List(Of String)
            Dim colOPCItemsUDPClientReferencePaths As New List(Of String)
            Dim colOPCItemsUDPClientRowNames As New List(Of String)
            Dim NumberOfUDPclientTagItems As Integer = 0

            ' One entry per source tag of a calculation; a calc with three sources adds three
            ' entries for the same tag and row.
            Dim colOPCItemsCalcTags As New List(Of String)
            Dim colOPCItemsCalcTagTagNames As New List(Of String)
            Dim colOPCItemsCalcTagTagReferencePaths As New List(Of String)
            Dim colOPCItemsCalcTagTagRowNames As New List(Of String)
            Dim NumberOfCalcClientTagItems As Integer = 0

            ' Sources of alarm text calculations (SetAlarmText = Calculation), kept apart from the
            ' Append, Overwrite and Preset text tags collected in the next group.
            Dim colSUMSetAlarmTextCalcTags As New List(Of String)
            Dim colSUMSetAlarmTextCalcTagNames As New List(Of String)
            Dim colSUMSetAlarmTextCalcReferencePaths As New List(Of String)
            Dim colSUMSetAlarmTextCalcRowNames As New List(Of String)
            Dim NumberOfSUMSetAlarmTextCalcClientTagItems As Integer = 0

            ' Tags whose value supplies alarm text for the Append, Overwrite and Preset modes.
            Dim colSetAlarmTextTags As New List(Of String)
            Dim colSetAlarmTextTagNames As New List(Of String)
            Dim colSetAlarmTextReferencePaths As New List(Of String)
            Dim colSetAlarmTextRowNames As New List(Of String)
            Dim NumberOfCalcSetAlarmTextClientTagItems As Integer = 0

            ' Tags that reset time-on and count for a parameter, from Value and from every enabled
            ' alarm limit.
            Dim colResetTimeOnAndCountTags As New List(Of String)
            Dim colResetTimeOnAndCountTagNames As New List(Of String)
            Dim colResetTimeOnAndCountReferencePaths As New List(Of String)
            Dim colResetTimeOnAndCountRowNames As New List(Of String)
            Dim NumberOfResetTimeOnAndCountClientTagItems As Integer = 0

            ' Totalizer control tags: active, gain and reset each get their own group and their
            ' own update type.
            Dim colTotal_Active_By_Tags As New List(Of String)
            Dim colTotal_Active_By_TagNames As New List(Of String)
            Dim colTotal_Active_By_TagReferencePaths As New List(Of String)
            Dim colTotal_Active_By_TagRowNames As New List(Of String)
            Dim NumberOfTotal_Active_By_TagClientTagItems As Integer = 0

            Dim colTotal_Gain_By_Tags As New List(Of String)
            Dim colTotal_Gain_By_TagNames As New List(Of String)
            Dim colTotal_Gain_By_TagReferencePaths As New List(Of String)
            Dim colTotal_Gain_By_TagRowNames As New List(Of String)
            Dim NumberOfTotal_Gain_By_TagClientTagItems As Integer = 0

            Dim colTotal_Reset_By_Tags As New List(Of String)
            Dim colTotal_Reset_By_TagNames As New List(Of String)
            Dim colTotal_Reset_By_TagReferencePaths As New List(Of String)
            Dim colTotal_Reset_By_TagRowNames As New List(Of String)
            Dim NumberOfTotal_Reset_By_TagClientTagItems As Integer = 0

            ' Tags that supply the table name, where string and order by string for
            ' database-sourced parameters.
            Dim colDatabaseTableTags As New List(Of String)
            Dim colDatabaseTableTagNames As New List(Of String)
            Dim colDatabaseTableTagReferencePaths As New List(Of String)
            Dim colDatabaseTableTagRowNames As New List(Of String)
            Dim NumberOfDatabaseTableClientTagItems As Integer = 0

            Dim colDatabaseWhereTags As New List(Of String)
            Dim colDatabaseWhereTagNames As New List(Of String)
            Dim colDatabaseWhereTagReferencePaths As New List(Of String)
            Dim colDatabaseWhereTagRowNames As New List(Of String)
            Dim NumberOfDatabaseWhereClientTagItems As Integer = 0

            Dim colDatabaseOrderByTags As New List(Of String)
            Dim colDatabaseOrderByTagNames As New List(Of String)
            Dim colDatabaseOrderByTagReferencePaths As New List(Of String)
            Dim colDatabaseOrderByTagRowNames As New List(Of String)
            Dim NumberOfDatabaseOrderByClientTagItems As Integer = 0

            ' Tags that enable or disable OPC communication for a parameter.
            Dim colOPCEnableComms As New List(Of String)
            Dim colOPCEnableCommNames As New List(Of String)
            Dim colOPCEnableCommReferencePaths As New List(Of String)
            Dim colOPCEnableCommRowNames As New List(Of String)
            Dim NumberOfOPCEnableCommClientTagItems As Integer = 0

            ' Tags that enable or disable driver interface communication for a parameter.
            Dim colDriverInterfaceEnableComms As New List(Of String)
            Dim colDriverInterfaceEnableCommNames As New List(Of String)
            Dim colDriverInterfaceEnableCommReferencePaths As New List(Of String)
            Dim colDriverInterfaceEnableCommRowNames As New List(Of String)
            Dim NumberOfDriverInterfaceEnableCommClientTagItems As Integer = 0

            ' Tags that reset a parameter's quality statistics.
            Dim colQualityStatsResetTags As New List(Of String)
            Dim colQualityStatsResetTagNames As New List(Of String)
            Dim colQualityStatsResetTagReferencePaths As New List(Of String)
            Dim colQualityStatsResetTagRowNames As New List(Of String)
            Dim NumberOfQualityStatsResetClientTagItems As Integer = 0

            ' Tags that trigger a device read, for OPC-style and driver interface reads; both
            ' groups are later added with the same ExecuteDeviceRead update type.
            Dim colExecuteDeviceReads As New List(Of String)
            Dim colExecuteDeviceReadNames As New List(Of String)
            Dim colExecuteDeviceReadReferencePaths As New List(Of String)
            Dim colExecuteDeviceReadRowNames As New List(Of String)
            Dim NumberOfExecuteDeviceReadClientTagItems As Integer = 0

            Dim colExecuteDriverInterfaceDeviceReads As New List(Of String)
            Dim colExecuteDriverInterfaceDeviceReadNames As New List(Of String)
            Dim colExecuteDriverInterfaceDeviceReadReferencePaths As New List(Of String)
            Dim colExecuteDriverInterfaceDeviceReadRowNames As New List(Of String)
            Dim NumberOfExecuteDriverInterfaceDeviceReadClientTagItems As Integer = 0

            ' Tags whose value is used when a parameter's source has bad quality (SetToTagValue
            ' mode).
            Dim colSourceTagReturnValuesOnBadQuality As New List(Of String)
            Dim colSourceTagReturnValuesOnBadQualityTagNames As New List(Of String)
            Dim colSourceTagReturnValuesOnBadQualityTagReferencePaths As New List(Of String)
            Dim colSourceTagReturnValuesOnBadQualityTagRowNames As New List(Of String)
            Dim NumberOfSourceTagReturnValuesOnBadQualityClientTagItems As Integer = 0

            ' Tags that enable an alarm limit; only alarm limits add here, never Value.
            Dim colIsAlarmEnableByTags As New List(Of String)
            Dim colIsAlarmEnableByTagNames As New List(Of String)
            Dim colIsAlarmEnableByTagReferencePaths As New List(Of String)
            Dim colIsAlarmEnableByTagRowNames As New List(Of String)
            Dim NumberOfIsAlarmEnableByTagClientTagItems As Integer = 0

            ' Tags named as target destinations of Value parameters.
            Dim colIsTargetTags As New List(Of String)
            Dim colIsTargetTagNames As New List(Of String)
            Dim colIsTargetTagReferencePaths As New List(Of String)
            Dim colIsTargetTagRowNames As New List(Of String)
            Dim NumberOfIsTargetTagClientTagItems As Integer = 0

            'add all updates to the queue it will start slow since hashtable is empty but then will build up
            Dim ConfigDataList As New List(Of String)

            'read in time on and counts from the retain file
            If OASTimeOnAndCounts.EnableTimeOnAndCountFile Then

                ' Retained time-on and counts are loaded before the tag walk, so StartingRuntime
                ' and the delegates registered below work from the loaded values.
                OASTimeOnAndCounts.LoadTimeAndCounts()
            End If

            'read in totals from the totals file
            If OASTotals.EnableRetainTotals Then
                ' Retained totals are loaded before totalizer delegates are registered in the tag
                ' walk.
                OASTotals.LoadTotals()
            End If
            If OASLogs.m_LogTransactionsSystemStartup Then OASLogs.LogTransaction("StartActualRuntime: RuntimeStartedOnce: " & m_RuntimeStartedOnce.ToString)

            'real time trends are only loaded on the first runtime start
            If Not m_RuntimeStartedOnce Then
                ' Only logged, and the retained trends only loaded, on the first start of the
                ' process, because m_RuntimeStartedOnce is still False then.
                If OASLogs.m_LogTransactionsSystemStartup Then OASLogs.LogTransaction("StartActualRuntime: EnableRetainTrendsFile: " & OASTrends.EnableRetainTrendsFile.ToString)
                If OASTrends.EnableRetainTrendsFile Then
                    OASTrends.LoadRealTimeTrends()
                End If
            End If

            ' Retained real-time values and shelves load on every start when their files are
            ' enabled, unlike trends.
            If OASRetainValues.EnableRetainValuesFile Then
                OASRetainValues.LoadRealTimeValues()
            End If

            If OASRetainShelves.EnableRetainShelvesFile Then
                OASRetainShelves.LoadShelves()
            End If

            ' AlarmsLoaded is passed to every tag's StartingRuntime below; its value depends on
            ' whether the retained alarms file is enabled and on what LoadRealTimeAlarms returns.
            Dim AlarmsLoaded As Boolean
            If OASAlarms.EnableRetainAlarmsFile Then
                If OASAlarms.LoadRealTimeAlarms() Then
                    AlarmsLoaded = False
                Else
                    AlarmsLoaded = True 'no values loaded so alarms must be cleared
                End If
            Else
                AlarmsLoaded = True
            End If

            ' Eight SyncLocks are nested in this fixed order, ending with m_Tags, and held for the
            ' whole tag walk, so no other thread can change the tag dictionary or these update
            ' tables while delegates are registered. Code elsewhere that holds two of these locks
            ' at once needs the same order, or two threads can deadlock.
            SyncLock OASTags.hashTableOfRefreshValues
                SyncLock OASTags.hashTableOfDateTimeUpdates
                    SyncLock OASTags.hashTableOfTotalUpdates
                        SyncLock OASTags.hashTableOfSimulationUpdates
                            ' The file data source queue is locked too, so the AddTo commands of
                            ' one start are enqueued as an unbroken run.
                            SyncLock OASFileDataSource.m_ConfigToDataSourceFilesInCPU
                                SyncLock OASTags.hashTableOfCentralTimeUpdates
                                    SyncLock OASTags.hashTableOfAVGUpdates
                                        SyncLock OASTags.m_Tags
                                            Dim LoopTag As ClassTag
                                            Dim UpdateMethodKey As String 'used below
                                            ' One pass over every tag does per-tag startup,
                                            ' delegate registration and subscription collection; a
                                            ' Nothing entry in the dictionary is skipped.
                                            For Each LoopTag In OASTags.m_Tags.Values
                                                'this does the startup for every parameter in the tag
                                                'runnig below initializes some values as well as caclculated alarm limtis
                                                'CalcROC sets whether ROC calculations need to be run
                                                'set commontime for all parameters else we get a time check failure for driverinterface values when start runtime is performed twice
                                                If LoopTag IsNot Nothing Then 'null check
                                                    ' StartingRuntime runs first for each tag, before
                                                    ' any delegate for that tag is registered, and gets
                                                    ' the alarm flag and the shared start time.
                                                    LoopTag.StartingRuntime(AlarmsLoaded, CurrentTime)

                                                    'add the tag value if the trend is active.
                                                    If LoopTag.ReferencePath <> "" Then
                                                        ' Base key for the tag: ReferencePath "Plant" with
                                                        ' Name "Pump1" gives "Plant.Pump1"; an empty
                                                        ' ReferencePath gives just "Pump1".
                                                        UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name
                                                    Else
                                                        UpdateMethodKey = LoopTag.Name
                                                    End If
                                                    ' Every non-null tag adds "<base key>.Value", e.g.
                                                    ' "Plant.Pump1.Value"; the list is handed to the UDP
                                                    ' broadcast runtime as its full tag set after the
                                                    ' walk.
                                                    ConfigDataList.Add(UpdateMethodKey & ".Value")

                                                    'do start up assignment of central time parameter
                                                    'parameter does not exist in tag paramter so we need to add it.
                                                    If LoopTag.HasAlarmDisable Then
                                                        ' Tags with an alarm disable get
                                                        ' UpdateProcessAlarmsForDisable registered under the
                                                        ' base key.
                                                        Try
                                                            ' ContainsKey followed by Item or Add acts as an
                                                            ' upsert: a second tag producing the same key
                                                            ' replaces the earlier delegate instead of Add
                                                            ' throwing.
                                                            If OASTags.hashTableOfProcessAlarms.ContainsKey(UpdateMethodKey) Then
                                                                OASTags.hashTableOfProcessAlarms.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.UpdateProcessAlarmsForDisable)
                                                            Else
                                                                OASTags.hashTableOfProcessAlarms.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.UpdateProcessAlarmsForDisable))
                                                            End If

                                                        Catch ex As Exception
                                                            If OASLogs.m_LogErrors Then OASLogs.LogError("StartActualRuntime: Settting UpdateProcessAlarmsForDisable Delegate Exception: " & ex.Message)
                                                            ' On failure the key is removed, so the table holds
                                                            ' no entry for this tag rather than an older
                                                            ' delegate.
                                                            If OASTags.hashTableOfProcessAlarms.ContainsKey(UpdateMethodKey) Then OASTags.hashTableOfProcessAlarms.Remove(UpdateMethodKey)
                                                        End Try
                                                    End If

                                                    'do start up assignment of central time parameter
                                                    'parameter does not exist in tag paramter so we need to add it.
                                                    If LoopTag.HasATimeOnAndCountEnabled Then 'central mode
                                                        ' Tags with time-on and count enabled get
                                                        ' UpdateTimeOnParameters registered under the base
                                                        ' key in the central time table.
                                                        Try
                                                            If OASTags.hashTableOfCentralTimeUpdates.ContainsKey(UpdateMethodKey) Then
                                                                OASTags.hashTableOfCentralTimeUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.UpdateTimeOnParameters)
                                                            Else
                                                                OASTags.hashTableOfCentralTimeUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.UpdateTimeOnParameters))
                                                            End If

                                                        Catch ex As Exception
                                                            If OASLogs.m_LogErrors Then OASLogs.LogError("StartActualRuntime: Settting UpdateTimeOnParameters Delegate Exception: " & ex.Message)
                                                            ' As with the alarm-disable delegate, a failed
                                                            ' registration leaves no entry under this key.
                                                            If OASTags.hashTableOfCentralTimeUpdates.ContainsKey(UpdateMethodKey) Then OASTags.hashTableOfCentralTimeUpdates.Remove(UpdateMethodKey)
                                                        End Try
                                                    End If

                                                    '-add parent if sum or avg calc is used

                                                    If LoopTag.IsAVGCalc Or LoopTag.IsMOVSUMCalc Then
                                                        ' Tags using AVG or moving-sum calculations register
                                                        ' AVGUpdate under the base key; the Catch removes
                                                        ' the entry and logs nothing.
                                                        Try
                                                            If OASTags.hashTableOfAVGUpdates.ContainsKey(UpdateMethodKey) Then
                                                                OASTags.hashTableOfAVGUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateAVGUpdate(AddressOf LoopTag.AVGUpdate)
                                                            Else
                                                                OASTags.hashTableOfAVGUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateAVGUpdate(AddressOf LoopTag.AVGUpdate))
                                                            End If
                                                        Catch ex As Exception
                                                            'an exception occurs if the calc is not setoo properly, OK to do nothing since the error is logged elsewhere if error display is enabled
                                                            If OASTags.hashTableOfAVGUpdates.ContainsKey(UpdateMethodKey) Then OASTags.hashTableOfAVGUpdates.Remove(UpdateMethodKey)
                                                        End Try
                                                    End If

                                                    'add method to refresh values called by scripts
                                                    If OASTags.hashTableOfRefreshValues.ContainsKey(UpdateMethodKey) Then
                                                        ' Every tag gets RefreshValues under the base key.
                                                        ' This registration must stay before the ROC block,
                                                        ' because from there on UpdateMethodKey is
                                                        ' reassigned to parameter-specific keys.
                                                        OASTags.hashTableOfRefreshValues.Item(UpdateMethodKey) = New ModuleCommon.DelegateRefreshValues(AddressOf LoopTag.RefreshValues)
                                                    Else
                                                        OASTags.hashTableOfRefreshValues.Add(UpdateMethodKey, New ModuleCommon.DelegateRefreshValues(AddressOf LoopTag.RefreshValues))
                                                    End If
                                                    '-add ROC method
                                                    'must be before other updates
                                                    'ROCUpdate should happen first
                                                    If LoopTag.HasROC Then

                                                        ' ROC key uses a double dot, e.g.
                                                        ' "Plant.Pump1..ROC"; ReferencePath is joined
                                                        ' without checking for empty, so a root tag gives
                                                        ' ".Pump1..ROC". CheckForROCExecute is stored in
                                                        ' hashTableOfDateTimeUpdates, not in a ROC-specific
                                                        ' table.
                                                        UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".." & "ROC"
                                                        'the central time is placed in this object so that the alarm eval is called even if NVQT was low for the underlying item and just came back to life again.
                                                        If OASTags.hashTableOfDateTimeUpdates.ContainsKey(LoopTag.ReferencePath & "." & LoopTag.Name & ".." & "ROC") Then
                                                            OASTags.hashTableOfDateTimeUpdates.Item(LoopTag.ReferencePath & "." & LoopTag.Name & ".." & "ROC") = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.CheckForROCExecute)
                                                        Else
                                                            OASTags.hashTableOfDateTimeUpdates.Add(LoopTag.ReferencePath & "." & LoopTag.Name & ".." & "ROC", New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.CheckForROCExecute))
                                                        End If
                                                    End If
                                                    '-add all parameters than can update from file updates
                                                    If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.FileBinary _
                                                        Or LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.FileText _
                                                        Or LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                        ' File-sourced Value: this key branches on an empty
                                                        ' ReferencePath, so a root tag gives "Pump1.Value"
                                                        ' and a tag under "Plant" gives "Plant.Pump1.Value".
                                                        If LoopTag.ReferencePath = "" Then
                                                            UpdateMethodKey = LoopTag.Name & ".Value"
                                                        Else
                                                            UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".Value"
                                                        End If
                                                        ' Only one of these three lines can match because
                                                        ' ParameterSource has a single value; the command
                                                        ' carries the key and the ClassParameter object
                                                        ' itself for the file data source to update.
                                                        If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", New Object() {UpdateMethodKey, LoopTag.Value}))
                                                        If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.FileText Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", New Object() {UpdateMethodKey, LoopTag.Value}))
                                                        If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", New Object() {UpdateMethodKey, LoopTag.Value}))
                                                    End If
                                                    ' Each alarm limit is only looked at when the tag
                                                    ' has that limit enabled; a file-sourced
                                                    ' HighHighAlarmLimit is registered under
                                                    ' "<path>.<name>.HighHighAlarmLimit" or
                                                    ' "<name>.HighHighAlarmLimit".
                                                    If LoopTag.IsHighHighAlarmLimit Then
                                                        If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary _
                                                            Or LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText _
                                                            Or LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If LoopTag.ReferencePath = "" Then
                                                                ' Root tag key for the limit, e.g.
                                                                ' "Pump1.HighHighAlarmLimit".
                                                                UpdateMethodKey = LoopTag.Name & ".HighHighAlarmLimit"
                                                            Else
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".HighHighAlarmLimit"
                                                            End If
                                                            ' The queued object array pairs the key with the
                                                            ' HighHighAlarmLimit parameter, so file updates are
                                                            ' written to that parameter and not to Value.
                                                            If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", New Object() {UpdateMethodKey, LoopTag.HighHighAlarmLimit}))
                                                            If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", New Object() {UpdateMethodKey, LoopTag.HighHighAlarmLimit}))
                                                            If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", New Object() {UpdateMethodKey, LoopTag.HighHighAlarmLimit}))
                                                        End If
                                                    End If
                                                    ' File-sourced HighAlarmLimit follows the same
                                                    ' pattern, with "HighAlarmLimit" as the last key
                                                    ' segment.
                                                    If LoopTag.IsHighAlarmLimit Then
                                                        If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary _
                                                            Or LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText _
                                                            Or LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If LoopTag.ReferencePath = "" Then
                                                                UpdateMethodKey = LoopTag.Name & ".HighAlarmLimit"
                                                            Else
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".HighAlarmLimit"
                                                            End If
                                                            ' The same three source types are checked one by
                                                            ' one; exactly one AddTo command is queued for a
                                                            ' file-sourced HighAlarmLimit.
                                                            If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", New Object() {UpdateMethodKey, LoopTag.HighAlarmLimit}))
                                                            If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", New Object() {UpdateMethodKey, LoopTag.HighAlarmLimit}))
                                                            If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", New Object() {UpdateMethodKey, LoopTag.HighAlarmLimit}))
                                                        End If
                                                    End If
                                                    ' File-sourced LowAlarmLimit; for tag "Pump1" under
                                                    ' "Plant" the key is "Plant.Pump1.LowAlarmLimit".
                                                    If LoopTag.IsLowAlarmLimit Then
                                                        If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary _
                                                            Or LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText _
                                                            Or LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If LoopTag.ReferencePath = "" Then
                                                                UpdateMethodKey = LoopTag.Name & ".LowAlarmLimit"
                                                            Else
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".LowAlarmLimit"
                                                            End If
                                                            ' The LowAlarmLimit parameter object travels with
                                                            ' its key so the file data source updates that limit
                                                            ' directly.
                                                            If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", New Object() {UpdateMethodKey, LoopTag.LowAlarmLimit}))
                                                            If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", New Object() {UpdateMethodKey, LoopTag.LowAlarmLimit}))
                                                            If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", New Object() {UpdateMethodKey, LoopTag.LowAlarmLimit}))
                                                        End If
                                                    End If
                                                    ' File-sourced LowLowAlarmLimit, keyed
                                                    ' "<path>.<name>.LowLowAlarmLimit" or
                                                    ' "<name>.LowLowAlarmLimit" at the root.
                                                    If LoopTag.IsLowLowAlarmLimit Then
                                                        If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary _
                                                            Or LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText _
                                                            Or LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If LoopTag.ReferencePath = "" Then
                                                                UpdateMethodKey = LoopTag.Name & ".LowLowAlarmLimit"
                                                            Else
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".LowLowAlarmLimit"
                                                            End If
                                                            ' One AddTo command for the LowLowAlarmLimit, chosen
                                                            ' by its own source type, which may differ from the
                                                            ' Value's.
                                                            If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", New Object() {UpdateMethodKey, LoopTag.LowLowAlarmLimit}))
                                                            If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", New Object() {UpdateMethodKey, LoopTag.LowLowAlarmLimit}))
                                                            If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", New Object() {UpdateMethodKey, LoopTag.LowLowAlarmLimit}))
                                                        End If
                                                    End If
                                                    ' File-sourced DigitalAlarmLimit, keyed with
                                                    ' "DigitalAlarmLimit" as the last segment.
                                                    If LoopTag.IsDigitalAlarmLimit Then
                                                        If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary _
                                                            Or LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText _
                                                            Or LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If LoopTag.ReferencePath = "" Then
                                                                UpdateMethodKey = LoopTag.Name & ".DigitalAlarmLimit"
                                                            Else
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".DigitalAlarmLimit"
                                                            End If
                                                            ' The DigitalAlarmLimit parameter is queued with its
                                                            ' key exactly like the numeric limits.
                                                            If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", New Object() {UpdateMethodKey, LoopTag.DigitalAlarmLimit}))
                                                            If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", New Object() {UpdateMethodKey, LoopTag.DigitalAlarmLimit}))
                                                            If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", New Object() {UpdateMethodKey, LoopTag.DigitalAlarmLimit}))
                                                        End If
                                                    End If
                                                    ' File-sourced ROCAlarmLimit; its key ends in
                                                    ' ".ROCAlarmLimit" and is unrelated to the "..ROC"
                                                    ' key used for CheckForROCExecute.
                                                    If LoopTag.IsROCAlarmLimit Then
                                                        If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary _
                                                            Or LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText _
                                                            Or LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                                                            If LoopTag.ReferencePath = "" Then
                                                                UpdateMethodKey = LoopTag.Name & ".ROCAlarmLimit"
                                                            Else
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".ROCAlarmLimit"
                                                            End If
                                                            ' One AddTo command for the ROCAlarmLimit, matched
                                                            ' on its own source type.
                                                            If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileBinary Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileBinaryValue", New Object() {UpdateMethodKey, LoopTag.ROCAlarmLimit}))
                                                            If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileText Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileTextValue", New Object() {UpdateMethodKey, LoopTag.ROCAlarmLimit}))
                                                            If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.FileXML Then OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "AddTo hashTableOfUpdateFileXMLValue", New Object() {UpdateMethodKey, LoopTag.ROCAlarmLimit}))
                                                        End If
                                                    End If
                                                    '-add all parameter with scheduled date time sources
                                                    If LoopTag.HasDateTimeDataSource Then
                                                        ' Date-time scheduled parameters are registered only
                                                        ' when the tag-level HasDateTimeDataSource is True;
                                                        ' each parameter is then checked on its own flag.
                                                        If LoopTag.Value.HasDateTimeDataSource Then
                                                            ' This key is always ReferencePath & "." & Name &
                                                            ' ".Value", with no branch for an empty
                                                            ' ReferencePath, so a root tag "Pump1" gives
                                                            ' ".Pump1.Value"; a tag under "Plant" gives
                                                            ' "Plant.Pump1.Value".
                                                            UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".Value"
                                                            If OASTags.hashTableOfDateTimeUpdates.ContainsKey(UpdateMethodKey) Then
                                                                ' UpdateDateTimeValue of the Value parameter is
                                                                ' bound as the delegate, so the scheduled update
                                                                ' acts on that parameter object.
                                                                OASTags.hashTableOfDateTimeUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.Value.UpdateDateTimeValue)
                                                            Else
                                                                OASTags.hashTableOfDateTimeUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.Value.UpdateDateTimeValue))
                                                            End If
                                                        End If
                                                        ' Only enabled limits are examined;
                                                        ' HighHighAlarmLimit gets its own
                                                        ' UpdateDateTimeValue when it has a date-time
                                                        ' source.
                                                        If LoopTag.IsHighHighAlarmLimit Then
                                                            If LoopTag.HighHighAlarmLimit.HasDateTimeDataSource Then
                                                                ' Same always-prefixed key form, e.g.
                                                                ' "Plant.Pump1.HighHighAlarmLimit".
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".HighHighAlarmLimit"
                                                                If OASTags.hashTableOfDateTimeUpdates.ContainsKey(UpdateMethodKey) Then
                                                                    OASTags.hashTableOfDateTimeUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.HighHighAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    OASTags.hashTableOfDateTimeUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.HighHighAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        ' HighAlarmLimit date-time registration, keyed
                                                        ' "<path>.<name>.HighAlarmLimit".
                                                        If LoopTag.IsHighAlarmLimit Then
                                                            If LoopTag.HighAlarmLimit.HasDateTimeDataSource Then
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".HighAlarmLimit"
                                                                If OASTags.hashTableOfDateTimeUpdates.ContainsKey(UpdateMethodKey) Then
                                                                    OASTags.hashTableOfDateTimeUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.HighAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    OASTags.hashTableOfDateTimeUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.HighAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        ' LowAlarmLimit date-time registration under its own
                                                        ' key, independent of whether Value itself has a
                                                        ' date-time source.
                                                        If LoopTag.IsLowAlarmLimit Then
                                                            If LoopTag.LowAlarmLimit.HasDateTimeDataSource Then
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".LowAlarmLimit"
                                                                If OASTags.hashTableOfDateTimeUpdates.ContainsKey(UpdateMethodKey) Then
                                                                    OASTags.hashTableOfDateTimeUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.LowAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    OASTags.hashTableOfDateTimeUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.LowAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        ' LowLowAlarmLimit date-time registration; the
                                                        ' upsert replaces any delegate already under the
                                                        ' key.
                                                        If LoopTag.IsLowLowAlarmLimit Then
                                                            If LoopTag.LowLowAlarmLimit.HasDateTimeDataSource Then
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".LowLowAlarmLimit"
                                                                If OASTags.hashTableOfDateTimeUpdates.ContainsKey(UpdateMethodKey) Then
                                                                    OASTags.hashTableOfDateTimeUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.LowLowAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    OASTags.hashTableOfDateTimeUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.LowLowAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        ' DigitalAlarmLimit date-time registration under
                                                        ' "<path>.<name>.DigitalAlarmLimit".
                                                        If LoopTag.IsDigitalAlarmLimit Then
                                                            If LoopTag.DigitalAlarmLimit.HasDateTimeDataSource Then
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".DigitalAlarmLimit"
                                                                If OASTags.hashTableOfDateTimeUpdates.ContainsKey(UpdateMethodKey) Then
                                                                    OASTags.hashTableOfDateTimeUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.DigitalAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    OASTags.hashTableOfDateTimeUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.DigitalAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                        ' ROCAlarmLimit date-time registration; it shares
                                                        ' hashTableOfDateTimeUpdates with the "..ROC" entry
                                                        ' but uses a different key.
                                                        If LoopTag.IsROCAlarmLimit Then
                                                            If LoopTag.ROCAlarmLimit.HasDateTimeDataSource Then
                                                                UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".ROCAlarmLimit"
                                                                If OASTags.hashTableOfDateTimeUpdates.ContainsKey(UpdateMethodKey) Then
                                                                    OASTags.hashTableOfDateTimeUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.ROCAlarmLimit.UpdateDateTimeValue)
                                                                Else
                                                                    OASTags.hashTableOfDateTimeUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.ROCAlarmLimit.UpdateDateTimeValue))
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                    '-add all parameter with scheduled for system values
                                                    OASTags.RegisterTagSystemUpdates(LoopTag)
                                                    '-add all parameters that can be totalized
                                                    If LoopTag.Value.Total_Enable Then
                                                        ' Only the Value parameter is totalized; alarm
                                                        ' limits never get UpdateTotal, and the key is
                                                        ' always prefixed with ReferencePath and a dot.
                                                        UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".Value"
                                                        If OASTags.hashTableOfTotalUpdates.ContainsKey(UpdateMethodKey) Then
                                                            ' UpdateTotal is bound to this tag's Value object
                                                            ' through the central time delegate type.
                                                            OASTags.hashTableOfTotalUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.Value.UpdateTotal)
                                                        Else
                                                            OASTags.hashTableOfTotalUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.Value.UpdateTotal))
                                                        End If
                                                    End If
                                                    '-add all parameters that can be simulated
                                                    If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                        ' Simulated Value registers UpdateSimulationValue
                                                        ' under "<path>.<name>.Value".
                                                        UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".Value"
                                                        If OASTags.hashTableOfSimulationUpdates.ContainsKey(UpdateMethodKey) Then
                                                            OASTags.hashTableOfSimulationUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.Value.UpdateSimulationValue)
                                                        Else
                                                            OASTags.hashTableOfSimulationUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.Value.UpdateSimulationValue))
                                                        End If
                                                    End If
                                                    ' Each enabled alarm limit with a Simulation source
                                                    ' gets its own simulation delegate;
                                                    ' HighHighAlarmLimit first.
                                                    If LoopTag.IsHighHighAlarmLimit Then
                                                        If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            ' Key for a simulated HighHighAlarmLimit, e.g.
                                                            ' "Plant.Pump1.HighHighAlarmLimit".
                                                            UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".HighHighAlarmLimit"
                                                            If OASTags.hashTableOfSimulationUpdates.ContainsKey(UpdateMethodKey) Then
                                                                OASTags.hashTableOfSimulationUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.HighHighAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                OASTags.hashTableOfSimulationUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.HighHighAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    ' Simulated HighAlarmLimit, registered only when the
                                                    ' limit is enabled and its source is Simulation.
                                                    If LoopTag.IsHighAlarmLimit Then
                                                        If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".HighAlarmLimit"
                                                            If OASTags.hashTableOfSimulationUpdates.ContainsKey(UpdateMethodKey) Then
                                                                OASTags.hashTableOfSimulationUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.HighAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                OASTags.hashTableOfSimulationUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.HighAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    ' Simulated LowAlarmLimit under
                                                    ' "<path>.<name>.LowAlarmLimit".
                                                    If LoopTag.IsLowAlarmLimit Then
                                                        If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".LowAlarmLimit"
                                                            If OASTags.hashTableOfSimulationUpdates.ContainsKey(UpdateMethodKey) Then
                                                                OASTags.hashTableOfSimulationUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.LowAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                OASTags.hashTableOfSimulationUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.LowAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    ' Simulated LowLowAlarmLimit under its own key.
                                                    If LoopTag.IsLowLowAlarmLimit Then
                                                        If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".LowLowAlarmLimit"
                                                            If OASTags.hashTableOfSimulationUpdates.ContainsKey(UpdateMethodKey) Then
                                                                OASTags.hashTableOfSimulationUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.LowLowAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                OASTags.hashTableOfSimulationUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.LowLowAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    ' Simulated DigitalAlarmLimit, bound to that
                                                    ' parameter's UpdateSimulationValue.
                                                    If LoopTag.IsDigitalAlarmLimit Then
                                                        If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".DigitalAlarmLimit"
                                                            If OASTags.hashTableOfSimulationUpdates.ContainsKey(UpdateMethodKey) Then
                                                                OASTags.hashTableOfSimulationUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.DigitalAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                OASTags.hashTableOfSimulationUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.DigitalAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If
                                                    ' Simulated ROCAlarmLimit, the last simulation
                                                    ' registration for a tag.
                                                    If LoopTag.IsROCAlarmLimit Then
                                                        If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Simulation Then
                                                            UpdateMethodKey = LoopTag.ReferencePath & "." & LoopTag.Name & ".ROCAlarmLimit"
                                                            If OASTags.hashTableOfSimulationUpdates.ContainsKey(UpdateMethodKey) Then
                                                                OASTags.hashTableOfSimulationUpdates.Item(UpdateMethodKey) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.ROCAlarmLimit.UpdateSimulationValue)
                                                            Else
                                                                OASTags.hashTableOfSimulationUpdates.Add(UpdateMethodKey, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf LoopTag.ROCAlarmLimit.UpdateSimulationValue))
                                                            End If
                                                        End If
                                                    End If

                                                    '-add all tags to DI tag for TagValue OPC Item
                                                    'add all tags to DI tag for Target OPC Item
                                                    'add all tags to DI tag for Tag client items
                                                    'update calcs with updated values.
                                                    'only add time on parameters that are enabled

                                                    'Tag need to be added to OPC Item for logged values and alarms
                                                    If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And Not LoopTag.Value.OPCItem = "" Then
                                                        ' Only an OPC-sourced Value that something needs at
                                                        ' runtime is put on scan: time-on counting, trend,
                                                        ' any enabled alarm, KeepOPCItemOnScan or totals,
                                                        ' and EnableOPCComm must be True as well. A plain
                                                        ' display value with none of these is not subscribed
                                                        ' here.
                                                        If (LoopTag.Value.TimeOnAndCountEnable OrElse LoopTag.Value.IsTrendPoint OrElse LoopTag.HasAlarmEnabled OrElse LoopTag.Value.KeepOPCItemOnScan OrElse LoopTag.Value.TimeOnAndCountEnable OrElse LoopTag.Value.Total_Enable) And LoopTag.Value.EnableOPCComm Then
                                                            'we ccan get nVQT value for TagValue
                                                            NumberOfOPCItems += 1
                                                            ' Item and access path go into the OPC lists with
                                                            ' row "Value", paired by index with the tag name and
                                                            ' path below.
                                                            colOPCItems.Add(LoopTag.Value.OPCItem)
                                                            colOPCAccessPaths.Add(LoopTag.Value.OPCAccessPath)
                                                            colOPCItemTagNames.Add(LoopTag.Name)
                                                            colOPCItemReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemRowNames.Add("Value")
                                                        End If
                                                    End If
                                                    'Tag need to be added to OPC Item for logged values and alarms
                                                    If LoopTag.Value.ParameterSourceIsDriverInterface And (Not LoopTag.Value.DriverInterface = "" Or LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.GPIO) Then
                                                        ' A driver interface Value needs the same usage
                                                        ' flags and EnableDriverInterfaceComm. One that
                                                        ' reads only on demand
                                                        ' (DriverInterfaceEnableDeviceRead) stays off scan
                                                        ' unless its source is ABClassic, ABLogix, ABSmart,
                                                        ' Siemens or oBIX; a GPIO source passes the check
                                                        ' before this one even with an empty DriverInterface
                                                        ' name.
                                                        If (LoopTag.Value.TimeOnAndCountEnable OrElse LoopTag.Value.IsTrendPoint OrElse LoopTag.HasAlarmEnabled OrElse LoopTag.Value.DriverInterfaceKeepItemOnScan OrElse LoopTag.Value.TimeOnAndCountEnable OrElse LoopTag.Value.Total_Enable) And LoopTag.Value.EnableDriverInterfaceComm AndAlso (Not LoopTag.Value.DriverInterfaceEnableDeviceRead Or LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.oBIX) Then
                                                            'we ccan get nVQT value for TagValue
                                                            NumberOfDriverInterfaceItems += 1
                                                            ' No item address is collected for driver interface
                                                            ' entries; only the tag name, path and row are
                                                            ' passed to AddDriverInterfaceTags.
                                                            colDriverInterfaceTagsNames.Add(LoopTag.Name)
                                                            colDriverInterfaceReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceRowNames.Add("Value")
                                                        End If
                                                    End If
                                                    ' In VB "Not X = """ means Not (X = ""), so this
                                                    ' needs TargetEnable, a non-empty TargetOPCItem and
                                                    ' an OPC item destination.
                                                    If LoopTag.Value.TargetEnable And Not LoopTag.Value.TargetOPCItem = "" And LoopTag.Value.TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                                        'we ccan get nVQT value for Targetbutt it doesn't need to stop runtime this happens below
                                                        NumberOftargetOPCItems += 1
                                                        ' Target OPC item and access path go into the target
                                                        ' lists with row "Value"; only the count is stored
                                                        ' after the walk.
                                                        colTargetTagOPCItems.Add(LoopTag.Value.TargetOPCItem)
                                                        colTargetTagAccessPaths.Add(LoopTag.Value.TargetOPCAccessPath)
                                                        colTargetTagNames.Add(LoopTag.Name)
                                                        colTargetTagReferencePaths.Add(LoopTag.ReferencePath)
                                                        colTargetTagRowNames.Add("Value")
                                                    End If
                                                    ' A target whose destination is a tag subscribes
                                                    ' that target tag as a client tag with update type
                                                    ' IsTargetTag.
                                                    If LoopTag.Value.TargetEnable And Not LoopTag.Value.TargetTag = "" And LoopTag.Value.TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                                        'we ccan get nVQT value for targetTagbut it doesn't need to stop runtime this happens below
                                                        NumberOfIsTargetTagClientTagItems += 1
                                                        colIsTargetTags.Add(LoopTag.Value.TargetTag)
                                                        colIsTargetTagNames.Add(LoopTag.Name)
                                                        colIsTargetTagReferencePaths.Add(LoopTag.ReferencePath)
                                                        colIsTargetTagRowNames.Add("Value")
                                                    End If
                                                    ' A Value sourced from another tag subscribes that
                                                    ' tag's TagClientItem with row "Value".
                                                    If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.Tag And Not LoopTag.Value.TagClientItem = "" Then
                                                        'we ccan get nVQT value for Tag SourceTagbut it doesn't need to stop runtime this happens below
                                                        NumberOfclientTagItems += 1
                                                        colOPCItemsTagClientItems.Add(LoopTag.Value.TagClientItem)
                                                        colOPCItemsTagClientTagNames.Add(LoopTag.Name)
                                                        colOPCItemsTagClientReferencePaths.Add(LoopTag.ReferencePath)
                                                        colOPCItemsTagClientRowNames.Add("Value")
                                                    End If
                                                    ' A Value fed by UDP subscribes its UDPClientItem;
                                                    ' these go to OASUDPReceive rather than
                                                    ' OASClientTags.
                                                    If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And Not LoopTag.Value.UDPClientItem = "" Then
                                                        'we ccan get nVQT value for Tag SourceTagbut it doesn't need to stop runtime this happens below
                                                        NumberOfUDPclientTagItems += 1
                                                        colOPCItemsUDPClientItems.Add(LoopTag.Value.UDPClientItem)
                                                        colOPCItemsUDPClientTagNames.Add(LoopTag.Name)
                                                        colOPCItemsUDPClientReferencePaths.Add(LoopTag.ReferencePath)
                                                        colOPCItemsUDPClientRowNames.Add("Value")
                                                    End If
                                                    ' Calc and JSON values subscribe one entry per
                                                    ' source tag returned by GetCalcSourceTags; a calc
                                                    ' with sources A and B adds two entries, both owned
                                                    ' by this tag with row "Value". An empty array adds
                                                    ' nothing.
                                                    If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.Calc Or LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.JSON Then 'add only source tags since the dependants don't have a value that is tracked
                                                        Dim SourceTagNameArray() As String
                                                        SourceTagNameArray = LoopTag.Value.GetCalcSourceTags
                                                        Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                        If NumberOfSources > 0 Then
                                                            Dim LoopVarInnerNumber As Integer
                                                            'for running up the list.
                                                            For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                'we ccan add calc tag for nVQT value for calc since it's calculate only and doesn't need to stop runtime this happens below
                                                                NumberOfCalcClientTagItems += 1
                                                                colOPCItemsCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                colOPCItemsCalcTagTagNames.Add(LoopTag.Name)
                                                                colOPCItemsCalcTagTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                colOPCItemsCalcTagTagRowNames.Add("Value")

                                                            Next
                                                        End If
                                                    End If
                                                    ' The reset tag for time-on and count is added
                                                    ' whenever ResetTimeOnAndCount is set on Value.
                                                    If LoopTag.Value.ResetTimeOnAndCount Then
                                                        NumberOfResetTimeOnAndCountClientTagItems += 1
                                                        colResetTimeOnAndCountTags.Add(LoopTag.Value.ResetTimeOnAndCountTag)
                                                        colResetTimeOnAndCountTagNames.Add(LoopTag.Name)
                                                        colResetTimeOnAndCountReferencePaths.Add(LoopTag.ReferencePath)
                                                        colResetTimeOnAndCountRowNames.Add("Value")
                                                    End If
                                                    ' Totalizer control tags are only added when their
                                                    ' By_Tag option is set and the tag name is
                                                    ' non-empty; each of active, gain and reset is
                                                    ' checked separately.
                                                    If LoopTag.Value.Total_Active_By_Tag And Not LoopTag.Value.Total_Active_Tag = "" Then
                                                        NumberOfTotal_Active_By_TagClientTagItems += 1
                                                        colTotal_Active_By_Tags.Add(LoopTag.Value.Total_Active_Tag)
                                                        colTotal_Active_By_TagNames.Add(LoopTag.Name)
                                                        colTotal_Active_By_TagReferencePaths.Add(LoopTag.ReferencePath)
                                                        colTotal_Active_By_TagRowNames.Add("Value")
                                                    End If
                                                    If LoopTag.Value.Total_Gain_By_Tag And Not LoopTag.Value.Total_Gain_Tag = "" Then
                                                        NumberOfTotal_Gain_By_TagClientTagItems += 1
                                                        colTotal_Gain_By_Tags.Add(LoopTag.Value.Total_Gain_Tag)
                                                        colTotal_Gain_By_TagNames.Add(LoopTag.Name)
                                                        colTotal_Gain_By_TagReferencePaths.Add(LoopTag.ReferencePath)
                                                        colTotal_Gain_By_TagRowNames.Add("Value")
                                                    End If
                                                    If LoopTag.Value.Total_Reset_By_Tag And Not LoopTag.Value.Total_Reset_Tag = "" Then
                                                        NumberOfTotal_Reset_By_TagClientTagItems += 1
                                                        colTotal_Reset_By_Tags.Add(LoopTag.Value.Total_Reset_Tag)
                                                        colTotal_Reset_By_TagNames.Add(LoopTag.Name)
                                                        colTotal_Reset_By_TagReferencePaths.Add(LoopTag.ReferencePath)
                                                        colTotal_Reset_By_TagRowNames.Add("Value")
                                                    End If
                                                    ' Database-sourced values can take table name, where
                                                    ' string and order by string from tags; each is
                                                    ' added only when its Use flag is set and its tag
                                                    ' name is non-empty.
                                                    If LoopTag.Value.ParameterSource = ClassParameter.ParameterSourceType.Database Then
                                                        If LoopTag.Value.UseTagValueForTableName Then
                                                            If LoopTag.Value.TagForTableName <> "" Then
                                                                NumberOfDatabaseTableClientTagItems += 1
                                                                colDatabaseTableTags.Add(LoopTag.Value.TagForTableName)
                                                                colDatabaseTableTagNames.Add(LoopTag.Name)
                                                                colDatabaseTableTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                colDatabaseTableTagRowNames.Add("Value")
                                                            End If
                                                        End If
                                                        If LoopTag.Value.UseTagValueForWhereString Then
                                                            If LoopTag.Value.TagForWhereString <> "" Then
                                                                NumberOfDatabaseWhereClientTagItems += 1
                                                                colDatabaseWhereTags.Add(LoopTag.Value.TagForWhereString)
                                                                colDatabaseWhereTagNames.Add(LoopTag.Name)
                                                                colDatabaseWhereTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                colDatabaseWhereTagRowNames.Add("Value")
                                                            End If
                                                        End If
                                                        If LoopTag.Value.UseTagValueForOrderByString Then
                                                            If LoopTag.Value.TagForOrderByString <> "" Then
                                                                NumberOfDatabaseOrderByClientTagItems += 1
                                                                colDatabaseOrderByTags.Add(LoopTag.Value.TagForOrderByString)
                                                                colDatabaseOrderByTagNames.Add(LoopTag.Name)
                                                                colDatabaseOrderByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                colDatabaseOrderByTagRowNames.Add("Value")
                                                            End If
                                                        End If

                                                    End If
                                                    ' A Value with a communication enable tag subscribes
                                                    ' that tag so its value can switch OPC
                                                    ' communication.
                                                    If LoopTag.Value.OPCEnableComm And Not LoopTag.Value.OPCEnableCommTag = "" Then
                                                        NumberOfOPCEnableCommClientTagItems += 1
                                                        colOPCEnableComms.Add(LoopTag.Value.OPCEnableCommTag)
                                                        colOPCEnableCommNames.Add(LoopTag.Name)
                                                        colOPCEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                        colOPCEnableCommRowNames.Add("Value")
                                                    End If
                                                    ' Same for driver interface communication, kept in
                                                    ' its own group and update type.
                                                    If LoopTag.Value.DriverInterfaceEnableComm And Not LoopTag.Value.DriverInterfaceEnableCommTag = "" Then
                                                        NumberOfDriverInterfaceEnableCommClientTagItems += 1
                                                        colDriverInterfaceEnableComms.Add(LoopTag.Value.DriverInterfaceEnableCommTag)
                                                        colDriverInterfaceEnableCommNames.Add(LoopTag.Name)
                                                        colDriverInterfaceEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                        colDriverInterfaceEnableCommRowNames.Add("Value")
                                                    End If
                                                    ' Quality statistics reset tag, added only with
                                                    ' QualityStatsResetByTag set and a non-empty tag.
                                                    If LoopTag.Value.QualityStatsResetByTag And Not LoopTag.Value.QualityStatsResetTag = "" Then
                                                        NumberOfQualityStatsResetClientTagItems += 1
                                                        colQualityStatsResetTags.Add(LoopTag.Value.QualityStatsResetTag)
                                                        colQualityStatsResetTagNames.Add(LoopTag.Name)
                                                        colQualityStatsResetTagReferencePaths.Add(LoopTag.ReferencePath)
                                                        colQualityStatsResetTagRowNames.Add("Value")
                                                    End If
                                                    ' Device read trigger for OPC-style reads; the
                                                    ' driver interface variant just below goes into a
                                                    ' separate group.
                                                    If LoopTag.Value.EnableDeviceRead And Not LoopTag.Value.DeviceReadTag = "" Then
                                                        NumberOfExecuteDeviceReadClientTagItems += 1
                                                        colExecuteDeviceReads.Add(LoopTag.Value.DeviceReadTag)
                                                        colExecuteDeviceReadNames.Add(LoopTag.Name)
                                                        colExecuteDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                        colExecuteDeviceReadRowNames.Add("Value")
                                                    End If
                                                    ' Driver interface device read trigger, later added
                                                    ' with the same ExecuteDeviceRead update type.
                                                    If LoopTag.Value.DriverInterfaceEnableDeviceRead And Not LoopTag.Value.DriverInterfaceDeviceReadTag = "" Then
                                                        NumberOfExecuteDriverInterfaceDeviceReadClientTagItems += 1
                                                        colExecuteDriverInterfaceDeviceReads.Add(LoopTag.Value.DriverInterfaceDeviceReadTag)
                                                        colExecuteDriverInterfaceDeviceReadNames.Add(LoopTag.Name)
                                                        colExecuteDriverInterfaceDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                        colExecuteDriverInterfaceDeviceReadRowNames.Add("Value")
                                                    End If
                                                    ' A bad-quality replacement tag is subscribed only
                                                    ' in SetToTagValue mode with a non-empty tag name.
                                                    If LoopTag.Value.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And Not LoopTag.Value.TagForSourceOnBadQuality = "" Then
                                                        NumberOfSourceTagReturnValuesOnBadQualityClientTagItems += 1
                                                        colSourceTagReturnValuesOnBadQuality.Add(LoopTag.Value.TagForSourceOnBadQuality)
                                                        colSourceTagReturnValuesOnBadQualityTagNames.Add(LoopTag.Name)
                                                        colSourceTagReturnValuesOnBadQualityTagReferencePaths.Add(LoopTag.ReferencePath)
                                                        colSourceTagReturnValuesOnBadQualityTagRowNames.Add("Value")
                                                    End If
                                                    'alarm limits
                                                    'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                    If LoopTag.IsHighHighAlarmLimit Then
                                                        ' The common time is set before any subscription for
                                                        ' the limit is collected.
                                                        LoopTag.HighHighAlarmLimit.SetCommonTime(CurrentTime)
                                                        ' OPC-sourced HighHighAlarmLimit: for Pump1 under
                                                        ' Plant reading item X, X goes into colOPCItems with
                                                        ' row "HighHighAlarmLimit" at the same index as
                                                        ' "Pump1" and "Plant".
                                                        If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And Not LoopTag.HighHighAlarmLimit.OPCItem = "" And LoopTag.HighHighAlarmLimit.EnableOPCComm Then
                                                            'we can get nVQT valuebut we need to stop runtime since it may have a value when starting
                                                            NumberOfOPCItems += 1
                                                            colOPCItems.Add(LoopTag.HighHighAlarmLimit.OPCItem)
                                                            colOPCAccessPaths.Add(LoopTag.HighHighAlarmLimit.OPCAccessPath)
                                                            colOPCItemTagNames.Add(LoopTag.Name)
                                                            colOPCItemReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.HighHighAlarmLimit.ParameterSourceIsDriverInterface And Not LoopTag.HighHighAlarmLimit.DriverInterface = "" And LoopTag.HighHighAlarmLimit.EnableDriverInterfaceComm AndAlso (Not LoopTag.HighHighAlarmLimit.DriverInterfaceEnableDeviceRead Or LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX) Then
                                                            'we ccan get nVQT value for TagValue but must stop runtime since it may have a value when starting
                                                            NumberOfDriverInterfaceItems += 1
                                                            ' Driver interface HighHighAlarmLimit uses the same
                                                            ' on-demand read rule as Value but has no GPIO
                                                            ' alternative and needs a non-empty DriverInterface
                                                            ' name.
                                                            colDriverInterfaceTagsNames.Add(LoopTag.Name)
                                                            colDriverInterfaceReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And Not LoopTag.HighHighAlarmLimit.TagClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfclientTagItems += 1
                                                            ' HighHighAlarmLimit sourced from another tag joins
                                                            ' the same Tag client group as Value, told apart
                                                            ' only by its row name.
                                                            colOPCItemsTagClientItems.Add(LoopTag.HighHighAlarmLimit.TagClientItem)
                                                            colOPCItemsTagClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsTagClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsTagClientRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And Not LoopTag.HighHighAlarmLimit.UDPClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfUDPclientTagItems += 1
                                                            ' UDP-sourced HighHighAlarmLimit goes into the UDP
                                                            ' group with row "HighHighAlarmLimit".
                                                            colOPCItemsUDPClientItems.Add(LoopTag.HighHighAlarmLimit.UDPClientItem)
                                                            colOPCItemsUDPClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsUDPClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsUDPClientRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then 'add only source tags since the dependants don't have a value that is tracked
                                                            ' Calc-sourced HighHighAlarmLimit adds one calc
                                                            ' entry per source tag, each with row
                                                            ' "HighHighAlarmLimit".
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.HighHighAlarmLimit.GetCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            ' GetLength(0) of an empty array is 0, so a calc
                                                            ' with no sources adds nothing.
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    'we ccan add calc tag for nVQT value for calc since it's calculate only and doesn't need to stop runtime this happens below
                                                                    NumberOfCalcClientTagItems += 1
                                                                    colOPCItemsCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colOPCItemsCalcTagTagNames.Add(LoopTag.Name)
                                                                    colOPCItemsCalcTagTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colOPCItemsCalcTagTagRowNames.Add("HighHighAlarmLimit")

                                                                Next
                                                            End If
                                                        End If
                                                        'active calc tags
                                                        If LoopTag.HighHighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or LoopTag.HighHighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or LoopTag.HighHighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            ' Append, Overwrite and Preset modes subscribe a
                                                            ' single SetAlarmTextTag; these are counted in the
                                                            ' alarm text group, not in the calc group.
                                                            NumberOfCalcSetAlarmTextClientTagItems += 1
                                                            colSetAlarmTextTags.Add(LoopTag.HighHighAlarmLimit.SetAlarmTextTag)
                                                            colSetAlarmTextTagNames.Add(LoopTag.Name)
                                                            colSetAlarmTextReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSetAlarmTextRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        ' Calculation mode instead subscribes every source
                                                        ' of the alarm text calculation from
                                                        ' GetSetAlarmTextCalcSourceTags.
                                                        If LoopTag.HighHighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.HighHighAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    ' Each alarm text calc source adds one entry; two
                                                                    ' sources add two entries for this tag's
                                                                    ' HighHighAlarmLimit.
                                                                    NumberOfSUMSetAlarmTextCalcClientTagItems += 1
                                                                    colSUMSetAlarmTextCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colSUMSetAlarmTextCalcTagNames.Add(LoopTag.Name)
                                                                    colSUMSetAlarmTextCalcReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colSUMSetAlarmTextCalcRowNames.Add("HighHighAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        'can't be master since it has no value and it has no time
                                                        'alarm enable tag
                                                        If LoopTag.HighHighAlarmLimit.AlarmEnableWithTag Then
                                                            ' An alarm enable tag is subscribed whenever
                                                            ' AlarmEnableWithTag is set; there is no empty-name
                                                            ' check here.
                                                            NumberOfIsAlarmEnableByTagClientTagItems += 1
                                                            colIsAlarmEnableByTags.Add(LoopTag.HighHighAlarmLimit.AlarmEnableTag)
                                                            colIsAlarmEnableByTagNames.Add(LoopTag.Name)
                                                            colIsAlarmEnableByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colIsAlarmEnableByTagRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        'reset on and count
                                                        If LoopTag.HighHighAlarmLimit.ResetTimeOnAndCount Then
                                                            ' Time-on and count reset tag for the
                                                            ' HighHighAlarmLimit, row "HighHighAlarmLimit".
                                                            NumberOfResetTimeOnAndCountClientTagItems += 1
                                                            colResetTimeOnAndCountTags.Add(LoopTag.HighHighAlarmLimit.ResetTimeOnAndCountTag)
                                                            colResetTimeOnAndCountTagNames.Add(LoopTag.Name)
                                                            colResetTimeOnAndCountReferencePaths.Add(LoopTag.ReferencePath)
                                                            colResetTimeOnAndCountRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        'calc create tables using tag values
                                                        If LoopTag.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Database Then
                                                            ' Database-sourced HighHighAlarmLimit can take table
                                                            ' name, where and order by from tags, each under its
                                                            ' own flag and non-empty check.
                                                            If LoopTag.HighHighAlarmLimit.UseTagValueForTableName Then
                                                                If LoopTag.HighHighAlarmLimit.TagForTableName <> "" Then
                                                                    NumberOfDatabaseTableClientTagItems += 1
                                                                    colDatabaseTableTags.Add(LoopTag.HighHighAlarmLimit.TagForTableName)
                                                                    colDatabaseTableTagNames.Add(LoopTag.Name)
                                                                    colDatabaseTableTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseTableTagRowNames.Add("HighHighAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Where string tag for a database-sourced
                                                            ' HighHighAlarmLimit.
                                                            If LoopTag.HighHighAlarmLimit.UseTagValueForWhereString Then
                                                                If LoopTag.HighHighAlarmLimit.TagForWhereString <> "" Then
                                                                    NumberOfDatabaseWhereClientTagItems += 1
                                                                    colDatabaseWhereTags.Add(LoopTag.HighHighAlarmLimit.TagForWhereString)
                                                                    colDatabaseWhereTagNames.Add(LoopTag.Name)
                                                                    colDatabaseWhereTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseWhereTagRowNames.Add("HighHighAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Order by tag for a database-sourced
                                                            ' HighHighAlarmLimit.
                                                            If LoopTag.HighHighAlarmLimit.UseTagValueForOrderByString Then
                                                                If LoopTag.HighHighAlarmLimit.TagForOrderByString <> "" Then
                                                                    NumberOfDatabaseOrderByClientTagItems += 1
                                                                    colDatabaseOrderByTags.Add(LoopTag.HighHighAlarmLimit.TagForOrderByString)
                                                                    colDatabaseOrderByTagNames.Add(LoopTag.Name)
                                                                    colDatabaseOrderByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseOrderByTagRowNames.Add("HighHighAlarmLimit")
                                                                End If

                                                            End If

                                                        End If
                                                        ' Communication enable tags for the
                                                        ' HighHighAlarmLimit, OPC and driver interface in
                                                        ' separate groups.
                                                        If LoopTag.HighHighAlarmLimit.OPCEnableComm And Not LoopTag.HighHighAlarmLimit.OPCEnableCommTag = "" Then
                                                            NumberOfOPCEnableCommClientTagItems += 1
                                                            colOPCEnableComms.Add(LoopTag.HighHighAlarmLimit.OPCEnableCommTag)
                                                            colOPCEnableCommNames.Add(LoopTag.Name)
                                                            colOPCEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCEnableCommRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        If LoopTag.HighHighAlarmLimit.DriverInterfaceEnableComm And Not LoopTag.HighHighAlarmLimit.DriverInterfaceEnableCommTag = "" Then
                                                            NumberOfDriverInterfaceEnableCommClientTagItems += 1
                                                            colDriverInterfaceEnableComms.Add(LoopTag.HighHighAlarmLimit.DriverInterfaceEnableCommTag)
                                                            colDriverInterfaceEnableCommNames.Add(LoopTag.Name)
                                                            colDriverInterfaceEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceEnableCommRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        ' Device read triggers for the HighHighAlarmLimit,
                                                        ' OPC-style then driver interface.
                                                        If LoopTag.HighHighAlarmLimit.EnableDeviceRead And Not LoopTag.HighHighAlarmLimit.DeviceReadTag = "" Then
                                                            NumberOfExecuteDeviceReadClientTagItems += 1
                                                            colExecuteDeviceReads.Add(LoopTag.HighHighAlarmLimit.DeviceReadTag)
                                                            colExecuteDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDeviceReadRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        If LoopTag.HighHighAlarmLimit.DriverInterfaceEnableDeviceRead And Not LoopTag.HighHighAlarmLimit.DriverInterfaceDeviceReadTag = "" Then
                                                            NumberOfExecuteDriverInterfaceDeviceReadClientTagItems += 1
                                                            colExecuteDriverInterfaceDeviceReads.Add(LoopTag.HighHighAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            colExecuteDriverInterfaceDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDriverInterfaceDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDriverInterfaceDeviceReadRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                        ' Bad-quality replacement tag for the
                                                        ' HighHighAlarmLimit in SetToTagValue mode.
                                                        If LoopTag.HighHighAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And Not LoopTag.HighHighAlarmLimit.TagForSourceOnBadQuality = "" Then
                                                            NumberOfSourceTagReturnValuesOnBadQualityClientTagItems += 1
                                                            colSourceTagReturnValuesOnBadQuality.Add(LoopTag.HighHighAlarmLimit.TagForSourceOnBadQuality)
                                                            colSourceTagReturnValuesOnBadQualityTagNames.Add(LoopTag.Name)
                                                            colSourceTagReturnValuesOnBadQualityTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSourceTagReturnValuesOnBadQualityTagRowNames.Add("HighHighAlarmLimit")
                                                        End If
                                                    End If
                                                    ' HighAlarmLimit block: same checks and row
                                                    ' "HighAlarmLimit"; each limit's block is
                                                    ' independent, so a tag with both High and HighHigh
                                                    ' on OPC adds two OPC entries.
                                                    If LoopTag.IsHighAlarmLimit Then
                                                        ' The High limit shares the same CurrentTime as
                                                        ' Value and the other limits.
                                                        LoopTag.HighAlarmLimit.SetCommonTime(CurrentTime)
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And Not LoopTag.HighAlarmLimit.OPCItem = "" And LoopTag.HighAlarmLimit.EnableOPCComm Then
                                                            'we ccan get nVQT valuebut we need to stop runtime since it may have a value when starting
                                                            NumberOfOPCItems += 1
                                                            ' OPC item for the HighAlarmLimit, stored with row
                                                            ' "HighAlarmLimit".
                                                            colOPCItems.Add(LoopTag.HighAlarmLimit.OPCItem)
                                                            colOPCAccessPaths.Add(LoopTag.HighAlarmLimit.OPCAccessPath)
                                                            colOPCItemTagNames.Add(LoopTag.Name)
                                                            colOPCItemReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.HighAlarmLimit.ParameterSourceIsDriverInterface And Not LoopTag.HighAlarmLimit.DriverInterface = "" And LoopTag.HighAlarmLimit.EnableDriverInterfaceComm AndAlso (Not LoopTag.HighAlarmLimit.DriverInterfaceEnableDeviceRead Or LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX) Then
                                                            'we ccan get nVQT value for TagValue but must stop runtime since it may have a value when starting
                                                            NumberOfDriverInterfaceItems += 1
                                                            ' Driver interface HighAlarmLimit entry; the
                                                            ' interface is resolved later from the tag, name,
                                                            ' path and row alone.
                                                            colDriverInterfaceTagsNames.Add(LoopTag.Name)
                                                            colDriverInterfaceReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And Not LoopTag.HighAlarmLimit.TagClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfclientTagItems += 1
                                                            ' Tag-sourced HighAlarmLimit, row "HighAlarmLimit".
                                                            colOPCItemsTagClientItems.Add(LoopTag.HighAlarmLimit.TagClientItem)
                                                            colOPCItemsTagClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsTagClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsTagClientRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And Not LoopTag.HighAlarmLimit.UDPClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfUDPclientTagItems += 1
                                                            ' UDP-sourced HighAlarmLimit, row "HighAlarmLimit".
                                                            colOPCItemsUDPClientItems.Add(LoopTag.HighAlarmLimit.UDPClientItem)
                                                            colOPCItemsUDPClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsUDPClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsUDPClientRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then 'add only source tags since the dependants don't have a value that is tracked
                                                            ' Calc-sourced HighAlarmLimit expands to one entry
                                                            ' per source tag.
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.HighAlarmLimit.GetCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    'we ccan add calc tag for nVQT value for calc since it's calculate only and doesn't need to stop runtime this happens below
                                                                    NumberOfCalcClientTagItems += 1
                                                                    colOPCItemsCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colOPCItemsCalcTagTagNames.Add(LoopTag.Name)
                                                                    colOPCItemsCalcTagTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colOPCItemsCalcTagTagRowNames.Add("HighAlarmLimit")

                                                                Next
                                                            End If
                                                        End If
                                                        'active calc tags
                                                        If LoopTag.HighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or LoopTag.HighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or LoopTag.HighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            ' Single alarm text tag for the HighAlarmLimit in
                                                            ' Append, Overwrite or Preset mode.
                                                            NumberOfCalcSetAlarmTextClientTagItems += 1
                                                            colSetAlarmTextTags.Add(LoopTag.HighAlarmLimit.SetAlarmTextTag)
                                                            colSetAlarmTextTagNames.Add(LoopTag.Name)
                                                            colSetAlarmTextReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSetAlarmTextRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        ' Alarm text calculation sources for the
                                                        ' HighAlarmLimit.
                                                        If LoopTag.HighAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.HighAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    NumberOfSUMSetAlarmTextCalcClientTagItems += 1
                                                                    colSUMSetAlarmTextCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colSUMSetAlarmTextCalcTagNames.Add(LoopTag.Name)
                                                                    colSUMSetAlarmTextCalcReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colSUMSetAlarmTextCalcRowNames.Add("HighAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        'can't be master since it has no value and it has no time
                                                        'alarm enable tag
                                                        If LoopTag.HighAlarmLimit.AlarmEnableWithTag Then
                                                            ' Alarm enable tag for the HighAlarmLimit.
                                                            NumberOfIsAlarmEnableByTagClientTagItems += 1
                                                            colIsAlarmEnableByTags.Add(LoopTag.HighAlarmLimit.AlarmEnableTag)
                                                            colIsAlarmEnableByTagNames.Add(LoopTag.Name)
                                                            colIsAlarmEnableByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colIsAlarmEnableByTagRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        'reset on and count
                                                        If LoopTag.HighAlarmLimit.ResetTimeOnAndCount Then
                                                            ' Time-on and count reset tag for the
                                                            ' HighAlarmLimit.
                                                            NumberOfResetTimeOnAndCountClientTagItems += 1
                                                            colResetTimeOnAndCountTags.Add(LoopTag.HighAlarmLimit.ResetTimeOnAndCountTag)
                                                            colResetTimeOnAndCountTagNames.Add(LoopTag.Name)
                                                            colResetTimeOnAndCountReferencePaths.Add(LoopTag.ReferencePath)
                                                            colResetTimeOnAndCountRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        'calc create tables using tag values
                                                        If LoopTag.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Database Then
                                                            ' Database table name tag for a database-sourced
                                                            ' HighAlarmLimit.
                                                            If LoopTag.HighAlarmLimit.UseTagValueForTableName Then
                                                                If LoopTag.HighAlarmLimit.TagForTableName <> "" Then
                                                                    NumberOfDatabaseTableClientTagItems += 1
                                                                    colDatabaseTableTags.Add(LoopTag.HighAlarmLimit.TagForTableName)
                                                                    colDatabaseTableTagNames.Add(LoopTag.Name)
                                                                    colDatabaseTableTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseTableTagRowNames.Add("HighAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database where string tag for the HighAlarmLimit.
                                                            If LoopTag.HighAlarmLimit.UseTagValueForWhereString Then
                                                                If LoopTag.HighAlarmLimit.TagForWhereString <> "" Then
                                                                    NumberOfDatabaseWhereClientTagItems += 1
                                                                    colDatabaseWhereTags.Add(LoopTag.HighAlarmLimit.TagForWhereString)
                                                                    colDatabaseWhereTagNames.Add(LoopTag.Name)
                                                                    colDatabaseWhereTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseWhereTagRowNames.Add("HighAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database order by tag for the HighAlarmLimit.
                                                            If LoopTag.HighAlarmLimit.UseTagValueForOrderByString Then
                                                                If LoopTag.HighAlarmLimit.TagForOrderByString <> "" Then
                                                                    NumberOfDatabaseOrderByClientTagItems += 1
                                                                    colDatabaseOrderByTags.Add(LoopTag.HighAlarmLimit.TagForOrderByString)
                                                                    colDatabaseOrderByTagNames.Add(LoopTag.Name)
                                                                    colDatabaseOrderByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseOrderByTagRowNames.Add("HighAlarmLimit")
                                                                End If

                                                            End If

                                                        End If
                                                        ' OPC communication enable tag for the
                                                        ' HighAlarmLimit.
                                                        If LoopTag.HighAlarmLimit.OPCEnableComm And Not LoopTag.HighAlarmLimit.OPCEnableCommTag = "" Then
                                                            NumberOfOPCEnableCommClientTagItems += 1
                                                            colOPCEnableComms.Add(LoopTag.HighAlarmLimit.OPCEnableCommTag)
                                                            colOPCEnableCommNames.Add(LoopTag.Name)
                                                            colOPCEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCEnableCommRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        ' Driver interface communication enable tag for the
                                                        ' HighAlarmLimit.
                                                        If LoopTag.HighAlarmLimit.DriverInterfaceEnableComm And Not LoopTag.HighAlarmLimit.DriverInterfaceEnableCommTag = "" Then
                                                            NumberOfDriverInterfaceEnableCommClientTagItems += 1
                                                            colDriverInterfaceEnableComms.Add(LoopTag.HighAlarmLimit.DriverInterfaceEnableCommTag)
                                                            colDriverInterfaceEnableCommNames.Add(LoopTag.Name)
                                                            colDriverInterfaceEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceEnableCommRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        ' OPC-style device read trigger for the
                                                        ' HighAlarmLimit.
                                                        If LoopTag.HighAlarmLimit.EnableDeviceRead And Not LoopTag.HighAlarmLimit.DeviceReadTag = "" Then
                                                            NumberOfExecuteDeviceReadClientTagItems += 1
                                                            colExecuteDeviceReads.Add(LoopTag.HighAlarmLimit.DeviceReadTag)
                                                            colExecuteDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDeviceReadRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        ' Driver interface device read trigger for the
                                                        ' HighAlarmLimit.
                                                        If LoopTag.HighAlarmLimit.DriverInterfaceEnableDeviceRead And Not LoopTag.HighAlarmLimit.DriverInterfaceDeviceReadTag = "" Then
                                                            NumberOfExecuteDriverInterfaceDeviceReadClientTagItems += 1
                                                            colExecuteDriverInterfaceDeviceReads.Add(LoopTag.HighAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            colExecuteDriverInterfaceDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDriverInterfaceDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDriverInterfaceDeviceReadRowNames.Add("HighAlarmLimit")
                                                        End If
                                                        ' Bad-quality replacement tag for the
                                                        ' HighAlarmLimit.
                                                        If LoopTag.HighAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And Not LoopTag.HighAlarmLimit.TagForSourceOnBadQuality = "" Then
                                                            NumberOfSourceTagReturnValuesOnBadQualityClientTagItems += 1
                                                            colSourceTagReturnValuesOnBadQuality.Add(LoopTag.HighAlarmLimit.TagForSourceOnBadQuality)
                                                            colSourceTagReturnValuesOnBadQualityTagNames.Add(LoopTag.Name)
                                                            colSourceTagReturnValuesOnBadQualityTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSourceTagReturnValuesOnBadQualityTagRowNames.Add("HighAlarmLimit")
                                                        End If
                                                    End If
                                                    ' LowAlarmLimit block, row "LowAlarmLimit", with the
                                                    ' same checks as the high limits.
                                                    If LoopTag.IsLowAlarmLimit Then
                                                        ' Common start time for the LowAlarmLimit.
                                                        LoopTag.LowAlarmLimit.SetCommonTime(CurrentTime)
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And Not LoopTag.LowAlarmLimit.OPCItem = "" And LoopTag.LowAlarmLimit.EnableOPCComm Then
                                                            'we ccan get nVQT valuebut we need to stop runtime since it may have a value when starting
                                                            NumberOfOPCItems += 1
                                                            ' OPC item for the LowAlarmLimit; no trend or alarm
                                                            ' flags are required, only the item and
                                                            ' EnableOPCComm.
                                                            colOPCItems.Add(LoopTag.LowAlarmLimit.OPCItem)
                                                            colOPCAccessPaths.Add(LoopTag.LowAlarmLimit.OPCAccessPath)
                                                            colOPCItemTagNames.Add(LoopTag.Name)
                                                            colOPCItemReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.LowAlarmLimit.ParameterSourceIsDriverInterface And Not LoopTag.LowAlarmLimit.DriverInterface = "" And LoopTag.LowAlarmLimit.EnableDriverInterfaceComm AndAlso (Not LoopTag.LowAlarmLimit.DriverInterfaceEnableDeviceRead Or LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX) Then
                                                            'we ccan get nVQT value for TagValue but must stop runtime since it may have a value when starting
                                                            NumberOfDriverInterfaceItems += 1
                                                            ' Driver interface LowAlarmLimit entry under the
                                                            ' on-demand read rule.
                                                            colDriverInterfaceTagsNames.Add(LoopTag.Name)
                                                            colDriverInterfaceReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And Not LoopTag.LowAlarmLimit.TagClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfclientTagItems += 1
                                                            ' Tag-sourced LowAlarmLimit.
                                                            colOPCItemsTagClientItems.Add(LoopTag.LowAlarmLimit.TagClientItem)
                                                            colOPCItemsTagClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsTagClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsTagClientRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And Not LoopTag.LowAlarmLimit.UDPClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfUDPclientTagItems += 1
                                                            ' UDP-sourced LowAlarmLimit.
                                                            colOPCItemsUDPClientItems.Add(LoopTag.LowAlarmLimit.UDPClientItem)
                                                            colOPCItemsUDPClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsUDPClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsUDPClientRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then 'add only source tags since the dependants don't have a value that is tracked
                                                            ' Calc-sourced LowAlarmLimit expanded per source
                                                            ' tag.
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.LowAlarmLimit.GetCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    'we ccan add calc tag for nVQT value for calc since it's calculate only and doesn't need to stop runtime this happens below
                                                                    NumberOfCalcClientTagItems += 1
                                                                    colOPCItemsCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colOPCItemsCalcTagTagNames.Add(LoopTag.Name)
                                                                    colOPCItemsCalcTagTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colOPCItemsCalcTagTagRowNames.Add("LowAlarmLimit")

                                                                Next
                                                            End If
                                                        End If
                                                        'active calc tags
                                                        If LoopTag.LowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or LoopTag.LowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or LoopTag.LowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            ' Single alarm text tag for the LowAlarmLimit.
                                                            NumberOfCalcSetAlarmTextClientTagItems += 1
                                                            colSetAlarmTextTags.Add(LoopTag.LowAlarmLimit.SetAlarmTextTag)
                                                            colSetAlarmTextTagNames.Add(LoopTag.Name)
                                                            colSetAlarmTextReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSetAlarmTextRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        ' Alarm text calculation sources for the
                                                        ' LowAlarmLimit.
                                                        If LoopTag.LowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.LowAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    NumberOfSUMSetAlarmTextCalcClientTagItems += 1
                                                                    colSUMSetAlarmTextCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colSUMSetAlarmTextCalcTagNames.Add(LoopTag.Name)
                                                                    colSUMSetAlarmTextCalcReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colSUMSetAlarmTextCalcRowNames.Add("LowAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        'can't be master since it has no value and it has no time
                                                        'alarm enable tag
                                                        If LoopTag.LowAlarmLimit.AlarmEnableWithTag Then
                                                            ' Alarm enable tag for the LowAlarmLimit.
                                                            NumberOfIsAlarmEnableByTagClientTagItems += 1
                                                            colIsAlarmEnableByTags.Add(LoopTag.LowAlarmLimit.AlarmEnableTag)
                                                            colIsAlarmEnableByTagNames.Add(LoopTag.Name)
                                                            colIsAlarmEnableByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colIsAlarmEnableByTagRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        'reset on and count
                                                        If LoopTag.LowAlarmLimit.ResetTimeOnAndCount Then
                                                            ' Time-on and count reset tag for the LowAlarmLimit.
                                                            NumberOfResetTimeOnAndCountClientTagItems += 1
                                                            colResetTimeOnAndCountTags.Add(LoopTag.LowAlarmLimit.ResetTimeOnAndCountTag)
                                                            colResetTimeOnAndCountTagNames.Add(LoopTag.Name)
                                                            colResetTimeOnAndCountReferencePaths.Add(LoopTag.ReferencePath)
                                                            colResetTimeOnAndCountRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        'calc create tables using tag values
                                                        If LoopTag.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Database Then
                                                            ' Database table name tag for the LowAlarmLimit.
                                                            If LoopTag.LowAlarmLimit.UseTagValueForTableName Then
                                                                If LoopTag.LowAlarmLimit.TagForTableName <> "" Then
                                                                    NumberOfDatabaseTableClientTagItems += 1
                                                                    colDatabaseTableTags.Add(LoopTag.LowAlarmLimit.TagForTableName)
                                                                    colDatabaseTableTagNames.Add(LoopTag.Name)
                                                                    colDatabaseTableTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseTableTagRowNames.Add("LowAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database where string tag for the LowAlarmLimit.
                                                            If LoopTag.LowAlarmLimit.UseTagValueForWhereString Then
                                                                If LoopTag.LowAlarmLimit.TagForWhereString <> "" Then
                                                                    NumberOfDatabaseWhereClientTagItems += 1
                                                                    colDatabaseWhereTags.Add(LoopTag.LowAlarmLimit.TagForWhereString)
                                                                    colDatabaseWhereTagNames.Add(LoopTag.Name)
                                                                    colDatabaseWhereTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseWhereTagRowNames.Add("LowAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database order by tag for the LowAlarmLimit.
                                                            If LoopTag.LowAlarmLimit.UseTagValueForOrderByString Then
                                                                If LoopTag.LowAlarmLimit.TagForOrderByString <> "" Then
                                                                    NumberOfDatabaseOrderByClientTagItems += 1
                                                                    colDatabaseOrderByTags.Add(LoopTag.LowAlarmLimit.TagForOrderByString)
                                                                    colDatabaseOrderByTagNames.Add(LoopTag.Name)
                                                                    colDatabaseOrderByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseOrderByTagRowNames.Add("LowAlarmLimit")
                                                                End If

                                                            End If

                                                        End If
                                                        ' OPC communication enable tag for the
                                                        ' LowAlarmLimit.
                                                        If LoopTag.LowAlarmLimit.OPCEnableComm And Not LoopTag.LowAlarmLimit.OPCEnableCommTag = "" Then
                                                            NumberOfOPCEnableCommClientTagItems += 1
                                                            colOPCEnableComms.Add(LoopTag.LowAlarmLimit.OPCEnableCommTag)
                                                            colOPCEnableCommNames.Add(LoopTag.Name)
                                                            colOPCEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCEnableCommRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        ' Driver interface communication enable tag for the
                                                        ' LowAlarmLimit.
                                                        If LoopTag.LowAlarmLimit.DriverInterfaceEnableComm And Not LoopTag.LowAlarmLimit.DriverInterfaceEnableCommTag = "" Then
                                                            NumberOfDriverInterfaceEnableCommClientTagItems += 1
                                                            colDriverInterfaceEnableComms.Add(LoopTag.LowAlarmLimit.DriverInterfaceEnableCommTag)
                                                            colDriverInterfaceEnableCommNames.Add(LoopTag.Name)
                                                            colDriverInterfaceEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceEnableCommRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        ' OPC-style device read trigger for the
                                                        ' LowAlarmLimit.
                                                        If LoopTag.LowAlarmLimit.EnableDeviceRead And Not LoopTag.LowAlarmLimit.DeviceReadTag = "" Then
                                                            NumberOfExecuteDeviceReadClientTagItems += 1
                                                            colExecuteDeviceReads.Add(LoopTag.LowAlarmLimit.DeviceReadTag)
                                                            colExecuteDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDeviceReadRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        ' Driver interface device read trigger for the
                                                        ' LowAlarmLimit.
                                                        If LoopTag.LowAlarmLimit.DriverInterfaceEnableDeviceRead And Not LoopTag.LowAlarmLimit.DriverInterfaceDeviceReadTag = "" Then
                                                            NumberOfExecuteDriverInterfaceDeviceReadClientTagItems += 1
                                                            colExecuteDriverInterfaceDeviceReads.Add(LoopTag.LowAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            colExecuteDriverInterfaceDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDriverInterfaceDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDriverInterfaceDeviceReadRowNames.Add("LowAlarmLimit")
                                                        End If
                                                        ' Bad-quality replacement tag for the LowAlarmLimit.
                                                        If LoopTag.LowAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And Not LoopTag.LowAlarmLimit.TagForSourceOnBadQuality = "" Then
                                                            NumberOfSourceTagReturnValuesOnBadQualityClientTagItems += 1
                                                            colSourceTagReturnValuesOnBadQuality.Add(LoopTag.LowAlarmLimit.TagForSourceOnBadQuality)
                                                            colSourceTagReturnValuesOnBadQualityTagNames.Add(LoopTag.Name)
                                                            colSourceTagReturnValuesOnBadQualityTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSourceTagReturnValuesOnBadQualityTagRowNames.Add("LowAlarmLimit")
                                                        End If
                                                    End If
                                                    ' LowLowAlarmLimit block, row "LowLowAlarmLimit".
                                                    If LoopTag.IsLowLowAlarmLimit Then
                                                        ' Common start time for the LowLowAlarmLimit.
                                                        LoopTag.LowLowAlarmLimit.SetCommonTime(CurrentTime)
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And Not LoopTag.LowLowAlarmLimit.OPCItem = "" And LoopTag.LowLowAlarmLimit.EnableOPCComm Then
                                                            'we ccan get nVQT valuebut we need to stop runtime since it may have a value when starting
                                                            NumberOfOPCItems += 1
                                                            ' OPC item for the LowLowAlarmLimit.
                                                            colOPCItems.Add(LoopTag.LowLowAlarmLimit.OPCItem)
                                                            colOPCAccessPaths.Add(LoopTag.LowLowAlarmLimit.OPCAccessPath)
                                                            colOPCItemTagNames.Add(LoopTag.Name)
                                                            colOPCItemReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.LowLowAlarmLimit.ParameterSourceIsDriverInterface And Not LoopTag.LowLowAlarmLimit.DriverInterface = "" And LoopTag.LowLowAlarmLimit.EnableDriverInterfaceComm AndAlso (Not LoopTag.LowLowAlarmLimit.DriverInterfaceEnableDeviceRead Or LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX) Then
                                                            'we ccan get nVQT value for TagValue but must stop runtime since it may have a value when starting
                                                            NumberOfDriverInterfaceItems += 1
                                                            ' Driver interface LowLowAlarmLimit entry.
                                                            colDriverInterfaceTagsNames.Add(LoopTag.Name)
                                                            colDriverInterfaceReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And Not LoopTag.LowLowAlarmLimit.TagClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfclientTagItems += 1
                                                            ' Tag-sourced LowLowAlarmLimit.
                                                            colOPCItemsTagClientItems.Add(LoopTag.LowLowAlarmLimit.TagClientItem)
                                                            colOPCItemsTagClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsTagClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsTagClientRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And Not LoopTag.LowLowAlarmLimit.UDPClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfUDPclientTagItems += 1
                                                            ' UDP-sourced LowLowAlarmLimit.
                                                            colOPCItemsUDPClientItems.Add(LoopTag.LowLowAlarmLimit.UDPClientItem)
                                                            colOPCItemsUDPClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsUDPClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsUDPClientRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then 'add only source tags since the dependants don't have a value that is tracked
                                                            ' Calc-sourced LowLowAlarmLimit expanded per source
                                                            ' tag.
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.LowLowAlarmLimit.GetCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    'we ccan add calc tag for nVQT value for calc since it's calculate only and doesn't need to stop runtime this happens below
                                                                    NumberOfCalcClientTagItems += 1
                                                                    colOPCItemsCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colOPCItemsCalcTagTagNames.Add(LoopTag.Name)
                                                                    colOPCItemsCalcTagTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colOPCItemsCalcTagTagRowNames.Add("LowLowAlarmLimit")

                                                                Next
                                                            End If
                                                        End If
                                                        'active calc tags
                                                        If LoopTag.LowLowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or LoopTag.LowLowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or LoopTag.LowLowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            ' Single alarm text tag for the LowLowAlarmLimit.
                                                            NumberOfCalcSetAlarmTextClientTagItems += 1
                                                            colSetAlarmTextTags.Add(LoopTag.LowLowAlarmLimit.SetAlarmTextTag)
                                                            colSetAlarmTextTagNames.Add(LoopTag.Name)
                                                            colSetAlarmTextReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSetAlarmTextRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        ' Alarm text calculation sources for the
                                                        ' LowLowAlarmLimit.
                                                        If LoopTag.LowLowAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.LowLowAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    NumberOfSUMSetAlarmTextCalcClientTagItems += 1
                                                                    colSUMSetAlarmTextCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colSUMSetAlarmTextCalcTagNames.Add(LoopTag.Name)
                                                                    colSUMSetAlarmTextCalcReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colSUMSetAlarmTextCalcRowNames.Add("LowLowAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        'can't be master since it has no value and it has no time
                                                        'alarm enable tag
                                                        If LoopTag.LowLowAlarmLimit.AlarmEnableWithTag Then
                                                            ' Alarm enable tag for the LowLowAlarmLimit.
                                                            NumberOfIsAlarmEnableByTagClientTagItems += 1
                                                            colIsAlarmEnableByTags.Add(LoopTag.LowLowAlarmLimit.AlarmEnableTag)
                                                            colIsAlarmEnableByTagNames.Add(LoopTag.Name)
                                                            colIsAlarmEnableByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colIsAlarmEnableByTagRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        'reset on and count
                                                        If LoopTag.LowLowAlarmLimit.ResetTimeOnAndCount Then
                                                            ' Time-on and count reset tag for the
                                                            ' LowLowAlarmLimit.
                                                            NumberOfResetTimeOnAndCountClientTagItems += 1
                                                            colResetTimeOnAndCountTags.Add(LoopTag.LowLowAlarmLimit.ResetTimeOnAndCountTag)
                                                            colResetTimeOnAndCountTagNames.Add(LoopTag.Name)
                                                            colResetTimeOnAndCountReferencePaths.Add(LoopTag.ReferencePath)
                                                            colResetTimeOnAndCountRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        'calc create tables using tag values
                                                        If LoopTag.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Database Then
                                                            ' Database table name tag for the LowLowAlarmLimit.
                                                            If LoopTag.LowLowAlarmLimit.UseTagValueForTableName Then
                                                                If LoopTag.LowLowAlarmLimit.TagForTableName <> "" Then
                                                                    NumberOfDatabaseTableClientTagItems += 1
                                                                    colDatabaseTableTags.Add(LoopTag.LowLowAlarmLimit.TagForTableName)
                                                                    colDatabaseTableTagNames.Add(LoopTag.Name)
                                                                    colDatabaseTableTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseTableTagRowNames.Add("LowLowAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database where string tag for the
                                                            ' LowLowAlarmLimit.
                                                            If LoopTag.LowLowAlarmLimit.UseTagValueForWhereString Then
                                                                If LoopTag.LowLowAlarmLimit.TagForWhereString <> "" Then
                                                                    NumberOfDatabaseWhereClientTagItems += 1
                                                                    colDatabaseWhereTags.Add(LoopTag.LowLowAlarmLimit.TagForWhereString)
                                                                    colDatabaseWhereTagNames.Add(LoopTag.Name)
                                                                    colDatabaseWhereTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseWhereTagRowNames.Add("LowLowAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database order by tag for the LowLowAlarmLimit.
                                                            If LoopTag.LowLowAlarmLimit.UseTagValueForOrderByString Then
                                                                If LoopTag.LowLowAlarmLimit.TagForOrderByString <> "" Then
                                                                    NumberOfDatabaseOrderByClientTagItems += 1
                                                                    colDatabaseOrderByTags.Add(LoopTag.LowLowAlarmLimit.TagForOrderByString)
                                                                    colDatabaseOrderByTagNames.Add(LoopTag.Name)
                                                                    colDatabaseOrderByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseOrderByTagRowNames.Add("LowLowAlarmLimit")
                                                                End If

                                                            End If

                                                        End If
                                                        ' OPC communication enable tag for the
                                                        ' LowLowAlarmLimit.
                                                        If LoopTag.LowLowAlarmLimit.OPCEnableComm And Not LoopTag.LowLowAlarmLimit.OPCEnableCommTag = "" Then
                                                            NumberOfOPCEnableCommClientTagItems += 1
                                                            colOPCEnableComms.Add(LoopTag.LowLowAlarmLimit.OPCEnableCommTag)
                                                            colOPCEnableCommNames.Add(LoopTag.Name)
                                                            colOPCEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCEnableCommRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        ' Driver interface communication enable tag for the
                                                        ' LowLowAlarmLimit.
                                                        If LoopTag.LowLowAlarmLimit.DriverInterfaceEnableComm And Not LoopTag.LowLowAlarmLimit.DriverInterfaceEnableCommTag = "" Then
                                                            NumberOfDriverInterfaceEnableCommClientTagItems += 1
                                                            colDriverInterfaceEnableComms.Add(LoopTag.LowLowAlarmLimit.DriverInterfaceEnableCommTag)
                                                            colDriverInterfaceEnableCommNames.Add(LoopTag.Name)
                                                            colDriverInterfaceEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceEnableCommRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        ' OPC-style device read trigger for the
                                                        ' LowLowAlarmLimit.
                                                        If LoopTag.LowLowAlarmLimit.EnableDeviceRead And Not LoopTag.LowLowAlarmLimit.DeviceReadTag = "" Then
                                                            NumberOfExecuteDeviceReadClientTagItems += 1
                                                            colExecuteDeviceReads.Add(LoopTag.LowLowAlarmLimit.DeviceReadTag)
                                                            colExecuteDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDeviceReadRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        ' Driver interface device read trigger for the
                                                        ' LowLowAlarmLimit.
                                                        If LoopTag.LowLowAlarmLimit.DriverInterfaceEnableDeviceRead And Not LoopTag.LowLowAlarmLimit.DriverInterfaceDeviceReadTag = "" Then
                                                            NumberOfExecuteDriverInterfaceDeviceReadClientTagItems += 1
                                                            colExecuteDriverInterfaceDeviceReads.Add(LoopTag.LowLowAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            colExecuteDriverInterfaceDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDriverInterfaceDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDriverInterfaceDeviceReadRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                        ' Bad-quality replacement tag for the
                                                        ' LowLowAlarmLimit.
                                                        If LoopTag.LowLowAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And Not LoopTag.LowLowAlarmLimit.TagForSourceOnBadQuality = "" Then
                                                            NumberOfSourceTagReturnValuesOnBadQualityClientTagItems += 1
                                                            colSourceTagReturnValuesOnBadQuality.Add(LoopTag.LowLowAlarmLimit.TagForSourceOnBadQuality)
                                                            colSourceTagReturnValuesOnBadQualityTagNames.Add(LoopTag.Name)
                                                            colSourceTagReturnValuesOnBadQualityTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSourceTagReturnValuesOnBadQualityTagRowNames.Add("LowLowAlarmLimit")
                                                        End If
                                                    End If
                                                    ' DigitalAlarmLimit block, row "DigitalAlarmLimit",
                                                    ' checked the same way as the numeric limits.
                                                    If LoopTag.IsDigitalAlarmLimit Then
                                                        ' Common start time for the DigitalAlarmLimit.
                                                        LoopTag.DigitalAlarmLimit.SetCommonTime(CurrentTime)
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And Not LoopTag.DigitalAlarmLimit.OPCItem = "" And LoopTag.DigitalAlarmLimit.EnableOPCComm Then
                                                            'we ccan get nVQT valuebut we need to stop runtime since it may have a value when starting
                                                            NumberOfOPCItems += 1
                                                            ' OPC item for the DigitalAlarmLimit.
                                                            colOPCItems.Add(LoopTag.DigitalAlarmLimit.OPCItem)
                                                            colOPCAccessPaths.Add(LoopTag.DigitalAlarmLimit.OPCAccessPath)
                                                            colOPCItemTagNames.Add(LoopTag.Name)
                                                            colOPCItemReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.DigitalAlarmLimit.ParameterSourceIsDriverInterface And Not LoopTag.DigitalAlarmLimit.DriverInterface = "" And LoopTag.DigitalAlarmLimit.EnableDriverInterfaceComm AndAlso (Not LoopTag.DigitalAlarmLimit.DriverInterfaceEnableDeviceRead Or LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX) Then
                                                            'we ccan get nVQT value for TagValue but must stop runtime since it may have a value when starting
                                                            NumberOfDriverInterfaceItems += 1
                                                            ' Driver interface DigitalAlarmLimit entry.
                                                            colDriverInterfaceTagsNames.Add(LoopTag.Name)
                                                            colDriverInterfaceReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And Not LoopTag.DigitalAlarmLimit.TagClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfclientTagItems += 1
                                                            ' Tag-sourced DigitalAlarmLimit.
                                                            colOPCItemsTagClientItems.Add(LoopTag.DigitalAlarmLimit.TagClientItem)
                                                            colOPCItemsTagClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsTagClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsTagClientRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And Not LoopTag.DigitalAlarmLimit.UDPClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfUDPclientTagItems += 1
                                                            ' UDP-sourced DigitalAlarmLimit.
                                                            colOPCItemsUDPClientItems.Add(LoopTag.DigitalAlarmLimit.UDPClientItem)
                                                            colOPCItemsUDPClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsUDPClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsUDPClientRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then 'add only source tags since the dependants don't have a value that is tracked
                                                            ' Calc-sourced DigitalAlarmLimit expanded per source
                                                            ' tag.
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.DigitalAlarmLimit.GetCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    'we ccan add calc tag for nVQT value for calc since it's calculate only and doesn't need to stop runtime this happens below
                                                                    NumberOfCalcClientTagItems += 1
                                                                    colOPCItemsCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colOPCItemsCalcTagTagNames.Add(LoopTag.Name)
                                                                    colOPCItemsCalcTagTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colOPCItemsCalcTagTagRowNames.Add("DigitalAlarmLimit")

                                                                Next
                                                            End If
                                                        End If
                                                        'active calc tags
                                                        If LoopTag.DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or LoopTag.DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or LoopTag.DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            ' Single alarm text tag for the DigitalAlarmLimit.
                                                            NumberOfCalcSetAlarmTextClientTagItems += 1
                                                            colSetAlarmTextTags.Add(LoopTag.DigitalAlarmLimit.SetAlarmTextTag)
                                                            colSetAlarmTextTagNames.Add(LoopTag.Name)
                                                            colSetAlarmTextReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSetAlarmTextRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        ' Alarm text calculation sources for the
                                                        ' DigitalAlarmLimit.
                                                        If LoopTag.DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.DigitalAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    NumberOfSUMSetAlarmTextCalcClientTagItems += 1
                                                                    colSUMSetAlarmTextCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colSUMSetAlarmTextCalcTagNames.Add(LoopTag.Name)
                                                                    colSUMSetAlarmTextCalcReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colSUMSetAlarmTextCalcRowNames.Add("DigitalAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        'can't be master since it has no value and it has no time
                                                        'alarm enable tag
                                                        If LoopTag.DigitalAlarmLimit.AlarmEnableWithTag Then
                                                            ' Alarm enable tag for the DigitalAlarmLimit.
                                                            NumberOfIsAlarmEnableByTagClientTagItems += 1
                                                            colIsAlarmEnableByTags.Add(LoopTag.DigitalAlarmLimit.AlarmEnableTag)
                                                            colIsAlarmEnableByTagNames.Add(LoopTag.Name)
                                                            colIsAlarmEnableByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colIsAlarmEnableByTagRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        'reset on and count
                                                        If LoopTag.DigitalAlarmLimit.ResetTimeOnAndCount Then
                                                            ' Time-on and count reset tag for the
                                                            ' DigitalAlarmLimit.
                                                            NumberOfResetTimeOnAndCountClientTagItems += 1
                                                            colResetTimeOnAndCountTags.Add(LoopTag.DigitalAlarmLimit.ResetTimeOnAndCountTag)
                                                            colResetTimeOnAndCountTagNames.Add(LoopTag.Name)
                                                            colResetTimeOnAndCountReferencePaths.Add(LoopTag.ReferencePath)
                                                            colResetTimeOnAndCountRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        'calc create tables using tag values
                                                        If LoopTag.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Database Then
                                                            ' Database table name tag for the DigitalAlarmLimit.
                                                            If LoopTag.DigitalAlarmLimit.UseTagValueForTableName Then
                                                                If LoopTag.DigitalAlarmLimit.TagForTableName <> "" Then
                                                                    NumberOfDatabaseTableClientTagItems += 1
                                                                    colDatabaseTableTags.Add(LoopTag.DigitalAlarmLimit.TagForTableName)
                                                                    colDatabaseTableTagNames.Add(LoopTag.Name)
                                                                    colDatabaseTableTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseTableTagRowNames.Add("DigitalAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database where string tag for the
                                                            ' DigitalAlarmLimit.
                                                            If LoopTag.DigitalAlarmLimit.UseTagValueForWhereString Then
                                                                If LoopTag.DigitalAlarmLimit.TagForWhereString <> "" Then
                                                                    NumberOfDatabaseWhereClientTagItems += 1
                                                                    colDatabaseWhereTags.Add(LoopTag.DigitalAlarmLimit.TagForWhereString)
                                                                    colDatabaseWhereTagNames.Add(LoopTag.Name)
                                                                    colDatabaseWhereTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseWhereTagRowNames.Add("DigitalAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database order by tag for the DigitalAlarmLimit.
                                                            If LoopTag.DigitalAlarmLimit.UseTagValueForOrderByString Then
                                                                If LoopTag.DigitalAlarmLimit.TagForOrderByString <> "" Then
                                                                    NumberOfDatabaseOrderByClientTagItems += 1
                                                                    colDatabaseOrderByTags.Add(LoopTag.DigitalAlarmLimit.TagForOrderByString)
                                                                    colDatabaseOrderByTagNames.Add(LoopTag.Name)
                                                                    colDatabaseOrderByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseOrderByTagRowNames.Add("DigitalAlarmLimit")
                                                                End If

                                                            End If

                                                        End If
                                                        ' OPC communication enable tag for the
                                                        ' DigitalAlarmLimit.
                                                        If LoopTag.DigitalAlarmLimit.OPCEnableComm And Not LoopTag.DigitalAlarmLimit.OPCEnableCommTag = "" Then
                                                            NumberOfOPCEnableCommClientTagItems += 1
                                                            colOPCEnableComms.Add(LoopTag.DigitalAlarmLimit.OPCEnableCommTag)
                                                            colOPCEnableCommNames.Add(LoopTag.Name)
                                                            colOPCEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCEnableCommRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        ' Driver interface communication enable tag for the
                                                        ' DigitalAlarmLimit.
                                                        If LoopTag.DigitalAlarmLimit.DriverInterfaceEnableComm And Not LoopTag.DigitalAlarmLimit.DriverInterfaceEnableCommTag = "" Then
                                                            NumberOfDriverInterfaceEnableCommClientTagItems += 1
                                                            colDriverInterfaceEnableComms.Add(LoopTag.DigitalAlarmLimit.DriverInterfaceEnableCommTag)
                                                            colDriverInterfaceEnableCommNames.Add(LoopTag.Name)
                                                            colDriverInterfaceEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceEnableCommRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        ' OPC-style device read trigger for the
                                                        ' DigitalAlarmLimit.
                                                        If LoopTag.DigitalAlarmLimit.EnableDeviceRead And Not LoopTag.DigitalAlarmLimit.DeviceReadTag = "" Then
                                                            NumberOfExecuteDeviceReadClientTagItems += 1
                                                            colExecuteDeviceReads.Add(LoopTag.DigitalAlarmLimit.DeviceReadTag)
                                                            colExecuteDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDeviceReadRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        ' Driver interface device read trigger for the
                                                        ' DigitalAlarmLimit.
                                                        If LoopTag.DigitalAlarmLimit.DriverInterfaceEnableDeviceRead And Not LoopTag.DigitalAlarmLimit.DriverInterfaceDeviceReadTag = "" Then
                                                            NumberOfExecuteDriverInterfaceDeviceReadClientTagItems += 1
                                                            colExecuteDriverInterfaceDeviceReads.Add(LoopTag.DigitalAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            colExecuteDriverInterfaceDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDriverInterfaceDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDriverInterfaceDeviceReadRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                        ' Bad-quality replacement tag for the
                                                        ' DigitalAlarmLimit.
                                                        If LoopTag.DigitalAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And Not LoopTag.DigitalAlarmLimit.TagForSourceOnBadQuality = "" Then
                                                            NumberOfSourceTagReturnValuesOnBadQualityClientTagItems += 1
                                                            colSourceTagReturnValuesOnBadQuality.Add(LoopTag.DigitalAlarmLimit.TagForSourceOnBadQuality)
                                                            colSourceTagReturnValuesOnBadQualityTagNames.Add(LoopTag.Name)
                                                            colSourceTagReturnValuesOnBadQualityTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSourceTagReturnValuesOnBadQualityTagRowNames.Add("DigitalAlarmLimit")
                                                        End If
                                                    End If
                                                    ' ROCAlarmLimit block, row "ROCAlarmLimit"; this is
                                                    ' the limit parameter itself, separate from the
                                                    ' "..ROC" delegate registered earlier.
                                                    If LoopTag.IsROCAlarmLimit Then
                                                        ' Common start time for the ROCAlarmLimit.
                                                        LoopTag.ROCAlarmLimit.SetCommonTime(CurrentTime)
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.OPCItem And Not LoopTag.ROCAlarmLimit.OPCItem = "" And LoopTag.ROCAlarmLimit.EnableOPCComm Then
                                                            'we ccan get nVQT valuebut we need to stop runtime since it may have a value when starting
                                                            NumberOfOPCItems += 1
                                                            ' OPC item for the ROCAlarmLimit.
                                                            colOPCItems.Add(LoopTag.ROCAlarmLimit.OPCItem)
                                                            colOPCAccessPaths.Add(LoopTag.ROCAlarmLimit.OPCAccessPath)
                                                            colOPCItemTagNames.Add(LoopTag.Name)
                                                            colOPCItemReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        'alarm limits
                                                        'Tag alarm limits need to be added to OPC Item for logged values and alarms
                                                        If LoopTag.ROCAlarmLimit.ParameterSourceIsDriverInterface And Not LoopTag.ROCAlarmLimit.DriverInterface = "" And LoopTag.ROCAlarmLimit.EnableDriverInterfaceComm AndAlso (Not LoopTag.ROCAlarmLimit.DriverInterfaceEnableDeviceRead Or LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABClassic Or LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABLogix Or LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.ABSmart Or LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Siemens Or LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.oBIX) Then
                                                            'we ccan get nVQT value for TagValue but must stop runtime since it may have a value when starting
                                                            NumberOfDriverInterfaceItems += 1
                                                            ' Driver interface ROCAlarmLimit entry.
                                                            colDriverInterfaceTagsNames.Add(LoopTag.Name)
                                                            colDriverInterfaceReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Tag And Not LoopTag.ROCAlarmLimit.TagClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfclientTagItems += 1
                                                            ' Tag-sourced ROCAlarmLimit.
                                                            colOPCItemsTagClientItems.Add(LoopTag.ROCAlarmLimit.TagClientItem)
                                                            colOPCItemsTagClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsTagClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsTagClientRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag And Not LoopTag.ROCAlarmLimit.UDPClientItem = "" Then
                                                            'we can add Tag SourceTagbut it must stop runtime since it may have a value when starting
                                                            NumberOfUDPclientTagItems += 1
                                                            ' UDP-sourced ROCAlarmLimit.
                                                            colOPCItemsUDPClientItems.Add(LoopTag.ROCAlarmLimit.UDPClientItem)
                                                            colOPCItemsUDPClientTagNames.Add(LoopTag.Name)
                                                            colOPCItemsUDPClientReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCItemsUDPClientRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        '-alarm limits
                                                        If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Calc Then 'add only source tags since the dependants don't have a value that is tracked
                                                            ' Calc-sourced ROCAlarmLimit expanded per source
                                                            ' tag.
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.ROCAlarmLimit.GetCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    'we ccan add calc tag for nVQT value for calc since it's calculate only and doesn't need to stop runtime this happens below
                                                                    NumberOfCalcClientTagItems += 1
                                                                    colOPCItemsCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colOPCItemsCalcTagTagNames.Add(LoopTag.Name)
                                                                    colOPCItemsCalcTagTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colOPCItemsCalcTagTagRowNames.Add("ROCAlarmLimit")

                                                                Next
                                                            End If
                                                        End If
                                                        'active calc tags
                                                        If LoopTag.ROCAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Or LoopTag.ROCAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Overwrite Or LoopTag.ROCAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Preset Then
                                                            ' Single alarm text tag for the ROCAlarmLimit.
                                                            NumberOfCalcSetAlarmTextClientTagItems += 1
                                                            colSetAlarmTextTags.Add(LoopTag.ROCAlarmLimit.SetAlarmTextTag)
                                                            colSetAlarmTextTagNames.Add(LoopTag.Name)
                                                            colSetAlarmTextReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSetAlarmTextRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        ' Alarm text calculation sources for the
                                                        ' ROCAlarmLimit.
                                                        If LoopTag.ROCAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Calculation Then
                                                            Dim SourceTagNameArray() As String
                                                            SourceTagNameArray = LoopTag.ROCAlarmLimit.GetSetAlarmTextCalcSourceTags
                                                            Dim NumberOfSources As Integer = SourceTagNameArray.GetLength(0)
                                                            If NumberOfSources > 0 Then
                                                                Dim LoopVarInnerNumber As Integer
                                                                'for running up the list.
                                                                For LoopVarInnerNumber = 0 To NumberOfSources - 1
                                                                    NumberOfSUMSetAlarmTextCalcClientTagItems += 1
                                                                    colSUMSetAlarmTextCalcTags.Add(SourceTagNameArray(LoopVarInnerNumber))
                                                                    colSUMSetAlarmTextCalcTagNames.Add(LoopTag.Name)
                                                                    colSUMSetAlarmTextCalcReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colSUMSetAlarmTextCalcRowNames.Add("ROCAlarmLimit")
                                                                Next
                                                            End If
                                                        End If
                                                        'can't be master since it has no value and it has no time
                                                        'alarm enable tag
                                                        If LoopTag.ROCAlarmLimit.AlarmEnableWithTag Then
                                                            ' Alarm enable tag for the ROCAlarmLimit.
                                                            NumberOfIsAlarmEnableByTagClientTagItems += 1
                                                            colIsAlarmEnableByTags.Add(LoopTag.ROCAlarmLimit.AlarmEnableTag)
                                                            colIsAlarmEnableByTagNames.Add(LoopTag.Name)
                                                            colIsAlarmEnableByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colIsAlarmEnableByTagRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        'reset on and count
                                                        If LoopTag.ROCAlarmLimit.ResetTimeOnAndCount Then
                                                            ' Time-on and count reset tag for the ROCAlarmLimit.
                                                            NumberOfResetTimeOnAndCountClientTagItems += 1
                                                            colResetTimeOnAndCountTags.Add(LoopTag.ROCAlarmLimit.ResetTimeOnAndCountTag)
                                                            colResetTimeOnAndCountTagNames.Add(LoopTag.Name)
                                                            colResetTimeOnAndCountReferencePaths.Add(LoopTag.ReferencePath)
                                                            colResetTimeOnAndCountRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        'calc create tables using tag values
                                                        If LoopTag.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Database Then
                                                            ' Database table name tag for the ROCAlarmLimit.
                                                            If LoopTag.ROCAlarmLimit.UseTagValueForTableName Then
                                                                If LoopTag.ROCAlarmLimit.TagForTableName <> "" Then
                                                                    NumberOfDatabaseTableClientTagItems += 1
                                                                    colDatabaseTableTags.Add(LoopTag.ROCAlarmLimit.TagForTableName)
                                                                    colDatabaseTableTagNames.Add(LoopTag.Name)
                                                                    colDatabaseTableTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseTableTagRowNames.Add("ROCAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database where string tag for the ROCAlarmLimit.
                                                            If LoopTag.ROCAlarmLimit.UseTagValueForWhereString Then
                                                                If LoopTag.ROCAlarmLimit.TagForWhereString <> "" Then
                                                                    NumberOfDatabaseWhereClientTagItems += 1
                                                                    colDatabaseWhereTags.Add(LoopTag.ROCAlarmLimit.TagForWhereString)
                                                                    colDatabaseWhereTagNames.Add(LoopTag.Name)
                                                                    colDatabaseWhereTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseWhereTagRowNames.Add("ROCAlarmLimit")
                                                                End If

                                                            End If
                                                            ' Database order by tag for the ROCAlarmLimit.
                                                            If LoopTag.ROCAlarmLimit.UseTagValueForOrderByString Then
                                                                If LoopTag.ROCAlarmLimit.TagForOrderByString <> "" Then
                                                                    NumberOfDatabaseOrderByClientTagItems += 1
                                                                    colDatabaseOrderByTags.Add(LoopTag.ROCAlarmLimit.TagForOrderByString)
                                                                    colDatabaseOrderByTagNames.Add(LoopTag.Name)
                                                                    colDatabaseOrderByTagReferencePaths.Add(LoopTag.ReferencePath)
                                                                    colDatabaseOrderByTagRowNames.Add("ROCAlarmLimit")
                                                                End If

                                                            End If

                                                        End If
                                                        ' OPC communication enable tag for the
                                                        ' ROCAlarmLimit.
                                                        If LoopTag.ROCAlarmLimit.OPCEnableComm And Not LoopTag.ROCAlarmLimit.OPCEnableCommTag = "" Then
                                                            NumberOfOPCEnableCommClientTagItems += 1
                                                            colOPCEnableComms.Add(LoopTag.ROCAlarmLimit.OPCEnableCommTag)
                                                            colOPCEnableCommNames.Add(LoopTag.Name)
                                                            colOPCEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colOPCEnableCommRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        ' Driver interface communication enable tag for the
                                                        ' ROCAlarmLimit.
                                                        If LoopTag.ROCAlarmLimit.DriverInterfaceEnableComm And Not LoopTag.ROCAlarmLimit.DriverInterfaceEnableCommTag = "" Then
                                                            NumberOfDriverInterfaceEnableCommClientTagItems += 1
                                                            colDriverInterfaceEnableComms.Add(LoopTag.ROCAlarmLimit.DriverInterfaceEnableCommTag)
                                                            colDriverInterfaceEnableCommNames.Add(LoopTag.Name)
                                                            colDriverInterfaceEnableCommReferencePaths.Add(LoopTag.ReferencePath)
                                                            colDriverInterfaceEnableCommRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        ' OPC-style device read trigger for the
                                                        ' ROCAlarmLimit.
                                                        If LoopTag.ROCAlarmLimit.EnableDeviceRead And Not LoopTag.ROCAlarmLimit.DeviceReadTag = "" Then
                                                            NumberOfExecuteDeviceReadClientTagItems += 1
                                                            colExecuteDeviceReads.Add(LoopTag.ROCAlarmLimit.DeviceReadTag)
                                                            colExecuteDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDeviceReadRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        ' Driver interface device read trigger for the
                                                        ' ROCAlarmLimit.
                                                        If LoopTag.ROCAlarmLimit.DriverInterfaceEnableDeviceRead And Not LoopTag.ROCAlarmLimit.DriverInterfaceDeviceReadTag = "" Then
                                                            NumberOfExecuteDriverInterfaceDeviceReadClientTagItems += 1
                                                            colExecuteDriverInterfaceDeviceReads.Add(LoopTag.ROCAlarmLimit.DriverInterfaceDeviceReadTag)
                                                            colExecuteDriverInterfaceDeviceReadNames.Add(LoopTag.Name)
                                                            colExecuteDriverInterfaceDeviceReadReferencePaths.Add(LoopTag.ReferencePath)
                                                            colExecuteDriverInterfaceDeviceReadRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                        ' Bad-quality replacement tag for the ROCAlarmLimit,
                                                        ' the last check of the tag walk.
                                                        If LoopTag.ROCAlarmLimit.SourceValuesOnBadQuality = ClassParameter.ValuesOnBadQualityTypes.SetToTagValue And Not LoopTag.ROCAlarmLimit.TagForSourceOnBadQuality = "" Then
                                                            NumberOfSourceTagReturnValuesOnBadQualityClientTagItems += 1
                                                            colSourceTagReturnValuesOnBadQuality.Add(LoopTag.ROCAlarmLimit.TagForSourceOnBadQuality)
                                                            colSourceTagReturnValuesOnBadQualityTagNames.Add(LoopTag.Name)
                                                            colSourceTagReturnValuesOnBadQualityTagReferencePaths.Add(LoopTag.ReferencePath)
                                                            colSourceTagReturnValuesOnBadQualityTagRowNames.Add("ROCAlarmLimit")
                                                        End If
                                                    End If

                                                End If
                                            Next

                                        End SyncLock
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock

            End SyncLock
            ' The locks are released before any subscription is handed on. Counts are plain totals
            ' of entries, so a tag with an OPC Value and two OPC limits adds 3.
            CountOfNumberOfOPCItemsAtStartRuntime = NumberOfOPCItems

            ' AddDriverInterfaceTags is called only when there is at least one entry; its three
            ' arrays come from the parallel lists in matching order.
            If NumberOfDriverInterfaceItems > 0 Then
                If OASLogs.m_LogTransactionsSystemStartup Then OASLogs.LogTransaction("ModuleCommon: StartActualRuntime: AddDriverInterfaceTags")
                OASDrivers.AddDriverInterfaceTags(colDriverInterfaceTagsNames.ToArray, colDriverInterfaceReferencePaths.ToArray, colDriverInterfaceRowNames.ToArray, False, "", False)
            End If
            CountOfNumberOfDriverInterfaceItemsAtStartRuntime = NumberOfDriverInterfaceItems

            'target OPC Item
            CountOfNumberOfTargetOPCItemsAtStartRuntime = NumberOftargetOPCItems

            'add all tags
            If NumberOfclientTagItems > 0 Then
                ' Tag-sourced values and limits are added as client tags with update type None;
                ' the fourth array holds the source tags to watch.
                OASClientTags.AddClientTags(colOPCItemsTagClientTagNames.ToArray, colOPCItemsTagClientReferencePaths.ToArray, colOPCItemsTagClientRowNames.ToArray, colOPCItemsTagClientItems.ToArray, False, OASClientTags.ClientTagValueUpdateType.None)
            End If
            'add all tags
            If NumberOfUDPclientTagItems > 0 Then
                ' UDP-sourced entries are added through OASUDPReceive with the same array layout
                ' minus the update type.
                OASUDPReceive.AddUDPClientTags(colOPCItemsUDPClientTagNames.ToArray, colOPCItemsUDPClientReferencePaths.ToArray, colOPCItemsUDPClientRowNames.ToArray, colOPCItemsUDPClientItems.ToArray, False)
            End If

            ' Tag and UDP client entries are counted together: 3 tag-sourced and 2 UDP-sourced
            ' entries give 5.
            CountOfNumberOfClientTagsAtStartRuntime = NumberOfclientTagItems + NumberOfUDPclientTagItems

            'add all tags
            If NumberOfCalcClientTagItems > 0 Then
                ' Calc source entries are added with CalcTagsAdded, separate from the plain tag
                ' sources above.
                OASClientTags.AddClientTags(colOPCItemsCalcTagTagNames.ToArray, colOPCItemsCalcTagTagReferencePaths.ToArray, colOPCItemsCalcTagTagRowNames.ToArray, colOPCItemsCalcTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.CalcTagsAdded)
            End If
            CountOfNumberOfCalcClientTagsAtStartRuntime = NumberOfCalcClientTagItems

            'add all tags
            If NumberOfSUMSetAlarmTextCalcClientTagItems > 0 Then
                ' Alarm text calculation sources use SetAlarmTextCalcTagsAdded; their count is not
                ' stored in a CountOf field.
                OASClientTags.AddClientTags(colSUMSetAlarmTextCalcTagNames.ToArray, colSUMSetAlarmTextCalcReferencePaths.ToArray, colSUMSetAlarmTextCalcRowNames.ToArray, colSUMSetAlarmTextCalcTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.SetAlarmTextCalcTagsAdded)
            End If
            'add all tags
            If NumberOfCalcSetAlarmTextClientTagItems > 0 Then
                ' Alarm text tags for Append, Overwrite and Preset use update type SetAlarmText.
                OASClientTags.AddClientTags(colSetAlarmTextTagNames.ToArray, colSetAlarmTextReferencePaths.ToArray, colSetAlarmTextRowNames.ToArray, colSetAlarmTextTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.SetAlarmText)
            End If
            CountOfNumberOfAlarmTextClientTagsAtStartRuntime = NumberOfCalcSetAlarmTextClientTagItems


            'add all tags
            If NumberOfResetTimeOnAndCountClientTagItems > 0 Then
                ' Each remaining group is added with its own update type, so one source tag can
                ' appear in several groups without clashing.
                OASClientTags.AddClientTags(colResetTimeOnAndCountTagNames.ToArray, colResetTimeOnAndCountReferencePaths.ToArray, colResetTimeOnAndCountRowNames.ToArray, colResetTimeOnAndCountTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.ResetTimeOnAndCount)
            End If
            CountOfNumberOfResetTimeOnAndCountClientTags = NumberOfResetTimeOnAndCountClientTagItems

            'add all tags
            If NumberOfTotal_Active_By_TagClientTagItems > 0 Then
                ' Totalizer active, gain and reset tags are added as three separate calls.
                OASClientTags.AddClientTags(colTotal_Active_By_TagNames.ToArray, colTotal_Active_By_TagReferencePaths.ToArray, colTotal_Active_By_TagRowNames.ToArray, colTotal_Active_By_Tags.ToArray, False, OASClientTags.ClientTagValueUpdateType.Total_Active_By_Tag)
            End If

            'add all tags
            If NumberOfTotal_Gain_By_TagClientTagItems > 0 Then
                OASClientTags.AddClientTags(colTotal_Gain_By_TagNames.ToArray, colTotal_Gain_By_TagReferencePaths.ToArray, colTotal_Gain_By_TagRowNames.ToArray, colTotal_Gain_By_Tags.ToArray, False, OASClientTags.ClientTagValueUpdateType.Total_Gain_By_Tag)
            End If

            'add all tags
            If NumberOfTotal_Reset_By_TagClientTagItems > 0 Then
                OASClientTags.AddClientTags(colTotal_Reset_By_TagNames.ToArray, colTotal_Reset_By_TagReferencePaths.ToArray, colTotal_Reset_By_TagRowNames.ToArray, colTotal_Reset_By_Tags.ToArray, False, OASClientTags.ClientTagValueUpdateType.Total_Reset_By_Tag)
            End If

            'add all tags
            If NumberOfDatabaseTableClientTagItems > 0 Then
                ' Database table, where and order by tags are added as three separate calls.
                OASClientTags.AddClientTags(colDatabaseTableTagNames.ToArray, colDatabaseTableTagReferencePaths.ToArray, colDatabaseTableTagRowNames.ToArray, colDatabaseTableTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.TableName)
            End If

            'add all tags
            If NumberOfDatabaseWhereClientTagItems > 0 Then
                OASClientTags.AddClientTags(colDatabaseWhereTagNames.ToArray, colDatabaseWhereTagReferencePaths.ToArray, colDatabaseWhereTagRowNames.ToArray, colDatabaseWhereTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.WhereString)
            End If

            'add all tags
            If NumberOfDatabaseOrderByClientTagItems > 0 Then
                OASClientTags.AddClientTags(colDatabaseOrderByTagNames.ToArray, colDatabaseOrderByTagReferencePaths.ToArray, colDatabaseOrderByTagRowNames.ToArray, colDatabaseOrderByTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.OrderByString)
            End If
            ' Communication enable tags for OPC and for driver interfaces are added separately and
            ' each count is stored.
            If NumberOfOPCEnableCommClientTagItems > 0 Then
                OASClientTags.AddClientTags(colOPCEnableCommNames.ToArray, colOPCEnableCommReferencePaths.ToArray, colOPCEnableCommRowNames.ToArray, colOPCEnableComms.ToArray, False, OASClientTags.ClientTagValueUpdateType.IsOPCEnableCommTag)
            End If
            CountOfNumberOfOPCEnableCommClientTags = NumberOfOPCEnableCommClientTagItems
            If NumberOfDriverInterfaceEnableCommClientTagItems > 0 Then
                OASClientTags.AddClientTags(colDriverInterfaceEnableCommNames.ToArray, colDriverInterfaceEnableCommReferencePaths.ToArray, colDriverInterfaceEnableCommRowNames.ToArray, colDriverInterfaceEnableComms.ToArray, False, OASClientTags.ClientTagValueUpdateType.IsDriverInterfaceEnableCommTag)
            End If
            CountOfNumberOfDriverInterfaceEnableCommClientTags = NumberOfDriverInterfaceEnableCommClientTagItems
            'add all tags
            If NumberOfQualityStatsResetClientTagItems > 0 Then
                ' Quality statistics reset tags.
                OASClientTags.AddClientTags(colQualityStatsResetTagNames.ToArray, colQualityStatsResetTagReferencePaths.ToArray, colQualityStatsResetTagRowNames.ToArray, colQualityStatsResetTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.IsQualityStatsResetByTag)
            End If
            ' Both device read groups use ExecuteDeviceRead, so OPC-style and driver interface
            ' triggers reach the same update handling.
            If NumberOfExecuteDeviceReadClientTagItems > 0 Then
                OASClientTags.AddClientTags(colExecuteDeviceReadNames.ToArray, colExecuteDeviceReadReferencePaths.ToArray, colExecuteDeviceReadRowNames.ToArray, colExecuteDeviceReads.ToArray, False, OASClientTags.ClientTagValueUpdateType.ExecuteDeviceRead)
            End If
            If NumberOfExecuteDriverInterfaceDeviceReadClientTagItems > 0 Then
                OASClientTags.AddClientTags(colExecuteDriverInterfaceDeviceReadNames.ToArray, colExecuteDriverInterfaceDeviceReadReferencePaths.ToArray, colExecuteDriverInterfaceDeviceReadRowNames.ToArray, colExecuteDriverInterfaceDeviceReads.ToArray, False, OASClientTags.ClientTagValueUpdateType.ExecuteDeviceRead)
            End If
            ' Bad-quality replacement tags, whose count is stored for status.
            If NumberOfSourceTagReturnValuesOnBadQualityClientTagItems > 0 Then
                OASClientTags.AddClientTags(colSourceTagReturnValuesOnBadQualityTagNames.ToArray, colSourceTagReturnValuesOnBadQualityTagReferencePaths.ToArray, colSourceTagReturnValuesOnBadQualityTagRowNames.ToArray, colSourceTagReturnValuesOnBadQuality.ToArray, False, OASClientTags.ClientTagValueUpdateType.SourceTagValueForBadQuality)
            End If
            CountOfNumberOfSourceTagValueForBadQuality = NumberOfSourceTagReturnValuesOnBadQualityClientTagItems
            ' Alarm enable tags collected from every enabled alarm limit.
            If NumberOfIsAlarmEnableByTagClientTagItems > 0 Then
                OASClientTags.AddClientTags(colIsAlarmEnableByTagNames.ToArray, colIsAlarmEnableByTagReferencePaths.ToArray, colIsAlarmEnableByTagRowNames.ToArray, colIsAlarmEnableByTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.AlarmEnableWithTag)
            End If
            ' Target destination tags collected from Value parameters.
            If NumberOfIsTargetTagClientTagItems > 0 Then
                OASClientTags.AddClientTags(colIsTargetTagNames.ToArray, colIsTargetTagReferencePaths.ToArray, colIsTargetTagRowNames.ToArray, colIsTargetTags.ToArray, False, OASClientTags.ClientTagValueUpdateType.IsTargetTag)
            End If

            ' The broadcast runtime gets every tag's ".Value" key collected in the walk, then the
            ' configured specific tags, and only then is started.
            OASUDPBroadcast.m_UDPBroadcastRuntime.SetAllTags(ConfigDataList.ToArray)
            OASUDPBroadcast.m_UDPBroadcastRuntime.SetSpecificTags(OASUDPBroadcast.UDPTagsToSend)
            OASUDPBroadcast.m_UDPBroadcastRuntime.StartClientTags()
            ' The current send-all setting is copied into PrevUDPSendAllTags once the broadcast
            ' has been configured with it.
            OASUDPBroadcast.PrevUDPSendAllTags = OASUDPBroadcast.UDPSendAllTags
            OASEventTags.ProcessEventTags(True) 'regen event tags

            ' A second pass over the tags, under m_Tags only, collects trend point names after the
            ' main walk has finished.
            Dim ConfigDataListTrend As New List(Of String)

            'add all Trend point updates to the queue it will start slow since hashtable is empty but then will build up
            SyncLock OASTags.m_Tags
                For Each LoopTag As ClassTag In OASTags.m_Tags.Values
                    If LoopTag IsNot Nothing Then 'null check
                        If LoopTag.NumberOfTrendParameters > 0 Then
                            Dim TrendParameters() As String
                            TrendParameters = LoopTag.GetTrendPointParameterNames
                            Dim TrendLoopKeyName As String
                            For Each TrendLoopKeyName In TrendParameters 'for every enabled Trend key name
                                If LoopTag.ReferencePath = "" Then
                                    ConfigDataListTrend.Add(LoopTag.Name & "." & TrendLoopKeyName)
                                Else
                                    ConfigDataListTrend.Add(LoopTag.ReferencePath & "." & LoopTag.Name & "." & TrendLoopKeyName)
                                End If
                            Next
                        End If
                    End If
                Next
            End SyncLock
            ' All trend points are registered in one call with the full array.
            OASTrends.TrendDataForCharts.AddTrendPoints(ConfigDataListTrend.ToArray)

            ' A single UTC reading is used for the retain hour and all retain timers so they line
            ' up with each other.
            Dim currentTime2 As Date = DateTime.UtcNow
            'last hour so that top of the hour is determined for parameter write.
            ModuleCommon.m_LastStoreRetainHour = currentTime2.Hour

            'set the last time so that we don't immediately store
            If OASRetainValues.RetainValuesFrequency > 0 Then
                ' Retain frequencies are in hours and are converted to milliseconds for
                ' GetBaseDate: 2 hours gives 2 * 3600 * 1000 = 7,200,000. A frequency of 0 or less
                ' leaves the last-store time untouched.
                OASRetainValues.m_RetainValuesFrequencyLastTime = ModuleCommon.GetBaseDate(currentTime2, OASRetainValues.RetainValuesFrequency * 3600 * 1000)
            End If

            'set the last time so that we don't immediately store
            If OASTimeOnAndCounts.RetainTimeOnAndCountFrequency > 0 Then
                ' Same alignment for time-on and count storage.
                OASTimeOnAndCounts.m_RetainTimeOnAndCountFrequencyLastTime = ModuleCommon.GetBaseDate(currentTime2, OASTimeOnAndCounts.RetainTimeOnAndCountFrequency * 3600 * 1000)
            End If

            'set the last time so that we don't immediately store
            If OASTotals.RetainTotalsFrequency > 0 Then
                ' Same alignment for totals storage.
                OASTotals.m_RetainTotalsFrequencyLastTime = ModuleCommon.GetBaseDate(currentTime2, OASTotals.RetainTotalsFrequency * 3600 * 1000)
            End If
            'set the last time so that we don't immediately store
            If OASTrends.RetainTrendsFrequency > 0 Then
                ' Same alignment for trend storage.
                OASTrends.m_RetainTrendsFrequencyLastTime = ModuleCommon.GetBaseDate(currentTime2, OASTrends.RetainTrendsFrequency * 3600 * 1000)
            End If
            'set the last time so that we don't immediately store
            If OASAlarms.RetainAlarmsFrequency > 0 Then
                ' Same alignment for alarm storage.
                OASAlarms.m_RetainAlarmsFrequencyLastTime = ModuleCommon.GetBaseDate(currentTime2, OASAlarms.RetainAlarmsFrequency * 3600 * 1000) 'sets time to midnight or hour.
            End If

            ' The ShouldBeRunning flags are raised only after every table, queue and subscription
            ' has been rebuilt, so the worker loops never see a half-built runtime from this
            ' method.
            OASProcess.m_ProcessValuesMasterShouldBeRunning = True
            ModuleCommon.m_EnableAllInProcessValuesMaster = True
            OASAlarms.m_ProcessAlarmsShouldBeRunning = True 'alarm shoold be running
            OASDataLog.m_ProcessDataLoggingShouldBeRunning = True 'Log Event should be running
            OASDataRoute.m_ProcessDataRouteShouldBeRunning = True 'Route Event should be running
            OASDataLog.m_ProcessDataLoggingConfigsShouldBeRunning = True 'Log config should be running
            OASRecipes.m_ProcessRecipeShouldBeRunning = True 'Recipe should be running
            OASTarget.m_ProcessTargetOPCShouldBeRunning = True 'Target should be running
            OASAlarms.m_ProcessAlarmsMasterShouldBeRunning = True 'Alarms Master should be running

            ' StartDelayCount goes to 1 and m_RuntimeStartedOnce to True only here, so a start
            ' that failed or was refused earlier leaves them unchanged.
            m_StartRuntimeJustStarted = True
            StartDelayCount = 1
            m_RuntimeStartedOnce = True

            'notify NorbeTec Gateway Forwarder
            Try
                ' Gateway forwarder notification is in its own Try, so a failure there cannot
                ' abort the start.
                ClassNorbeTecGatewayForwarder.RuntimeStarted()
            Catch
            End Try

            'audit trail
            Try
                ' The audit record is likewise isolated; its failure is ignored.
                AuditTrail.RecordSystem("Runtime", "OASRuntime", "Runtime started.", False)
            Catch
            End Try

        Catch ex As Exception
            ' Any exception in the steps above ends the start here with a log entry only; flags
            ' such as m_InRuntime are left as they were and later steps do not run.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: StartActualRuntime: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Records a stop request; StopActualRuntime runs later in ProcessDemoCheckAndStartRuntime.
    ''' m_InRuntime goes False at once and any pending start is cancelled. Unlike start, a stop is
    ''' accepted even when runtime is not active. Returns {"Success"}, or {"Error", "Error Stopping
    ''' Runtime"} on exception.
    ''' </summary>
    Friend Shared Function localStopRuntime() As String()
        Dim GetError(1) As String

        Try
            If OASLogs.m_LogTransactionsSystemStartup Then OASLogs.LogTransaction("StopRuntime")
            m_InRuntime = False
            ' Clearing the start flag means a start followed by a stop before the next pass
            ' results in only the stop being performed.
            m_StartRuntimeRequest = False
            m_StopRuntimeRequest = True
            ' The check flag is required for the periodic pass to read the stop flag at all.
            m_CheckRuntimeRequest = True
            'Stop Runtime Success
            ReDim GetError(0)
            GetError(0) = "Success"
            Return GetError
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localStopRuntime: Main Exception: " & ex.Message)
            ReDim GetError(1)
            GetError(0) = "Error"
            GetError(1) = "Error Stopping Runtime"
            Return GetError
        End Try
    End Function
    ''' <summary>
    ''' Synchronous stop for use when runtime is active: StopActualRuntime runs on the caller's
    ''' thread, followed by a fixed 2-second sleep. m_InRuntime is not changed here.
    ''' </summary>
    Friend Shared Sub CheckForStopActualRuntime()
        If m_InRuntime Then 'in runtime so stop runtime
            Try
                StopActualRuntime()
                Thread.Sleep(2000)
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: CheckForStopActualRuntime: Main Exception: " & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Shuts runtime down on the calling thread in a fixed order: notify, mark inactive, clear
    ''' worker flags, deactivate client tags, answer and drop pending driver writes, drain raw
    ''' queues, hand-shake with the client raw-value worker before clearing its collections, clear
    ''' update tables, wait for the alarm master, store retained data, stop OPC servers and logs,
    ''' and mark each tag value stopped. It does not change m_InRuntime; callers do that.
    ''' </summary>
    Private Shared Sub StopActualRuntime()

        'this is where all Eqipment that is dependent on Runtime shoud be stopped
        Try
            'log event notify
            Try
                ' Stopping notification is isolated so a failure cannot block the stop.
                ClassNorbeTecGatewayForwarder.RuntimeStopping()
            Catch
            End Try

            ' Logged as a system error entry with True, the opposite flag of the entry logged at
            ' start.
            OASLogs.LogSystemError(0, True, "Service", "Status", "Runtime", 2, "Stopping Runtime", False, False, "")
            If OASLogs.m_LogTransactionsSystemStartup Then OASLogs.LogTransaction("Stopping Runtime")

            ModuleCommon.RuntimeStarted = False 'currentla notused but replaced bt m_InRuntime.
            OASDrivers.m_DriverInterfacesRuntimeAll.Runtime = False 'false for device read routine

            'audit trail
            Try
                AuditTrail.RecordSystem("Runtime", "OASRuntime", "Runtime stopped.", False)
            Catch
            End Try

            ' StartDelayCount back to 0 marks that no completed start is in effect.
            StartDelayCount = 0

            ' The master switch and the alarm master and target flags are cleared before the
            ' remaining worker flags.
            ModuleCommon.m_EnableAllInProcessValuesMaster = False
            'stop runtime does not matter since alarms check if runtime is false for an active alarm or alarm enable
            OASAlarms.m_ProcessAlarmsMasterShouldBeRunning = False
            OASTarget.m_ProcessTargetOPCShouldBeRunning = False

            ' The alarm process counter is zeroed together with its ShouldBeRunning flag.
            OASAlarms.m_ProcessAlarmsCount = 0
            OASAlarms.m_ProcessAlarmsShouldBeRunning = False
            OASDataLog.m_ProcessDataLoggingShouldBeRunning = False
            OASDataRoute.m_ProcessDataRouteShouldBeRunning = False
            OASDataLog.m_ProcessDataLoggingConfigsShouldBeRunning = False
            OASRecipes.m_ProcessRecipeShouldBeRunning = False
            ' The database, data route, alarm log, notification and recipe subsystems are told
            ' that runtime is inactive.
            OASDataLog.DBs.OPCSystemsRuntimeActive = False
            OASDataRoute.DataRoutes.OPCSystemsRuntimeActive = False
            OASAlarmLog.AlarmDBs.OPCSystemsRuntimeActive = False
            OASAlarmNotification.AlarmNotifications.OPCSystemsRuntimeActive = False
            OASRecipes.Recipes.OPCSystemsRuntimeActive = False
            ' The MQTT server is only stopped when one exists.
            If Not OASMQTT.m_Server Is Nothing Then OASMQTT.m_Server.StopRuntime()
            '--stop runtime for all client tags
            OASClientTags.AllClientTags.RuntimeActive = False
            ' Every per-web-client tag set is deactivated under the hashtable's lock, mirroring
            ' the activation at start.
            SyncLock OASWebComm.WebClientTagsHashtable
                For Each WebClientTagsHashtableValue As ClassClientTags In OASWebComm.WebClientTagsHashtable.Values
                    WebClientTagsHashtableValue.RuntimeActive = False
                Next
            End SyncLock
            SyncLock ModuleCommon.UserListForWebClientTagValues
                ModuleCommon.UserListForWebClientTagValues.Clear()
            End SyncLock
            ' The alarm and event server list is refreshed after client tags have been made
            ' inactive.
            OASAEOPC.UpdateAEOPCServerListToSend()
            OASClientTags.DataChangeClientTags.RuntimeActive = False

            OASClientTags.DataRouteClientTags.RuntimeActive = False
            OASClientTags.DriverClientTags.RuntimeActive = False
            ' The UDP broadcast of client tags stops before the write queue is drained.
            OASUDPBroadcast.m_UDPBroadcastRuntime.StopClientTags()

            'clear write queue
            Dim DriverInterfaceWriteQueueItem As Object()
            ' Same drain as at start: pending driver interface writes are dropped, with any
            ' carried completion answered and any multi-checkbox result recorded.
            While DriverInterfaceManager.Instance.DriverInterfaceWriteQueue.TryDequeue(DriverInterfaceWriteQueueItem)
                ' Slot 11 flags an item that carries a completion in slot 12.
                If CBool(DriverInterfaceWriteQueueItem(11)) Then 'sending completion since this values is true
                    Try
                        Dim OPCUAWriteOut As ClassOPCUAWriteData
                        OPCUAWriteOut = CType(DriverInterfaceWriteQueueItem(12), ClassOPCUAWriteData)
                        If OPCUAWriteOut.okToUse Then
                            ' The callback runs on this thread with a newly constructed
                            ' StatusCode; exceptions are swallowed.
                            CType(CType(OPCUAWriteOut.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(OPCUAWriteOut.operationHandle, CType(OPCUAWriteOut.transaction, TransactionHandle).CallbackData, New StatusCode, False)
                        End If
                    Catch
                        'ignore completed if cannot be sent, usually because the node was disabled since was placed in the queue
                    End Try
                End If
                'remove all from the queue
                Dim MulticheckboxWrite As Boolean
                ' Slot 14 is read for every dequeued item; when True, slots 15 and 16 feed
                ' SetWriteTagsResult.
                MulticheckboxWrite = CBool(DriverInterfaceWriteQueueItem(14))
                If MulticheckboxWrite Then
                    Dim MulticheckboxValue As Integer = CInt(DriverInterfaceWriteQueueItem(15))
                    Dim MulticheckboxWriteUser As String = CStr(DriverInterfaceWriteQueueItem(16))
                    ModuleCommon_Utils.SetWriteTagsResult(MulticheckboxWrite, MulticheckboxWriteUser, MulticheckboxValue, 5) 'set result as exception
                End If
            End While

            Dim DataItems As Object()
            ' Raw value queues are drained by repeated TryDequeue until empty, so nothing queued
            ' is processed after the stop.
            Do While OASClientTags.DataChangeRawValuesQueue.TryDequeue(DataItems)
            Loop
            Dim DriverRecipeItems As Object()
            Do While OASClientTags.DriverRawValuesQueue.TryDequeue(DriverRecipeItems)
            Loop
            Dim QueueItem As Object
            Do While ModuleCommon.AllClientRawValuesQueue.TryDequeue(QueueItem)
            Loop
            ' RecipeClientTags is deactivated only after the other queues are drained and just
            ' before its own queue is drained.
            OASClientTags.RecipeClientTags.RuntimeActive = False
            Do While OASClientTags.RecipeRawValuesQueue.TryDequeue(DriverRecipeItems)
            Loop
            '--stop runtime for client tags

            ModuleCommon.HighestOPCClientHandleUsed = 0

            ' Cached OPC client values are emptied under their own lock.
            SyncLock OASOPCDA.colOPCClientValues
                OASOPCDA.colOPCClientValues.Clear()
            End SyncLock

            ' Handshake with the client raw-value worker: the request flag is raised, then this
            ' thread waits up to 10 seconds for m_Ev_StopAllSet. The wait result is not checked,
            ' so after a timeout the collections are cleared anyway.
            OASClientTags.StopActualRuntimeRequestForProcessAllClientRawValues = True
            OASClientTags.m_Ev_StopAllSet.Wait(10000) 'wait 10 second
            OASClientTags.m_Ev_StopAllSet.Reset() 'clear event before release the thread to run
            ' Client tag values, tags, calcs and DB events are cleared together under the
            ' colTagClientValues lock while the worker is held by the handshake.
            SyncLock ModuleCommon.colTagClientValues
                ModuleCommon.colTagClientValues.Clear() 'set to null in client tags
                ModuleCommon.colTagClientTags.Clear()
                ModuleCommon.colTagClientCalcs.Clear()
                ModuleCommon.colTagClientDBEvents.Clear()
            End SyncLock
            ' The request flag is lowered and the OK flag cleared before m_Ev_StopAllClr releases
            ' the worker.
            OASClientTags.StopActualRuntimeRequestForProcessAllClientRawValues = False
            OASClientTags.OKToStopActualRuntimeForProcessAllClientRawValues = False 'If StopComms is true then OK to set to true.
            OASClientTags.OKToStopActualRuntimeForProcessAllClientRawValues = False
            OASClientTags.m_Ev_StopAllClr.Set() 'set event

            ' UDP client values and tags are cleared together under one lock.
            SyncLock OASUDPReceive.colUDPClientValues
                OASUDPReceive.colUDPClientValues.Clear()
                OASUDPReceive.colUDPClientTags.Clear()
            End SyncLock
            ' The update tables built at start are emptied so no delegate bound to a tag is called
            ' after the stop.
            SyncLock OASTags.hashTableOfCentralTimeUpdates
                OASTags.hashTableOfCentralTimeUpdates.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfProcessAlarms
                OASTags.hashTableOfProcessAlarms.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfAVGUpdates
                OASTags.hashTableOfAVGUpdates.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfDateTimeUpdates
                OASTags.hashTableOfDateTimeUpdates.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfSystemUpdates
                OASTags.hashTableOfSystemUpdates.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfTotalUpdates
                OASTags.hashTableOfTotalUpdates.Clear()
            End SyncLock
            SyncLock OASTags.hashTableOfSimulationUpdates
                OASTags.hashTableOfSimulationUpdates.Clear()
            End SyncLock
            ' File data source tables are cleared through queued commands, as at start.
            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "Clear hashTableOfUpdateFileBinaryValue", Nothing))
            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "Clear hashTableOfUpdateFileTextValue", Nothing))
            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "Clear hashTableOfUpdateFileXMLValue", Nothing))
            ' Refresh delegates are removed together with the other update tables.
            SyncLock OASTags.hashTableOfRefreshValues
                OASTags.hashTableOfRefreshValues.Clear()
            End SyncLock

            ' Client tag host data is emptied at stop as well as at start.
            SyncLock OASClientTags.colClientTagsHostData
                OASClientTags.colClientTagsHostData.Clear()
            End SyncLock
            'really needs to occur after change enable is called from process.
            Do Until Not OASAlarms.m_InProcessAlarmsMaster
                ' Polls every 100 ms with no time limit, so the stop does not continue until the
                ' alarm master reports it is no longer running.
                Thread.Sleep(100)
            Loop

            ' Retained values, counts, totals, trends and alarms are stored only after client
            ' updates and the alarm master have stopped, so the stored state is not changing while
            ' it is written.
            OASRetainValues.StoreRealTimeValues()
            OASTimeOnAndCounts.StoreTimeAndCounts()
            OASTotals.StoreTotals()
            OASTrends.StoreRealTimeTrends()
            OASAlarms.StoreRealTimeAlarms()

            ' m_Stopped goes True right after the stores, before OPC servers and logs are shut
            ' down.
            m_Stopped = True
            ' Pending driver interface item additions and removals are dropped.
            SyncLock ModuleCommon.ListOfTagsToAddDriverInterfaceItems
                ModuleCommon.ListOfTagsToAddDriverInterfaceItems.Clear()
            End SyncLock
            SyncLock ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems
                ModuleCommon.ListOfTagsToRemoveDriverInterfaceItems.Clear()
            End SyncLock

            Try
                ' OPC server shutdown failures are ignored so the rest of the stop still runs.
                OASOPCDA.StopOPCServers()
            Catch
            End Try

            'stop logs so if sub logs it doesn't fill up the tread queue
            OASLogs.ProcessLogs(Nothing) 'dispose and disable all logs
            ' Every tag's Value is marked as stopped under the m_Tags lock after logs have been
            ' disabled.
            SyncLock OASTags.m_Tags
                For Each LoopTag As ClassTag In OASTags.m_Tags.Values
                    LoopTag.Value.SetNVQTRuntimeStopped()
                Next
            End SyncLock

            ' m_FullyStopped is the last flag set, so it is only True once every step above has
            ' finished.
            m_FullyStopped = True
            If OASLogs.m_LogTransactionsSystemStartup Then OASLogs.LogTransaction("Runtime is Fully Stopped")
            ' A full garbage collection runs after the large runtime collections have been
            ' released.
            GC.Collect()

        Catch ex As Exception
            ' Any exception ends the stop here with a log entry; later steps, including
            ' m_FullyStopped, are skipped.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: StopActualRuntime: Main Exception: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Periodic pass run by its caller: checks the clock against the previous reading, enforces the
    ''' demo expiry, runs the launch countdown, handles the update status file, performs any pending
    ''' stop or start, and enforces developer and two-hour runtime limits. Returns False only when
    ''' the launch countdown is armed with m_StartRuntimeRoutine but StartCheckForRuntime has not
    ''' yet run; every other path returns True.
    ''' </summary>
    Friend Shared Function ProcessDemoCheckAndStartRuntime(currentUTCTime As Date) As Boolean
        'this is used to guard against the option where a clock is read and then changed in the distant past or future.
        'to date it accounts for 1000 years.  The oldest demo ever made is 100 years so this is still functional for 900 years. 
        'This uses the assumption that the system is in runtime and the clock showld be scanned every 10 seconds and will notice a change,
        'If this ever happens, the program should simply exit.
        If m_LastDateForDemoChanged.AddHours(-26) > currentUTCTime Then
            'clock has moved in the reverse direction, this can only happen if demo clock sets date back to alow anytime to be active.
            'make a cache of the date shouldn't matter since if OAS is used with SQL timing has to be less than 10 seconds to get here.
            If OASLogs.m_LogErrors Then OASLogs.LogError("License Tracking: Error 068") 'causes a delay for demo mode
            'clock has to change in the orper of minutes repeatedly to make it this far down since the check is every 10 minutes
            'no way logs will be enabled to see this error.
            If OASLicense.LicenseDemoMode Then
                ' LicenseDemoDate is pushed 1000 years into the past, so the expiry test just
                ' below (LicenseDemoDate < currentUTCTime) is True on this same call and runtime
                ' is stopped. Example: previous reading T, current reading T minus 27 hours; T
                ' minus 26 hours is later than the current reading, so the branch is taken.
                OASLicense.LicenseDemoDate = currentUTCTime.AddYears(-1000) '1000 years more than the license.
            End If
        End If
        ' The reading is stored on every call, so each comparison is only against the immediately
        ' previous call.
        m_LastDateForDemoChanged = currentUTCTime

        ' A stage index is written as the method passes each section, rising from 6 to 10 by the
        ' end.
        ModuleCommon.m_LastIndexInProcessValuesMaster = 6

        If OASLicense.LicenseDemoMode Then
            ' The demo has expired once its date is earlier than now; a date equal to now still
            ' counts as valid.
            If OASLicense.LicenseDemoDate < currentUTCTime Then
                If OASLogs.m_LogErrors Then OASLogs.LogError("License Tracking: Error 066 Current CPU Clock Date: " & currentUTCTime.ToLongDateString & " Demo Expiration: " & OASLicense.LicenseDemoDate.ToLongDateString)
                ' The license is disabled and saved with the message before runtime is stopped.
                OASLicense.DisableLicense()
                OASLicense.LicenseString = "Demo License Time Exceeded, Runtime Stopped.  Select Configure-License to Enable Demo."
                OASLicense.SaveLicenseFile(False, False)
                If OASLogs.m_LogErrors Then OASLogs.LogError("Demo Time Exceeded, Runtime Stopped")
                m_InRuntime = False
                ' m_InRuntime is cleared and StopActualRuntime runs directly on this thread, not
                ' through the request flags.
                StopActualRuntime()
            Else
                Dim DaysRemaining As Integer
                Try
                    ' Days remaining is the whole-day part of the difference: 3 days 20 hours left
                    ' shows 3. Any exception leaves 0.
                    DaysRemaining = OASLicense.LicenseDemoDate.Subtract(currentUTCTime).Days
                Catch
                    DaysRemaining = 0
                End Try
                'strip the old demo string 
                If OASLicense.LicenseString.Contains("days remaining") Then
                    Dim index As Integer
                    index = OASLicense.LicenseString.IndexOf("days remaining. ")
                    ' Everything up to and including "days remaining. " (16 characters) is
                    ' removed, so the prefix from the previous call is replaced rather than
                    ' stacked: "Demo 5 days remaining. X" becomes "X" and then "Demo 4 days
                    ' remaining. X".
                    OASLicense.LicenseString = OASLicense.LicenseString.Remove(0, index + 16)
                End If
                'insert new demo days remaining.
                OASLicense.LicenseString = "Demo " & DaysRemaining.ToString & " days remaining. " & OASLicense.LicenseString
            End If
        End If

        ' Marks the end of the demo checks.
        ModuleCommon.m_LastIndexInProcessValuesMaster = 7

        'Writes and calc are not executed in Runtime
        If m_StartRuntimeRoutine Then 'start runtime at launch.
            ' A negative count means StartCheckForRuntime has not run yet; returning here skips
            ' the update-status, request and license sections for this call.
            If m_StartRuntimeCount < 0 Then
                Return False
            Else
                If Not OASLicense.m_LicenseScanned Then
                    ' The license is scanned once per process; m_LicenseScanned keeps later passes
                    ' from scanning again.
                    OASLicense.ScanLicense()
                    If OASLicense.RestrictedNumberOfTags > 0 AndAlso Not OASLicense.RunningUnderLicenseHub Then
                        If OASTags.GetTagCount() > OASLicense.RestrictedNumberOfTags Then
                            ' After the scan an oversized configuration only sets
                            ' RestrictedNumberOfTagsExceeded and logs; the start itself is refused
                            ' inside StartActualRuntime.
                            OASLicense.RestrictedNumberOfTagsExceeded = True
                            If OASLogs.m_LogErrors Then OASLogs.LogError("Restricted Number of Tags Exceeded after license scanned. Allowed Tags: " & OASLicense.RestrictedNumberOfTags.ToString & " Tags Used: " & OASTags.GetTagCount().ToString)
                        End If
                    End If
                    OASLicense.m_LicenseScanned = True
                End If
                Try
                    ' The count rises by one per call: with m_StartRuntimeDelay at 1 it reads 1 on
                    ' the first call and 2 on the second, which is the call that starts runtime.
                    m_StartRuntimeCount = m_StartRuntimeCount + 1
                    If Not m_AutoRuntime Then
                        ' With auto runtime off, the routine flag is cleared on the first counted
                        ' pass and nothing is started.
                        m_StartRuntimeRoutine = False
                    End If
                    If m_StartRuntimeCount > m_StartRuntimeDelay Then
                        If m_AutoRuntime Then
                            ' The routine flag is cleared before the start request, so the
                            ' countdown cannot request a second start.
                            m_StartRuntimeRoutine = False
                            ' localStartRuntime only sets the request flags; the request section
                            ' further down in this same call consumes them, so the start runs on
                            ' this pass. Its result array is ignored.
                            localStartRuntime()
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
        End If

        ' Marks the end of the countdown section.
        ModuleCommon.m_LastIndexInProcessValuesMaster = 8

        'the process below starts the update when the user request and startup update when start up
        If JalbeRaVersion.StartUpdate Then
            ' StartUpdate is a one-shot trigger: cleared here, then UpdateVersionTimer is started
            ' with a 1000 ms due time and a 1000 ms period.
            JalbeRaVersion.StartUpdate = False
            JalbeRaVersion.UpdateVersionTimer.Change(1000, 1000)
        End If

        'the status checks whether the update file exists, it only inits once per startup.
        'the timer loop occurs every second to incrememnt the timer count GenralTimer.
        'thus this second check is very quick once set to false (one run only)
        If JalbeRaVersion.UpdateInProgress Or Not JalbeRaVersion.UpdateStatusChecked Then
            ' The file check runs at least once per process through UpdateStatusChecked, and
            ' afterwards only while UpdateInProgress is True.
            JalbeRaVersion.UpdateStatusChecked = True
            ' The status file lives in OASSystem.baseDir; if it is absent, UpdateInProgress stays
            ' as it is and the check repeats on the next call.
            If File.Exists(OASSystem.baseDir & "OAS Update Status.bin") Then
                Try
                    'returns version, error flag and error message
                    Dim LoadData As Object() = ClassByteConvert.FromByte(File.ReadAllBytes(OASSystem.baseDir & "OAS Update Status.bin"))
                    ' A Nothing result or an array with fewer than three elements is ignored
                    ' without any error entry; a conversion failure is swallowed by the Catch.
                    If LoadData IsNot Nothing Then
                        If LoadData.Length > 2 Then
                            Dim ISEVersion As Integer = CInt(LoadData(0))
                            Dim AddError As Boolean = CBool(LoadData(1))
                            Dim ErrorMsg As String = CStr(LoadData(2))
                            ' On a reported error, a previously raised update error is first
                            ' logged with False and then the new message is raised with True and a
                            ' stack frame; the flag records that an error is outstanding.
                            If AddError Then
                                If JalbeRaVersion.SystemErrorUpdateOASVersion02 Then OASLogs.LogSystemError(0, False, "Update Version", "Update", "Status", 1, "Retry", False, False, "")
                                JalbeRaVersion.SystemErrorUpdateOASVersion02 = True
                                OASLogs.LogSystemErrorWithStack(0, True, "Update Version", "Update", "Status", 1, ErrorMsg, False, False, "", New StackFrame(0, True))
                            Else
                                ' On success the outstanding error is cleared only if one had been
                                ' raised, using the message read from the file.
                                If JalbeRaVersion.SystemErrorUpdateOASVersion02 Then
                                    JalbeRaVersion.SystemErrorUpdateOASVersion02 = False
                                    Dim ClearErrorMessage As String = ErrorMsg
                                    OASLogs.LogSystemError(0, False, "Update Version", "Update", "Status", 1, ClearErrorMessage, False, False, "")
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
                Try
                    ' The file is deleted whether or not it parsed, so each result is acted on
                    ' once; a failed delete is ignored.
                    File.Delete(OASSystem.baseDir & "OAS Update Status.bin")
                Catch
                End Try
                ' Cleared only after a file was found, so an update still in progress keeps being
                ' checked on later calls.
                JalbeRaVersion.UpdateInProgress = False 'don't constantly retest the file
            End If
        End If
        If m_CheckRuntimeRequest Then
            ' The flags are copied and cleared before acting, so a request arriving while
            ' StopActualRuntime or StartActualRuntime is running is kept for the next call instead
            ' of being wiped.
            m_CheckRuntimeRequest = False
            Dim StopRuntimeRequested As Boolean = m_StopRuntimeRequest
            Dim StartRuntimeRequested As Boolean = m_StartRuntimeRequest
            m_StopRuntimeRequest = False
            m_StartRuntimeRequest = False
            ' Stop is handled before start, so a stop followed by a new start between two calls
            ' gives a clean stop then start on this pass.
            If StopRuntimeRequested Then StopActualRuntime()
            If StartRuntimeRequested Then
                ' m_Stopped is cleared again before the start because a stop handled just above in
                ' this pass sets it True.
                m_Stopped = False
                ' StartActualRuntime runs on this thread; the next call of this method does not
                ' begin until the whole start has finished.
                StartActualRuntime()
                ' The start stamps the clock read after this pass's time; the checks below compare
                ' with this pass's time, so the stamps take it.
                m_TimeRuntimeStarted = currentUTCTime : m_LastTimeDevloperLicenseChecked = currentUTCTime
            End If
        End If

        ' Marks the end of request handling.
        ModuleCommon.m_LastIndexInProcessValuesMaster = 9

        'Writes and calc are not executed in Runtime
        If OASLicense.DeveloperLicense Or OASLicense.Demo2Hour Then
            'determine if DEV LIC time has elapsed
            'demo resets this every time in modulecommon
            If m_FullyStopped = False Then
                ' A clock reading earlier than the last accepted one stops runtime at once;
                ' otherwise the reading becomes the new reference. The block only runs while
                ' m_FullyStopped is False, so it goes idle once a stop completes.
                If currentUTCTime < m_LastTimeDevloperLicenseChecked Then
                    OASLicense.LicenseString = "The CPU clock was changed and caused the devloper license to expire."
                    If OASLogs.m_LogErrors Then OASLogs.LogError("The CPU clock was changed and caused the devloper license to expire.")
                    m_InRuntime = False 'stops runtime by setting runstop to true which calls the stop runtime function below
                    StopActualRuntime()
                Else
                    m_LastTimeDevloperLicenseChecked = currentUTCTime
                End If
                Dim timeresult As TimeSpan
                If OASLicense.Demo2Hour Then
                    ' Remaining time is the start stamp minus (now minus the limit): started at
                    ' 10:00, now 11:15, two-hour demo gives 10:00 minus 09:15 = 45 minutes.
                    timeresult = m_TimeRuntimeStarted.Subtract(currentUTCTime.AddHours(-2))
                Else
                    ' The developer limit comes from DeveloperLicenseLimit in hours, used the same
                    ' way as the fixed two hours above.
                    timeresult = m_TimeRuntimeStarted.Subtract(currentUTCTime.AddHours(-OASLicense.DeveloperLicenseLimit))
                End If
                ' Only the hours component and two-digit minutes are shown, so 1 hour 5 minutes
                ' reads "1:05".
                OASLicense.LicenseString = "Developer License with " & timeresult.Hours.ToString & ":" & timeresult.Minutes.ToString("00") & " remaining"

                ' A start stamp later than now means the clock went back past the start; runtime
                ' is stopped with the exceeded message.
                If m_TimeRuntimeStarted > currentUTCTime Then 'this error has never been seen since the app restarts programmatically
                    'clock has moved in the reverse direction, this can only happen if user sets date back to continue to run OASE after LIC period.
                    OASLicense.LicenseString = "Developer License Time Exceeded, Runtime Stopped"
                    If OASLogs.m_LogErrors Then OASLogs.LogError("Developer License Time Exceeded, Runtime Stopped")
                    m_InRuntime = False 'stops runtime by setting runstop to true which calls the stop runtime function below
                    StopActualRuntime()
                End If
                Dim StopRuntime As Boolean = False
                If OASLicense.Demo2Hour Then
                    ' Strictly older than the limit: started at 10:00 with two hours, a reading of
                    ' 12:00:01 stops runtime and exactly 12:00 does not.
                    If m_TimeRuntimeStarted < currentUTCTime.AddHours(-2) Then StopRuntime = True
                Else
                    If m_TimeRuntimeStarted < currentUTCTime.AddHours(-OASLicense.DeveloperLicenseLimit) Then StopRuntime = True
                End If
                ' When the time is up, the message is set, m_InRuntime cleared and
                ' StopActualRuntime called directly on this thread.
                If StopRuntime Then
                    OASLicense.LicenseString = "Developer License Time Exceeded, Runtime Stopped"
                    If OASLogs.m_LogErrors Then OASLogs.LogError("Developer License Time Exceeded, Runtime Stopped")
                    m_InRuntime = False 'stops runtime by setting runstop to true which calls the stop runtime function below
                    StopActualRuntime()
                End If
            End If
        End If

        ' Marks that the pass reached its end.
        ModuleCommon.m_LastIndexInProcessValuesMaster = 10

        ' Reached on every path except the disarmed countdown exit, including passes where runtime
        ' was just stopped.
        Return True
    End Function

End Class
