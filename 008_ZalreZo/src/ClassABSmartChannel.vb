' Bridges one controller channel between the host's tag configuration and a polling and write
' engine. TagConfigChange files incoming tags by polling rate and address into PollingList, and
' UpdateDriverInterfaceInfo stores the connection settings and flags any change. A 30 ms
' thread-pool timer does the rest: when flagged it rebuilds the PlcChannel, PollingGroupManager
' and PlcWriteEngine through Connect, and then SetupTagDelegatesInGroup turns PollingList into
' TagRequests and an address-to-tag-path delegate map. Polled batches arrive in
' OnTagValuesBatchUpdated, which drops unchanged values and queues the rest, and the next tick
' hands each queued value to every delegate registered for its address. WriteValue only queues
' requests; the timer drains them, converts types, runs single or bulk writes and answers each
' request's callbacks and quality delegate, while Shutdown stops the timer, sets tags bad,
' releases the components and clears raised system errors.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports EvviRen

''' <summary>
''' Implements IDriverChannel through UpdateDriverInterfaceInfo, WriteValue and Shutdown, with
''' TagConfigChange and UpdateDeviceReadItems as further Friend entry points. Those entry points
''' mostly set flags or fill queues. The timer thread does the connecting, setup, writing and value
''' delivery, so callers return without waiting on the controller.
''' </summary>
Public Class ClassABSmartChannel
    Implements IDriverChannel


#Region "DIAG"        
    ''' <summary>
    ''' Nanoseconds per Stopwatch tick, used by NsFromTicks to turn raw timestamp differences into
    ''' nanoseconds. With a Stopwatch.Frequency of 10,000,000 ticks per second this is 100, so a
    ''' difference of 25 ticks becomes 2,500 ns.
    ''' </summary>
    Shared ReadOnly StopwatchTicksPerNs As Double = 1000000000.0 / Stopwatch.Frequency
  

#End Region

#Region "Member Variables and Properties"
    ' System Errors for this class
    Private m_SystemErrorABConfig01 As Boolean = False
    ''' <summary>
    ''' These Boolean system-error flags latch. A failure path logs its error only while its flag is
    ''' still False and then sets it, and the matching success path logs an OK entry only while the
    ''' flag is True and then clears it. A failure that repeats every tick therefore gives one error
    ''' entry and one recovery entry, not one per tick.
    ''' </summary>
    Private m_SystemErrorABConfig02 As Boolean = False
    Private m_SystemErrorABConfig03 As Boolean = False
    Private m_SystemErrorConfig04 As Boolean = False
    Private m_SystemErrorConfig05 As Boolean = False
    ''' <summary>
    ''' Tag names whose good-quality values clear a per-item error. The timer removes an entry and
    ''' logs Good Quality the first time it processes a good value for that name, and Shutdown
    ''' reports and empties whatever is left.
    ''' </summary>
    Private m_SystemErrorItem01List As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Addresses whose last write failed. A failed write adds the address and logs the error once,
    ''' and a later successful write to the same address removes it and logs the recovery. A driver
    ''' type change and Shutdown report every key in the same form the success path uses for a
    ''' recovery.
    ''' </summary>
    Private m_SystemErrorABLogixWriteItemList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Communications latches: 01 for an exception escaping TimerRoutine, 02 for a failed Connect,
    ''' and 03 for a lost connection reported by the PlcChannel or cleared when Connect completes.
    ''' </summary>
    Private m_SystemErrorABComm01 As Boolean = False
    Private m_SystemErrorABComm02 As Boolean = False
    Private m_SystemErrorABComm03 As Boolean = False
    ''' <summary>
    ''' License latch, raised when a tick with queued writes finds no license and cleared by the
    ''' next licensed tick or by Shutdown.
    ''' </summary>
    Private m_SystemErrorABSmartLicense01 As Boolean = False

    'Property Groups
    Friend ReadOnly Property HasCommError() As Boolean
        Get
            ' True while any of the three communication latches is set.
            Return m_SystemErrorABComm01 OrElse m_SystemErrorABComm02 OrElse m_SystemErrorABComm03
        End Get
    End Property
    ''' <summary>
    ''' Reports False when no PlcChannel exists, as after DisposeDriverComponents or Shutdown,
    ''' instead of failing on Nothing.
    ''' </summary>
    Friend ReadOnly Property IsConnected() As Boolean
        Get
            ' Simply check our channel connection state
            Return If(m_PlcChannel IsNot Nothing AndAlso m_PlcChannel.IsConnected, True, False)
        End Get
    End Property
    ''' <summary>
    ''' True when the last rebuild chose the failover endpoint; the timer routine decides this just
    ''' before each call to Connect.
    ''' </summary>
    Friend ReadOnly Property IsUsingFailoverParameters() As Boolean
        Get
            Return m_UseFailoverSettings
        End Get
    End Property

    ' Public boolean properties shared with the parent Interface Object are below this comment

    Private m_cfg As PlcConnectionConfig = New PlcConnectionConfig    ' Integrated PLC Driver ModifiedAC
    ''' <summary>
    ''' Built from m_cfg in Connect and passed to both the PollingGroupManager and the
    ''' PlcWriteEngine created after it, so the teardown paths dispose it last.
    ''' </summary>
    Private m_PlcChannel As PlcChannel = Nothing                      ' Integrated PLC Driver ModifiedAC
    Private m_ConnectedTags As Dictionary(Of String, NativeTag) = New Dictionary(Of String, NativeTag)                        ' Integrated PLC Driver ModifiedAC

    ' New Architecture components
    Private m_PollingGroupManager As PollingGroupManager = Nothing      ' New architecture polling manager
    ''' <summary>
    ''' Created in Connect with both m_cfg and m_PlcChannel. Only the timer routine's write step
    ''' uses it, and on a settings change that step runs after Connect in the same tick.
    ''' </summary>
    Private m_WriteEngine As PlcWriteEngine = Nothing                   ' On-demand write engine
    ' Resync helper
    Private m_ConnectCalled As Boolean = False
   
#End Region

#Region "Failover Configuration"
    ''' <summary>
    ''' Failover may be used only while it is enabled and ForcePrimary is off. The timer routine
    ''' reverts to the primary settings whenever this is False, even if ForceFailover is set.
    ''' </summary>
    Private ReadOnly Property FailoverAllowed() As Boolean
        Get
            Return m_EnableFailover AndAlso Not m_ForcePrimary
        End Get
    End Property

    ''' <summary>
    ''' A new value only matters while failover is enabled: it flags a reconnect so the next tick
    ''' rebuilds against the chosen endpoint. Turning it off also rewinds the failover mode to
    ''' FirstConnect, so that rebuild starts on the primary settings. With failover disabled the
    ''' value is only stored.
    ''' </summary>
    Friend Property ForceFailover() As Boolean
        Get
            Return m_ForceFailover
        End Get
        Set(ByVal Value As Boolean)
            ' Assigning the current value is ignored, so repeated writes of the same setting never
            ' flag reconnects.
            If Value <> m_ForceFailover Then
                m_ForceFailover = Value
                If m_EnableFailover Then
                    If Not Value Then
                        m_LastFailoverMode = FailOverState.FirstConnect
                    End If
                    ' The flag is consumed by the timer routine, which rebuilds the connection on
                    ' its next tick; the setter itself never connects.
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turning this on reconnects only while failover is enabled and the channel is currently on
    ''' the failover settings; on the primary settings nothing needs to change. Turning it off only
    ''' stores the value, and the failover endpoint returns on a later rebuild only if ForceFailover
    ''' is set.
    ''' </summary>
    Friend Property ForcePrimary() As Boolean
        Get
            Return m_ForcePrimary
        End Get
        Set(ByVal Value As Boolean)
            If Value <> m_ForcePrimary Then
                m_ForcePrimary = Value

                ' Example: failover enabled, running on the failover endpoint, ForcePrimary set to
                ' True gives mode FirstConnect and a flagged reconnect; the next tick then picks
                ' the primary settings, because FailoverAllowed is now False.
                If Value AndAlso m_EnableFailover AndAlso m_UseFailoverSettings Then
                    m_LastFailoverMode = FailOverState.FirstConnect
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Only the name is set here. The other settings keep their field defaults until
    ''' UpdateDriverInterfaceInfo supplies them, and the field initialisers, which run before this
    ''' body, have already started the 30 ms timer.
    ''' </summary>
    Public Sub New(ByVal NewName As String)
        m_Name = NewName
    End Sub
#End Region

    ' Note:  The values to get initialized here are for THIS driver only (ABSmart).
    ' Other protocols add the same items but with names that apply to that protocol.
#Region "Channel Private Variables"
    ''' <summary>
    ''' Used in every log source name and alarm key, and replaced by UpdateDriverInterfaceInfo from
    ''' element 1 of the settings array.
    ''' </summary>
    Private m_Name As String = ""

    ' These are the same as the User Interface Variables DVT-KEP-002
    Private m_IPAddress As String = "111.111.111.111"
    ''' <summary>
    ''' The settings below are defaults until UpdateDriverInterfaceInfo overwrites them. Each one is
    ''' compared there with its previous value, and any difference forces a rebuild of the
    ''' connection.
    ''' </summary>
    Private m_Driver As DriverTypes = DriverTypes.Modbus
    ''' <summary>
    ''' Only two processor types are mapped in Connect. Any other value leaves m_cfg.ProcessorType
    ''' as it was, which after DisposeDriverComponents is the default of a new config.
    ''' </summary>
    Private m_ABLogixProcessorType As ABlogixProcessorTypes = ABlogixProcessorTypes.ControlLogix 'Change in name from PLCProcessor to ABLogixProcessor for naming collision
    Private m_Backplane As Integer = 1
    Private m_Slot As Integer = 0
    Private m_Simulate As Boolean = False
    Private m_Gateway As Boolean = False
    ''' <summary>
    ''' Both timeouts are passed unchanged, in milliseconds, to m_cfg at each Connect.
    ''' </summary>
    Private m_TransactionTimeout As Integer = 1000
    Private m_ConnectionTimeout As Integer = 2500
    ''' <summary>
    ''' When set, the timer collapses several queued writes to the same address into the last one
    ''' before writing.
    ''' </summary>
    Private m_WriteLatestValueOnly As Boolean = False
    ''' <summary>
    ''' Stored and compared for reconnects, but the write step leaves the refresh after a write to
    ''' normal polling.
    ''' </summary>
    Private m_ReadAfterWrite As Boolean = False
    ''' <summary>
    ''' Chooses between one WriteTag call per request and one WriteTags call for the whole tick's
    ''' batch.
    ''' </summary>
    Private m_SingleWrite As Boolean = False
    '****** End of ***ClassOPCChannelConfiguration.vb referenced variables

    Private m_EnableFailover As Boolean = False
    ''' <summary>
    ''' The failover endpoint, used by Connect in place of m_IPAddress, m_Backplane and m_Slot
    ''' whenever m_UseFailoverSettings is True.
    ''' </summary>
    Private m_Failover_IPAddress As String = "111.111.111.111"
    Private m_Failover_Backplane As Integer = 1
    Private m_Failover_Slot As Integer = 0
    ''' <summary>
    ''' Decided in the timer routine's rebuild block and read by Connect; IsUsingFailoverParameters
    ''' returns it.
    ''' </summary>
    Private m_UseFailoverSettings As Boolean = False

    ''' <summary>
    ''' Requested use of the failover endpoint. It takes effect only with m_EnableFailover, and
    ''' m_ForcePrimary overrides it.
    ''' </summary>
    Private m_ForceFailover As Boolean = False
    'Auto failover attempt to go back to primary every minute
    Private Const ForcedFailoverLogSeconds As Double = 60
    ''' <summary>
    ''' While True, FailoverAllowed is False, so every rebuild uses the primary endpoint whatever
    ''' ForceFailover says.
    ''' </summary>
    Private m_ForcePrimary As Boolean = False
    ''' <summary>
    ''' Starting a century in the past makes any elapsed-time check pass on its first use;
    ''' UpdateDriverInterfaceInfo resets it the same way.
    ''' </summary>
    Private m_LastReconnectTime As DateTime = DateTime.UtcNow.AddYears(-100)
    ''' <summary>
    ''' Throttles the forced-failover failure message. The timer logs it when more than
    ''' ForcedFailoverLogSeconds have passed since this time, or when the clock has moved behind it,
    ''' and starting a century back makes the first check log at once.
    ''' </summary>
    Private m_LastFailoverReconnectTime As DateTime = DateTime.UtcNow.AddYears(-100)
    ''' <summary>
    ''' FirstConnect makes the next rebuild start on the primary settings; the rebuild then records
    ''' Primary or Failover.
    ''' </summary>
    Private m_LastFailoverMode As FailOverState = FailOverState.FirstConnect


    ' These variables are only for internal use
    Private localTimer As New Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' Set while TimerRoutine runs. A tick that finds it set returns at once, so a slow tick, such
    ''' as one with a long bulk write, is not overlapped by the next 30 ms tick.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    ''' <summary>
    ''' Raised by a changed or unreadable settings array, by a tag reload that discards the polling
    ''' manager, by the forced-endpoint setters, and by a failed Connect. The timer clears it just
    ''' before calling Connect.
    ''' </summary>
    Private m_DriverInterfaceParameterHasChanged As Boolean
    ''' <summary>
    ''' Becomes True once a settings array has been read without error. TagConfigChange uses it
    ''' after Shutdown to decide whether a reconnect has settings to use.
    ''' </summary>
    Private m_DriverInterfaceParameterHaveBeenSetOnce As Boolean
    ''' <summary>
    ''' Set at the end of Shutdown and cleared by the next TagConfigChange.
    ''' </summary>
    Private m_HasBeenShutdown As Boolean
    ''' <summary>
    ''' Tells the timer to rebuild the tag requests and delegate map. TagConfigChange sets it, and
    ''' so does the timer after every Connect.
    ''' </summary>
    Private m_TagsHaveChanged As Boolean
    ''' <summary>
    ''' m_SetupInProgress, read and written only under m_SetupGate, lets one thread at a time run
    ''' SetupTagDelegatesInGroup. A pending m_TagsHaveChanged stays set until a thread can take the
    ''' setup.
    ''' </summary>
    Private m_SetupInProgress As Boolean = False
    Private ReadOnly m_SetupGate As New Object()


    ''' <summary>
    ''' Polling rate in seconds, held as a string key, maps to address, which maps to a List of
    ''' runtime address updates with one per tag path reading that address. TagConfigChange builds
    ''' it under its own lock, and SetupTagDelegatesInGroup reads it under the same lock.
    ''' </summary>
    Private PollingList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Address maps to a dictionary of full tag path to runtime address update. The timer uses it
    ''' to fan one polled value out to every tag reading the address, and the write step uses it to
    ''' infer a data type for AUTO writes.
    ''' </summary>
    Private m_AddressesAndDelegates As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Values from OnTagValuesBatchUpdated waiting for the timer, which takes them all at once and
    ''' swaps in an empty queue.
    ''' </summary>
    Private m_DataQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_LastFakeValueUpdateTime As DateTime = DateTime.UtcNow
    ' Change-suppression cache: skip downstream work if value + quality are identical
    ' to the last values written via UpdateValue for this address.
    Private m_LastValues As New Concurrent.ConcurrentDictionary(Of String, Tuple(Of Object, Boolean))
    '  set of DOUBLE tag names we've already warned about (REAL mapping)
    Private m_LREALWarned As New Concurrent.ConcurrentDictionary(Of String, Byte)

#End Region
    ' DIAG
    Private Shared m_DiagOn As Boolean =
        Environment.GetEnvironmentVariable("FEATPERF_AB_SMART_DIAG") = "1"
    ''' <summary>
    ''' Diagnostic counters, added to with Interlocked from the batch handler and swapped back to
    ''' zero at each flush of about one second. They are touched only when m_DiagOn is True.
    ''' </summary>
    Private m_DiagBatches As Long = 0
    Private m_DiagTagsSeen As Long = 0
    Private m_DiagTagsEnq As Long = 0
    Private m_DiagTagsSup As Long = 0
    ''' <summary>
    ''' Accumulated nanoseconds for the whole handler, for the calls to UpdateValue, and for the
    ''' change-detection cache checks.
    ''' </summary>
    Private m_DiagHandlerNs As Long = 0
    Private m_DiagUpdateNs As Long = 0
    Private m_DiagCacheNs As Long = 0
    ''' <summary>
    ''' Time of the last diagnostic flush; a batch arriving one second or more after it prints the
    ''' counters and resets them.
    ''' </summary>
    Private m_DiagLastFlush As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Raw write requests from WriteValue, taken as one snapshot per timer tick.
    ''' </summary>
    Private m_WriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_DeviceReadTags As New Dictionary(Of String, Object)
    Private m_TagsAndAddressesThatHaveBeenAddedBefore As New Dictionary(Of String, Object)
    Private m_DeviceReadItems As New List(Of Object)
    ''' <summary>
    ''' Set by UpdateDeviceReadItems after adding items, and cleared by the timer before it drains
    ''' m_DeviceReadItems, so items added during the drain raise it again for the next tick.
    ''' </summary>
    Private m_DeviceReadItemsAvailable As Boolean = False
    Private m_ItemsForDeviceRead As New Dictionary(Of String, Object)

    ' Polling Group Performance Logging
    Private m_LastPollingStatusLogTime As DateTime = DateTime.UtcNow.AddSeconds(-40)

    ' Memory growth tracking
    Private m_LastMemoryCheckTime As DateTime = DateTime.UtcNow
    Private m_InitialMemoryMB As Long = 0
    Private m_LastMemoryMB As Long = 0
    Private m_MemoryCheckCount As Integer = 0
    Private m_PeakMemoryMB As Long = 0

    ''' <summary>
    ''' Public switch that, together with transaction logging, adds one log line per changed tag
    ''' value in the batch handler and in the timer.
    ''' </summary>
    Public logTagChanges As Boolean = False

    ''' <summary>
    ''' Adds extra read items from any thread. The lock matches the one the timer takes when it
    ''' copies and clears the list.
    ''' </summary>
    Friend Sub UpdateDeviceReadItems(localArrayOfItems As ClassDriverInterfaceTagAndDelegate())
        SyncLock m_DeviceReadItems
            m_DeviceReadItems.AddRange(localArrayOfItems)
        End SyncLock
        ' Raised only after the items are in the list, so a tick that sees the flag finds them
        ' when it takes the lock.
        m_DeviceReadItemsAvailable = True
    End Sub

    ' This routine is to setup the local data structures that hold the initialization data.
    Friend Sub UpdateDriverInterfaceInfo(ByVal DriverInterfaceInfo As Object()) Implements IDriverChannel.UpdateDriverInterfaceInfo
        ' Previous values, kept so each setting can be compared once the array has been read.
        Dim local_Driver As DriverTypes
        Dim local_IPAddress As String
        Dim local_PLCProcessor As ABlogixProcessorTypes
        Dim local_Backplane As Integer
        Dim local_Slot As Integer
        Dim local_Simulate As Boolean
        Dim local_Gateway As Boolean
        Dim local_TransactionTimeout As Integer
        Dim local_ConnectionTimeout As Integer
        Dim local_EnableFailover As Boolean
        Dim local_Failover_IPAddress As String
        Dim local_Failover_Backplane As Integer
        Dim local_Failover_Slot As Integer
        Dim local_WriteLatestValueOnly As Boolean
        Dim local_ReadAfterWrite As Boolean
        Dim local_SingleWrite As Boolean

        ' Reads fixed positions of the settings array: 1 name, 2 driver type, 3 address, 4
        ' processor type, 6 backplane, 7 slot, 8 simulate, 9 gateway, 11 and 12 timeouts, 20 to 23
        ' failover settings, and 29 to 31 write options. Other positions are not read here. Any
        ' change flags a reconnect that the timer carries out; this call never connects.
        Try
            ' Save local copies of previous value for later comparison
            local_Driver = m_Driver
            local_IPAddress = m_IPAddress
            local_PLCProcessor = m_ABLogixProcessorType
            local_Backplane = m_Backplane
            local_Slot = m_Slot
            local_Simulate = m_Simulate
            local_Gateway = m_Gateway
            local_TransactionTimeout = m_TransactionTimeout
            local_ConnectionTimeout = m_ConnectionTimeout
            local_WriteLatestValueOnly = m_WriteLatestValueOnly
            local_ReadAfterWrite = m_ReadAfterWrite
            local_SingleWrite = m_SingleWrite
            local_EnableFailover = m_EnableFailover
            local_Failover_IPAddress = m_Failover_IPAddress
            local_Failover_Backplane = m_Failover_Backplane
            local_Failover_Slot = m_Failover_Slot

            ' Update current values
            If OASLogs.m_LogTransactionsABandSiemens Then OASLogs.LogCustomString("Driver-" & m_Name, "Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo")
            ' The name is replaced before the comparisons and is not compared itself, so a rename
            ' alone does not flag a reconnect.
            m_Name = CType(DriverInterfaceInfo(1), String)
            m_Driver = CType(DriverInterfaceInfo(2), DriverTypes)
            m_IPAddress = CType(DriverInterfaceInfo(3), String)
            m_ABLogixProcessorType = CType(DriverInterfaceInfo(4), ABlogixProcessorTypes)
            m_Backplane = CType(DriverInterfaceInfo(6), Integer)
            m_Slot = CType(DriverInterfaceInfo(7), Integer)
            m_Simulate = CType(DriverInterfaceInfo(8), Boolean)
            m_Gateway = CType(DriverInterfaceInfo(9), Boolean)
            m_TransactionTimeout = CType(DriverInterfaceInfo(11), Integer)
            m_ConnectionTimeout = CType(DriverInterfaceInfo(12), Integer)

            m_EnableFailover = CType(DriverInterfaceInfo(20), Boolean)
            m_Failover_IPAddress = CType(DriverInterfaceInfo(21), String)
            m_Failover_Backplane = CType(DriverInterfaceInfo(22), Integer)
            m_Failover_Slot = CType(DriverInterfaceInfo(23), Integer)

            m_WriteLatestValueOnly = CType(DriverInterfaceInfo(29), Boolean)
            m_ReadAfterWrite = CType(DriverInterfaceInfo(30), Boolean)
            m_SingleWrite = CType(DriverInterfaceInfo(31), Boolean)

            ' Every call, changed or not, rewinds the failover timing and mode, so the next
            ' rebuild, whenever one is flagged, starts from the primary settings unless
            ' ForceFailover applies.
            m_LastReconnectTime = DateTime.UtcNow.AddYears(-100)
            m_LastFailoverReconnectTime = m_LastReconnectTime
            m_LastFailoverMode = FailOverState.FirstConnect

            ' Check if the driver type has changed.  IF anything has change, then set the value to reconnect
            If local_Driver <> m_Driver Then
                m_DriverInterfaceParameterHasChanged = True
                Dim SystemErrorKey As String
                If m_SystemErrorABLogixWriteItemList.Count > 0 Then
                    For Each SystemErrorKey In m_SystemErrorABLogixWriteItemList.Keys
                        OASLogs.LogSystemError(0, False, "ABSmart", m_Name, "Write-" & SystemErrorKey, 1, m_Name & " driver type changed", False, False, "")
                    Next SystemErrorKey
                End If
            End If
            If local_IPAddress <> m_IPAddress Then m_DriverInterfaceParameterHasChanged = True
            If local_PLCProcessor <> m_ABLogixProcessorType Then m_DriverInterfaceParameterHasChanged = True
            If local_Backplane <> m_Backplane Then m_DriverInterfaceParameterHasChanged = True
            ' Example: if only the slot changes from 0 to 2, this block sets the flag once, and
            ' the next tick disposes the components and rebuilds the channel with slot 2.
            If local_Slot <> m_Slot Then m_DriverInterfaceParameterHasChanged = True
            If local_Simulate <> m_Simulate Then m_DriverInterfaceParameterHasChanged = True
            If local_Gateway <> m_Gateway Then m_DriverInterfaceParameterHasChanged = True
            If local_TransactionTimeout <> m_TransactionTimeout Then m_DriverInterfaceParameterHasChanged = True
            If local_ConnectionTimeout <> m_ConnectionTimeout Then m_DriverInterfaceParameterHasChanged = True

            If local_WriteLatestValueOnly <> m_WriteLatestValueOnly Then m_DriverInterfaceParameterHasChanged = True
            If local_ReadAfterWrite <> m_ReadAfterWrite Then m_DriverInterfaceParameterHasChanged = True
            If local_SingleWrite <> m_SingleWrite Then m_DriverInterfaceParameterHasChanged = True

            If local_EnableFailover <> m_EnableFailover Then m_DriverInterfaceParameterHasChanged = True
            If local_Failover_IPAddress <> m_Failover_IPAddress Then m_DriverInterfaceParameterHasChanged = True
            If local_Failover_Backplane <> m_Failover_Backplane Then m_DriverInterfaceParameterHasChanged = True
            If local_Failover_Slot <> m_Failover_Slot Then m_DriverInterfaceParameterHasChanged = True

            ' Marks that a settings array has been read without error at least once.
            m_DriverInterfaceParameterHaveBeenSetOnce = True

            ' An earlier call failed. This successful one logs the recovery and, when OPC errors
            ' go to alarms, queues an inactive alarm with the same key.
            If m_SystemErrorABConfig01 Then
                m_SystemErrorABConfig01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Channel: UpdateDriverInterfaceInfo: OK", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    ' The alarm time follows the host's TimeStampIsUTC setting.
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-001", "OPC", "Communications", 0, m_Name & " Channel: UpdateDriverInterfaceInfo: OK", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-001", "OPC", "Communications", 0, m_Name & " Channel: UpdateDriverInterfaceInfo: OK", False, 0, DateTime.Now, 0, False, True)
                    End If
                    ' The alarm queue is shared with other code, so enqueueing takes its lock.
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If

        Catch ex As Exception
            ' Any cast failure on the array lands here. Fields assigned before the failure keep
            ' their new values, while later fields keep the old ones, so a restart is flagged.
            m_DriverInterfaceParameterHasChanged = True
            ' Only the first failure is logged as a system error; later failures while the latch
            ' is set reach only the transaction log.
            If Not m_SystemErrorABConfig01 Then
                m_SystemErrorABConfig01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 001", 1, "Channel: UpdateDriverInterfaceInfo: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-001", "OPC", "Communications", 0, m_Name & " Channel: UpdateDriverInterfaceInfo: Exception: " & ex.Message, True, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-001", "OPC", "Communications", 0, m_Name & " Channel: UpdateDriverInterfaceInfo: Exception: " & ex.Message, True, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If
            If OASLogs.m_LogTransactionsABandSiemens Then OASLogs.LogCustomString("Driver-" & m_Name, "*** Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo: Exception: " & ex.Message)
        End Try
    End Sub

    ' This routine gets called by the parent OPC Channel Object BEFORE UpdateDriverInterfaceInfo is called
    ' So we don't reconnect or do anything that requires a working connection, if modifing this routine
    ' Just get the ADD/ REMOVE tag list from the parent so we can have all the tags at once when we do connect.
    Friend Sub TagConfigChange(ByVal DevicesForTagsKeys() As String, ByVal DevicesForTagsValues() As ClassDriverInterfaceTagAndDelegate)
        ' Rebuilds PollingList from scratch on each call, so the two arrays must carry the full
        ' tag set rather than a delta. Entries are paired by index, and only entries whose
        ' DataSource is ABSmart are kept.
        Dim localLogString As StringBuilder
        Dim LocalLogFlag As Boolean = False

        If OASLogs.m_LogTransactionsABandSiemens Then
            LocalLogFlag = True
            localLogString = New StringBuilder
            localLogString.AppendLine("TagConfigChange:")
        End If

        ' Emptying the change-detection cache makes the first batch after the reload forward every
        ' value, even unchanged ones, so newly mapped tags receive a value.
        Try
            ' Clear cache at start of each config reload - ensures pollers get full snapshot
            m_LastValues.Clear()
        Catch
        End Try

        Try
            ' After Shutdown, a reload that finds PollingList empty and settings already read
            ' flags a reconnect, so the timer rebuilds the components that Shutdown released.
            If m_HasBeenShutdown Then
                m_HasBeenShutdown = False
                If PollingList.Count = 0 AndAlso m_DriverInterfaceParameterHaveBeenSetOnce Then
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If

            Dim localValuesToStore As Dictionary(Of String, Object)
            ' STEP 1: Properly dispose existing components to ensure clean tag removal
            If m_PollingGroupManager IsNot Nothing Then
                Try
                    Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                    Console.WriteLine($"🗑️ REMOVING EXISTING TAGS FROM DRIVER - {DateTime.Now:HH:mm:ss.fff}")
                    Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

                    ' Log the number of existing tags that will be removed
                    Dim existingTagCount = 0
                    ' The tag count is only for the log lines; a group entry that is Nothing adds
                    ' nothing.
                    For Each kvp In m_PollingGroupManager.PollingGroups
                        If kvp.Value IsNot Nothing Then
                            existingTagCount += kvp.Value.TagCount
                        End If
                    Next
                    Console.WriteLine($"   Existing tags in driver: {existingTagCount}")
                    Console.WriteLine($"   New tags to be added: {DevicesForTagsKeys.GetLength(0)}")
                    OASLogs.LogCustomString("Driver-" & m_Name, $"TagConfigChange: Removing {existingTagCount} existing tags, will add {DevicesForTagsKeys.GetLength(0)} new tags")

                    ' Clear all tags from polling manager - this properly resets all groups
                    Console.WriteLine("   Clearing all tags from PollingGroupManager...")
                    ' Blocks this thread until the manager's asynchronous clear completes, before
                    ' the handlers are removed and the manager is disposed.
                    m_PollingGroupManager.ClearAllTags().GetAwaiter().GetResult()
                    Console.WriteLine($"   ✅ All tags cleared from driver")

                    ' Properly dispose of the polling group manager
                    Console.WriteLine("   Removing event handlers...")
                    ' Handlers are removed group by group so batches from old groups stop reaching
                    ' OnTagValuesBatchUpdated. A failed removal is only reported and does not stop
                    ' the teardown.
                    For Each group In m_PollingGroupManager.PollingGroups.Values
                        Try
                            RemoveHandler group.TagValuesBatchUpdated, AddressOf OnTagValuesBatchUpdated
                        Catch ex As Exception
                            Console.WriteLine($"      Warning: Could not remove handler: {ex.Message}")
                        End Try
                    Next

                    Console.WriteLine("   Disposing PollingGroupManager...")
                    Try
                        RemoveHandler m_PollingGroupManager.Warning, AddressOf OnWarning
                        RemoveHandler m_PollingGroupManager.Info, AddressOf OnInfo
                        RemoveHandler m_PollingGroupManager.Error, AddressOf OnError

                        ' Disposed only when the type implements IDisposable.
                        If TypeOf m_PollingGroupManager Is IDisposable Then
                            DirectCast(m_PollingGroupManager, IDisposable).Dispose()
                        End If
                    Catch ex As Exception
                        Console.WriteLine($"      Warning during disposal: {ex.Message}")
                    End Try

                    m_PollingGroupManager = Nothing
                    Console.WriteLine("   ✅ PollingGroupManager disposed")

                    ' Give GC a chance to clean up unmanaged resources
                    Try
                        ' The two collections around WaitForPendingFinalizers let objects released
                        ' by finalizers in the first pass be collected in the second. Failures
                        ' here are ignored.
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        GC.Collect()
                    Catch
                    End Try

                    ' Mark for reconnection so we create a fresh connection
                    m_DriverInterfaceParameterHasChanged = True
                    Console.WriteLine($"   📌 Marked for reconnection (existingTagsBeforeDispose={existingTagCount})")
                    Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                    Console.WriteLine("✅ TAG REMOVAL COMPLETE")
                    Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                    OASLogs.LogCustomString("Driver-" & m_Name, $"All existing tags removed from driver - ready for new configuration (priorTagCount={existingTagCount})")
                Catch ex As Exception
                    Console.WriteLine($"   ❌ ERROR during tag removal: {ex.Message}")
                    OASLogs.LogCustomString("Driver-" & m_Name, $"ERROR during tag removal: {ex.Message}")
                    ' Force cleanup even on error
                    m_PollingGroupManager = Nothing
                    m_DriverInterfaceParameterHasChanged = True
                End Try
            Else
                Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                Console.WriteLine("ℹ️ NO EXISTING POLLING - First time setup")
                Console.WriteLine($"   New tags to be added: {DevicesForTagsKeys.GetLength(0)}")
                Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            End If

            ' STEP 2: Clear local tracking structures before adding new tags
            Console.WriteLine("   Clearing local tracking structures...")
            ' Emptying the delegate map now means that, until the timer rebuilds it, queued values
            ' for any address find no delegate and are dropped.
            m_AddressesAndDelegates.Clear()

            ' STEP 3: Prepare NEW configuration - set flag for reconnection with new tags
            SyncLock PollingList
                ' The lock is held for the whole rebuild, so SetupTagDelegatesInGroup, which takes
                ' the same lock, cannot see a half-filled list.
                PollingList.Clear()
                For index = 0 To DevicesForTagsKeys.GetLength(0) - 1
                    Dim FullTagPath As String = DevicesForTagsKeys(index)
                    ' The arrays are paired by index, so the values array must be at least as long
                    ' as the keys array.
                    Dim LocalDriverInterfaceTagAndDelegate As ClassDriverInterfaceTagAndDelegate = DevicesForTagsValues(index)
                    If LocalDriverInterfaceTagAndDelegate.DataSource = ClassParameter.ParameterSourceType.ABSmart Then
                        ' DriverInterfaceData layout for these entries: 1 goes to the runtime
                        ' address update as an integer, 2 is the address, 3 the polling rate in
                        ' seconds, 4 the element count and 5 the data type used for writes.
                        Dim Address = CType(LocalDriverInterfaceTagAndDelegate.DriverInterfaceData(2), String)
                        Dim PollingRate = CType(LocalDriverInterfaceTagAndDelegate.DriverInterfaceData(3), Double)
                        Dim localAddressValueList As List(Of Object)
                        Dim newAddressForPolling As ClassDriverInterfaceABLogixRuntimeAddressUpdate
                        ' ABSmart entries leave the slot at 0.
                        Dim localSlotNumber As Integer = 0
                        Dim localElementNumber As Integer = 1
                        Dim DataTypeForWrites As ClassOASProperties.DataTypeTypes
                        If LocalDriverInterfaceTagAndDelegate.DataSource = ClassParameter.ParameterSourceType.Siemens Then
                            localSlotNumber = CType(LocalDriverInterfaceTagAndDelegate.DriverInterfaceData(4), Integer)
                            localElementNumber = CType(LocalDriverInterfaceTagAndDelegate.DriverInterfaceData(5), Integer)
                            DataTypeForWrites = CType(LocalDriverInterfaceTagAndDelegate.DriverInterfaceData(6), ClassOASProperties.DataTypeTypes)
                        Else
                            localElementNumber = CType(LocalDriverInterfaceTagAndDelegate.DriverInterfaceData(4), Integer)
                            DataTypeForWrites = CType(LocalDriverInterfaceTagAndDelegate.DriverInterfaceData(5), ClassOASProperties.DataTypeTypes)
                        End If
                        ' PollingRate is a Double used as a string key, which
                        ' SetupTagDelegatesInGroup converts back. Example: tags P1 and P2 at 0.5 s
                        ' on address A and P3 at 1 s on A give keys for 0.5 and 1; the 0.5 entry
                        ' maps A to [P1, P2] and the 1 entry maps A to [P3].
                        If PollingList.ContainsKey(PollingRate) Then
                            localValuesToStore = CType(PollingList(PollingRate), Dictionary(Of String, Object))
                        Else
                            localValuesToStore = New Dictionary(Of String, Object)
                            PollingList.Add(PollingRate, localValuesToStore)
                        End If
                        ' Several tag paths may read one address at one rate, and each gets its
                        ' own entry in the list.
                        If localValuesToStore.ContainsKey(Address) Then
                            localAddressValueList = CType(localValuesToStore(Address), List(Of Object))
                        Else
                            localAddressValueList = New List(Of Object)
                            localValuesToStore.Add(Address, localAddressValueList)
                        End If

                        ' Each update object carries the address, element count, slot, tag path,
                        ' write data type and the host's value delegate, which is how polled
                        ' values reach the tag later.
                        newAddressForPolling = New ClassDriverInterfaceABLogixRuntimeAddressUpdate(LocalDriverInterfaceTagAndDelegate.DriverInterface, Address, CType(LocalDriverInterfaceTagAndDelegate.DriverInterfaceData(1), Integer), localSlotNumber, localElementNumber, LocalDriverInterfaceTagAndDelegate.FullTagPath, CInt(DataTypeForWrites))
                        newAddressForPolling.UpdateDelegate = LocalDriverInterfaceTagAndDelegate.DelegateForValueUpdate
                        localAddressValueList.Add(newAddressForPolling)
                        If LocalLogFlag Then localLogString.Append(" FullTagPath: " & LocalDriverInterfaceTagAndDelegate.FullTagPath & " Address: " & Address)
                        ' The key is tag path and address joined together. A pair is pushed to bad
                        ' quality only the first time this object sees it, so repeated reloads do
                        ' not turn existing tags bad while they wait for fresh values. This class
                        ' only adds to that dictionary.
                        If Not m_TagsAndAddressesThatHaveBeenAddedBefore.ContainsKey(LocalDriverInterfaceTagAndDelegate.FullTagPath & Address) Then
                            m_TagsAndAddressesThatHaveBeenAddedBefore.Add(LocalDriverInterfaceTagAndDelegate.FullTagPath & Address, Address)
                            'Set the value to a bad quality
                            newAddressForPolling.UpdateValue(Nothing, DateTime.Now, False)
                            If LocalLogFlag Then localLogString.AppendLine(" Setting Tag to bad quality on initial change.")
                        Else
                            If LocalLogFlag Then localLogString.AppendLine("")
                        End If
                    End If
                Next
            End SyncLock

            ' The printed count covers all supplied entries, including those skipped for another
            ' data source.
            Console.WriteLine($"   New configuration prepared: {DevicesForTagsKeys.GetLength(0)} tags")
            OASLogs.LogCustomString("Driver-" & m_Name, $"New configuration: {DevicesForTagsKeys.GetLength(0)} tags prepared for driver")

            ' Note, do not try to add the tags to the PollingGroupManager here.
            ' If this driver is not initialized or disconnected, obviously you can't add the tags.
            ' So m_DriverInterfaceParameterHasChanged will evetually leads to a reconnect and then Setup will occur
            m_TagsHaveChanged = True

            ' A successful reload clears the Configuration - 002 latch.
            If m_SystemErrorABConfig02 Then
                m_SystemErrorABConfig02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "Channel: TagConfigChange: OK", False, False, "")
            End If
        Catch ex As Exception
            If Not m_SystemErrorABConfig02 Then
                m_SystemErrorABConfig02 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 002", 2, "Channel: TagConfigChange: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
            If OASLogs.m_LogTransactionsABandSiemens Then OASLogs.LogCustomString("Driver-" & m_Name, "*** Driver Interface: " & m_Name & " TagConfigChange: Exception: " & ex.Message)

        End Try
        ' The per-tag log collected above is written once at the end, after the lock is released.
        If LocalLogFlag Then
            OASLogs.LogCustomString("Driver-" & m_Name, localLogString.ToString)
        End If
    End Sub
#Region "Setup"
    ''' <summary>
    ''' Turns PollingList into one TagRequest per tag path and rebuilds m_AddressesAndDelegates from
    ''' the same entries. It then replaces the manager's tags with the new requests and subscribes
    ''' to every resulting group. It runs on the timer thread under the m_SetupGate claim, normally
    ''' right after Connect. If no manager exists, the map is still rebuilt but nothing is sent to
    ''' the controller.
    ''' </summary>
    Private Sub SetupTagDelegatesInGroup()
        ' Diagnostic: Log that setup is starting
        Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
        Console.WriteLine($"🔧 SETUP TAG DELEGATES IN GROUP - {DateTime.Now:HH:mm:ss.fff}")
        Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

        Dim LocalLogFlag As Boolean = False
        Dim LocalLogString As StringBuilder
        If OASLogs.m_LogTransactionsABandSiemens Then
            LocalLogFlag = True
            LocalLogString = New StringBuilder
            LocalLogString.AppendLine("SetupTagDelegatesInGroup:")
        End If

        Try
            ' Both maps are rebuilt only from PollingList below, so entries registered by any
            ' other path, such as device read items, are removed here.
            m_ItemsForDeviceRead.Clear()
            m_AddressesAndDelegates.Clear()
            Console.WriteLine("   Cleared existing delegates")

            ' Build list of TagRequests for the new PollingGroupManager
            Dim tagRequests As New List(Of TagRequest)
            Dim addedTagCount As Integer = 0

            SyncLock PollingList
                Console.WriteLine($"   Processing {PollingList.Count} polling groups...")
                For Each PollingGroup As KeyValuePair(Of String, Object) In PollingList
                    Try
                        ' Converts the seconds key to whole milliseconds, and VB rounds on the
                        ' Integer assignment. Example: key 0.25 becomes 250 ms and key 1 becomes
                        ' 1000 ms.
                        Dim Rate As Integer = CType(PollingGroup.Key, Double) * 1000  ' Convert to milliseconds
                        Dim localDevice As Dictionary(Of String, Object) = CType(PollingGroup.Value, Dictionary(Of String, Object))
                        For Each Address As KeyValuePair(Of String, Object) In localDevice
                            Dim AddressToPoll As String = Address.Key
                            Try
                                Dim localDriverInterfaceABLogixRuntimeAddressUpdateList As List(Of Object) = CType(Address.Value, List(Of Object))
                                ' The loop casts every list item to a runtime address update; a
                                ' failed cast skips the rest of this address and is logged.
                                For Each DriverInterfaceABLogixRuntimeAddressUpdate As ClassDriverInterfaceABLogixRuntimeAddressUpdate In localDriverInterfaceABLogixRuntimeAddressUpdateList
                                    ' Convert OAS data type to PLC data type
                                    Dim requestDataType As PlcDataType = ConvertToPlcDataType(CType(DriverInterfaceABLogixRuntimeAddressUpdate.TagDataType, ClassOASProperties.DataTypeTypes), AddressToPoll)

                                    ' Create TagRequest for new architecture
                                    Dim newTagRequest As New TagRequest(AddressToPoll, requestDataType, Rate)
                                    ' One request per tag path, so an address read by two tag
                                    ' paths at the same rate yields two requests; grouping them is
                                    ' left to the manager.
                                    tagRequests.Add(newTagRequest)
                                    addedTagCount += 1

                                    ' Log tag details only when logging enabled
                                    If LocalLogFlag Then
                                        LocalLogString.AppendLine($" Tag: {AddressToPoll}, Type: {requestDataType}, Rate: {Rate}ms")
                                    End If

                                    ' Existing delegate registration logic
                                    If m_AddressesAndDelegates.ContainsKey(AddressToPoll) Then
                                        ' A later entry for the same tag path and address replaces
                                        ' the earlier one, so each path holds at most one update
                                        ' object per address.
                                        Dim localFullTagPathCollection As Dictionary(Of String, Object) = CType(m_AddressesAndDelegates(AddressToPoll), Dictionary(Of String, Object))
                                        If localFullTagPathCollection.ContainsKey(DriverInterfaceABLogixRuntimeAddressUpdate.FullTagPath) Then
                                            localFullTagPathCollection(DriverInterfaceABLogixRuntimeAddressUpdate.FullTagPath) = DriverInterfaceABLogixRuntimeAddressUpdate
                                        Else
                                            localFullTagPathCollection.Add(DriverInterfaceABLogixRuntimeAddressUpdate.FullTagPath, DriverInterfaceABLogixRuntimeAddressUpdate)
                                        End If
                                    Else
                                        ' The first tag path for an address creates its inner map.
                                        Dim localFullTagPathCollection As New Dictionary(Of String, Object)
                                        localFullTagPathCollection.Add(DriverInterfaceABLogixRuntimeAddressUpdate.FullTagPath, DriverInterfaceABLogixRuntimeAddressUpdate)
                                        m_AddressesAndDelegates.Add(AddressToPoll, localFullTagPathCollection)
                                    End If
                                Next
                            Catch ex As Exception
                                ' A bad address is logged and skipped, and the remaining addresses
                                ' still get requests.
                                Console.WriteLine($"   ❌ ERROR processing address {AddressToPoll}: {ex.Message}")
                                OASLogs.LogCustomString("Driver-" & m_Name, $"ERROR processing address {AddressToPoll}: {ex.Message}")
                            End Try
                        Next
                    Catch ex As Exception
                        Console.WriteLine($"   ❌ ERROR in polling group: {ex.Message}")
                    End Try
                Next
            End SyncLock

            Console.WriteLine($"   Total tags: {addedTagCount}")
            Console.WriteLine($"   Delegates registered: {m_AddressesAndDelegates.Count}")
            OASLogs.LogCustomString("Driver-" & m_Name, $"Tag Summary: Total={addedTagCount}, Delegates={m_AddressesAndDelegates.Count}")

            ' IDEMPOTENCY: Clear existing polling groups before adding new tags
            ' This prevents duplicate polling groups when repeated config reloads
            ' cause SetupTagDelegatesInGroup() to run multiple times with the same tag set.
            If m_PollingGroupManager IsNot Nothing AndAlso tagRequests.Count > 0 Then
                ' With an empty request list the existing groups are left untouched, and with no
                ' manager nothing is sent; in both cases only the log records it.
                Try
                    ' Check if there are already existing groups
                    If m_PollingGroupManager.PollingGroups.Count > 0 Then
                        Dim existingGroupCount = m_PollingGroupManager.PollingGroups.Count
                        OASLogs.LogCustomString("Driver-" & m_Name, $"[IDEMPOTENT] Clearing {existingGroupCount} existing polling groups before re-adding {tagRequests.Count} tags")

                        ' Clear all existing tags first to start with a clean slate
                        m_PollingGroupManager.ClearAllTags().GetAwaiter().GetResult()
                    End If

                    Console.WriteLine("   ━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                    Console.WriteLine($"   📋 Adding {tagRequests.Count} tags to PollingGroupManager...")
                    Console.WriteLine("      (Driver will handle sorting, grouping, and type separation)")

                    OASLogs.LogCustomString("Driver-" & m_Name, $"Adding {tagRequests.Count} tags - driver will handle optimization")

                    ' Diagnostic: Summary before AddTags call
                    Console.WriteLine($"   Total tags: {addedTagCount}")
                    Console.WriteLine($"   Delegates registered: {m_AddressesAndDelegates.Count}")
                    Console.WriteLine("   ━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

                    ' DIAGNOSTIC: Show polling rate distribution
                    Console.WriteLine("   📋 DIAGNOSTIC: Polling Rate Distribution")
                    Console.WriteLine("   ━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                    ' Counts requests per millisecond rate for the console only. Example: 300
                    ' requests at 500 ms and 20 at 1000 ms print as two lines, ordered by rate.
                    Dim rateDistribution As New Dictionary(Of Integer, Integer)
                    For Each req In tagRequests
                        If Not rateDistribution.ContainsKey(req.PollingRate) Then
                            rateDistribution(req.PollingRate) = 0
                        End If
                        rateDistribution(req.PollingRate) += 1
                    Next
                    For Each kvp In rateDistribution.OrderBy(Function(x) x.Key)
                        Console.WriteLine($"      {kvp.Key}ms: {kvp.Value} tags")
                    Next
                    Console.WriteLine("   ━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

                    OASLogs.LogCustomString("Driver-" & m_Name, $"Tag Summary: Total={addedTagCount}, Delegates={m_AddressesAndDelegates.Count}")

                    ' Add tags to the new polling group manager
                    ' The driver will:
                    ' 1. Separate tags by type (scalar vs array, discrete vs non-discrete)
                    ' 2. Sort by polling rate and address
                    ' 3. Create optimal polling groups
                    m_PollingGroupManager.AddTags(tagRequests).GetAwaiter().GetResult()

                    Console.WriteLine("   ✅ All tags added successfully!")
                    Console.WriteLine("   ━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                    Console.WriteLine($"   Polling Groups Created: {m_PollingGroupManager.PollingGroups.Count}")
                    OASLogs.LogCustomString("Driver-" & m_Name, $"Tags added successfully. Created {m_PollingGroupManager.PollingGroups.Count} polling groups.")

                    ' Subscribe to batch updates from the polling group manager
                    Dim handlerCount As Integer = 0
                    ' Groups exist only after AddTags, so subscription happens here. Removing
                    ' before adding leaves a group that survived an earlier setup with exactly one
                    ' handler.
                    For Each group In m_PollingGroupManager.PollingGroups.Values
                        ' Unsubscribe first to prevent duplicate handlers
                        RemoveHandler group.TagValuesBatchUpdated, AddressOf OnTagValuesBatchUpdated
                        AddHandler group.TagValuesBatchUpdated, AddressOf OnTagValuesBatchUpdated
                        handlerCount += 1
                    Next
                    Console.WriteLine($"   Event handlers attached: {handlerCount}")

                Catch ex As Exception
                    ' The rethrow sends the failure to the outer handler, which raises the
                    ' Configuration - 003 latch. The timer has already cleared m_TagsHaveChanged,
                    ' so setup runs again only after another tag change or reconnect.
                    Console.WriteLine($"   ❌ FAILED to add tags: {ex.Message}")
                    OASLogs.LogCustomString("Driver-" & m_Name, $"FAILED to add tags: {ex.Message}")
                    Throw ' Re-throw to prevent incomplete state
                End Try
            Else
                If addedTagCount = 0 Then
                    Console.WriteLine("   ⚠️ No tags to add")
                End If
            End If

            ' Diagnostic: Setup complete notification
            Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            Console.WriteLine("✅ SETUP COMPLETE")
            Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            Console.WriteLine()

            ' A successful setup clears the Configuration - 003 latch.
            If m_SystemErrorABConfig03 Then
                m_SystemErrorABConfig03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")
            End If
        Catch ex As Exception
            Console.WriteLine($"❌ SETUP FAILED: {ex.Message}")
            If Not m_SystemErrorABConfig03 Then
                m_SystemErrorABConfig03 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If

        End Try
        If LocalLogFlag Then OASLogs.LogCustomString("Driver-" & m_Name, LocalLogString.ToString)
    End Sub
#End Region

    ' Handle batch updates from the new polling group manager
    Private Sub OnTagValuesBatchUpdated(batch As TagValueBatch)
        ' DIAG
        Dim sw As Stopwatch = Nothing
        ' The stopwatch and batch count exist only when diagnostics are on, keeping timing calls
        ' off the normal path.
        If m_DiagOn Then
            sw = Stopwatch.StartNew()
            Interlocked.Increment(m_DiagBatches)
        End If

        Try
            ' Each key becomes the TagName of a queued value, which the timer looks up in
            ' m_AddressesAndDelegates, so only keys equal to a registered address are delivered.
            Dim updateCount As Integer = CType(batch.TagValues, Dictionary(Of String, Object)).Count
            Dim enqueuedCount As Integer = 0

            If OASLogs.m_LogTransactionsABandSiemens Then
                OASLogs.LogCustomString("Driver-" & m_Name,
                    $"📥 Batch received: {updateCount} tags")
            End If

            For Each kvp In CType(batch.TagValues, Dictionary(Of String, Object))
                Dim fullTagPath As String = kvp.Key
                Dim value As Object = kvp.Value
                ' Quality is True only when the batch lists the key with Good quality; a missing
                ' quality entry counts as bad.
                Dim quality As Boolean = If(batch.TagQualities.ContainsKey(fullTagPath) AndAlso
                                            batch.TagQualities(fullTagPath) = TagQuality.Good, 1, 0)
                ' DIAG
                If m_DiagOn Then Interlocked.Increment(m_DiagTagsSeen)

                ' CHANGE DETECTION: Skip enqueue if value + quality identical
                '  This eliminates no-op work downstream (convert, lookup, dispatch, delegate).
                Dim tDiag As Long = 0
                If m_DiagOn Then tDiag = Stopwatch.GetTimestamp()
                Dim lastVal As Tuple(Of Object, Boolean) = Nothing
                Dim shouldEnqueue As Boolean = True
                ' Suppression needs both quality and value to match the cached pair. Object.Equals
                ' compares boxed numbers of the same type and strings by value, so a repeated 42
                ' is dropped, while arrays compare by reference and a new array instance is
                ' forwarded. A tag that goes bad and then returns with its old value is forwarded
                ' both times.
                If m_LastValues.TryGetValue(fullTagPath, lastVal) Then
                    If lastVal.Item2 = quality AndAlso Object.Equals(lastVal.Item1, value) Then
                        shouldEnqueue = False
                    End If
                End If

                If Not shouldEnqueue Then
                    If m_DiagOn Then
                        Interlocked.Increment(m_DiagTagsSup)
                        Interlocked.Add(m_DiagCacheNs, NsFromTicks(Stopwatch.GetTimestamp() - tDiag))
                    End If
                    Continue For
                End If

                ' The cache is updated before the value is queued, so a later batch for the same
                ' key compares against this value.
                m_LastValues(fullTagPath) = Tuple.Create(value, quality)
                If m_DiagOn Then
                    Interlocked.Increment(m_DiagTagsEnq)
                    Interlocked.Add(m_DiagCacheNs, NsFromTicks(Stopwatch.GetTimestamp() - tDiag))
                End If

                ' Timestamp only when we are about to enqueue
                Dim localTimeStampAsDateTime As DateTime = If(TimeStampIsUTC, DateTime.UtcNow, DateTime.Now)

                If OASLogs.m_LogTransactionsABandSiemens AndAlso logTagChanges Then
                    Dim valueStr As String = If(value IsNot Nothing, value.ToString(), "NULL")
                    OASLogs.LogCustomString("Driver-" & m_Name,
                        $"   📌 Tag: {fullTagPath} | Value: {valueStr} | Quality: {quality}")

                End If

                ' Convert value and update
                Dim convertedValue As Object = ConvertTagValue(fullTagPath, value, quality)
                ' DIAG
                Dim tUpdate As Long = 0
                If m_DiagOn Then tUpdate = Stopwatch.GetTimestamp()
                ' Queues the value for the timer rather than calling delegates here, so host
                ' delegates are invoked by the timer routine and not from this handler.
                UpdateValue(fullTagPath, convertedValue, localTimeStampAsDateTime, quality)

                ' DIAG
                If m_DiagOn Then Interlocked.Add(m_DiagUpdateNs, NsFromTicks(Stopwatch.GetTimestamp() - tUpdate))
                enqueuedCount += 1
            Next

            If OASLogs.m_LogTransactionsABandSiemens Then
                OASLogs.LogCustomString("Driver-" & m_Name,
                    $"   Enqueued {enqueuedCount} of {updateCount} (skipped {updateCount - enqueuedCount} unchanged)")
            End If
        Catch ex As Exception
            ' A failure ends processing of the rest of this batch. Values already queued stay
            ' queued, and their cache entries stay updated.
            OASLogs.LogCustomString("Driver-" & m_Name,
                $"❌ Batch update error: {ex.Message}")
        End Try

        ' DIAG
        If m_DiagOn Then
            sw.Stop()
            ' TimeSpan ticks are 100 ns each, so multiplying by 100 gives nanoseconds, matching
            ' the other counters.
            Interlocked.Add(m_DiagHandlerNs, sw.Elapsed.Ticks * 100)
            Dim nowDiag As DateTime = DateTime.UtcNow
            ' Flushes at most about once a second. Example: b=20, e=400, un=2,000,000 ns and
            ' hn=30,000,000 ns print handler=30.0ms (1.50ms/batch) and update=2.0ms
            ' (avg=5.0us/tag).
            If (nowDiag - m_DiagLastFlush).TotalSeconds >= 1.0 Then
                ' Exchange reads and zeroes each counter in one step, so an increment from a
                ' concurrent batch lands in either this report or the next.
                Dim b = Interlocked.Exchange(m_DiagBatches, 0)
                Dim s = Interlocked.Exchange(m_DiagTagsSeen, 0)
                Dim e = Interlocked.Exchange(m_DiagTagsEnq, 0)
                Dim sp = Interlocked.Exchange(m_DiagTagsSup, 0)
                Dim hn = Interlocked.Exchange(m_DiagHandlerNs, 0)
                Dim un = Interlocked.Exchange(m_DiagUpdateNs, 0)
                Dim cn = Interlocked.Exchange(m_DiagCacheNs, 0)
                m_DiagLastFlush = nowDiag
                Dim hMs As Double = hn / 1000000.0
                Dim uMs As Double = un / 1000000.0
                Dim cMs As Double = cn / 1000000.0
                ' The averages fall back to 0 when there were no batches or no forwarded tags,
                ' avoiding a division by zero.
                Dim uAvgUs As Double = If(e > 0, (un / 1000.0) / e, 0)
                Dim hAvgMs As Double = If(b > 0, hMs / b, 0)
                Console.WriteLine($"[AB-SMART-DIAG {nowDiag:HH:mm:ss}] batches={b} tagsSeen={s} enq={e} sup={sp} | handler={hMs:F1}ms ({hAvgMs:F2}ms/batch) update={uMs:F1}ms (avg={uAvgUs:F1}us/tag) cache={cMs:F1}ms")
            End If
        End If
    End Sub

    Private Shared Function NsFromTicks(ticks As Long) As Long
        ' Rounds ticks times nanoseconds-per-tick to a Long with CLng; at 100 ns per tick, 37
        ' ticks give 3,700 ns.
        Return CLng(ticks * StopwatchTicksPerNs)
    End Function
    ' Convert raw tag value based on data type
    Private Function ConvertTagValue(tagName As String, rawValue As Object, quality As Boolean) As Object
        ' Bad quality and a missing value both become Nothing; good values are returned as
        ' received.
        If Not quality OrElse rawValue Is Nothing Then
            Return Nothing
        End If

        Try
            ' The driver should already be providing correctly typed values
            ' But we can add additional conversion logic here if needed
            Return rawValue
        Catch ex As Exception
            OASLogs.LogCustomString("Driver-" & m_Name,
                $"Value conversion error for tag '{tagName}': {ex.Message}")
            Return rawValue
        End Try
    End Function

    ' map an OAS data-type choice to the driver's PlcDataType enum
    ' localAddress parameter for error messages
    Private Function ConvertToPlcDataType(oasDataType As ClassOASProperties.DataTypeTypes, Optional localAddress As String = "") As PlcDataType

        ' Maps the host's data type to the request type used for polling requests and for writes.
        ' Any type not listed falls back to DINT and logs a warning on every call.
        Dim PlcDataTypeAux As PlcDataType = PlcDataType.DINT
        Select Case oasDataType

            '──────── digital & integer forms ────────
            Case ClassOASProperties.DataTypeTypes.LogicalDiscrete
                PlcDataTypeAux = PlcDataType.[BOOL]

            Case ClassOASProperties.DataTypeTypes.IntegerNumber
                PlcDataTypeAux = PlcDataType.DINT

            '──────── reals ────────
            Case ClassOASProperties.DataTypeTypes.SingleFloat
                PlcDataTypeAux = PlcDataType.REAL

            Case ClassOASProperties.DataTypeTypes.DoubleFloat
                ' LREAL not supported – map to REAL
                If m_LREALWarned.TryAdd(localAddress, Nothing) Then
                    OASLogs.LogCustomString("Driver-" & m_Name,
                        $"WARNING: DoubleFloat mapped to REAL (LREAL not supported) for tag {localAddress}")
                End If
                PlcDataTypeAux = PlcDataType.REAL


            '──────── small integers ────────
            Case ClassOASProperties.DataTypeTypes.ShortInteger   ' INT16
                PlcDataTypeAux = PlcDataType.INT

            Case ClassOASProperties.DataTypeTypes.LongInteger    ' INT64

                PlcDataTypeAux = PlcDataType.LINT

            Case ClassOASProperties.DataTypeTypes.ByteInteger   ' UINT8
                PlcDataTypeAux = PlcDataType.SINT

            Case ClassOASProperties.DataTypeTypes.SByteInteger   ' signed 8-bit
                PlcDataTypeAux = PlcDataType.SINT

            '──────── unsigned integers ────────
            Case ClassOASProperties.DataTypeTypes.UIntegerNumber ' UINT32
                PlcDataTypeAux = PlcDataType.UDINT

            Case ClassOASProperties.DataTypeTypes.ULongInteger   ' UINT64
                PlcDataTypeAux = PlcDataType.ULINT

            Case ClassOASProperties.DataTypeTypes.UShortInteger  ' UINT16
                PlcDataTypeAux = PlcDataType.UDINT

            '——————— text strings ———————
            Case ClassOASProperties.DataTypeTypes.TextString
                PlcDataTypeAux = PlcDataType.STR


            '──────── fallback ────────
            Case Else
                OASLogs.LogCustomString("Driver-" & m_Name,
                    $"WARNING: Unmapped OAS data type {oasDataType}, defaulting to DINT")
                PlcDataTypeAux = PlcDataType.DINT
        End Select
        Return PlcDataTypeAux
    End Function

    ''' <summary>
    ''' Wraps the value in a ClassHoldValue, using the timestamp for both time fields, and queues it
    ''' for the timer. The lock is taken on the queue field because the timer replaces that field
    ''' with a new queue under the same lock. Any failure is discarded, so that value is lost
    ''' without a log entry.
    ''' </summary>
    Private Sub UpdateValue(ByVal Address As String, ByVal Value As Object, ByVal TimeStamp As DateTime, ByVal Quality As Boolean)
        Try
            Dim ValueToHold As New ClassHoldValue(Address, Value, Quality, TimeStamp, 192, TimeStamp)

            ' Enqueue the value
            SyncLock m_DataQueue
                m_DataQueue.Enqueue(ValueToHold)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only queues the request array for the timer, which reads it by position: 2 address, 4 value,
    ''' 5 data type with Nothing meaning AUTO, 11 flag for OPC UA completion data in 12, 13 quality
    ''' delegate, and 14 flag for result tracking with index in 15 and id in 16.
    ''' </summary>
    Friend Sub WriteValue(ByVal DriverSpecificInfo As Object()) Implements IDriverChannel.WriteValue
        SyncLock m_WriteValuesQueue
            ' Locked because the timer copies and clears this queue as one step under the same
            ' lock.
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
        End SyncLock
    End Sub

#Region "Timer Routine"
    ''' <summary>
    ''' Runs every 30 ms on a thread-pool thread and, in order, does the periodic performance logs,
    ''' the forced-failover warning, a rebuild when settings changed, tag setup, queued writes,
    ''' delivery of queued values and registration of extra read items. Writes and value delivery
    ''' need a license, or a license scan that has not yet run. CurrentStep records the last stage
    ''' reached, and the outer handler includes it in the Communications - 001 error.
    ''' </summary>
    Private Sub TimerRoutine(ByVal State As Object)
        Dim LocalLogFlag As Boolean = False
        Dim LocalLogString As StringBuilder
        Dim CurrentStep As Integer = 0
        If Not m_InTimerRoutine Then
            m_InTimerRoutine = True
            If OASLogs.m_LogTransactionsABandSiemens Then
                LocalLogFlag = True
                LocalLogString = New StringBuilder
            End If
            Try
                Dim utcNow As DateTime = DateTime.UtcNow
                ' One UtcNow reading serves every interval check in this tick, and localNow
                ' follows the host's TimeStampIsUTC setting.
                Dim localNow As DateTime = If(TimeStampIsUTC, utcNow, DateTime.Now)

                CurrentStep = 1
                Dim TimeString As String = localNow.ToString("HH:mm:ss.fff")

                ' Polling Group Performance Logging (every 60 seconds) - WITH PROTECTION
                If OASLogs.m_LogTransactionsABandSiemens AndAlso m_PollingGroupManager IsNot Nothing Then
                    ' The performance reports reuse ForcedFailoverLogSeconds as their 60-second
                    ' interval. Because the start value is 40 s in the past, the first report
                    ' comes about 20 s after construction.
                    Dim timeSinceLastStatusLog As TimeSpan = utcNow.Subtract(m_LastPollingStatusLogTime)
                    If timeSinceLastStatusLog.TotalSeconds >= ForcedFailoverLogSeconds Then
                        Try
                            ' Log to console/logs (existing comprehensive method)
                            LogPollingGroupPerformanceMetrics()
                            ' Log new performance overview
                            LogPerformanceOverview()
                            ' Log adaptive throttling status
                            LogAdaptiveThrottling()
                            ' Log quality manager status
                            LogQualityManager()
                            ' Log memory & threading
                            LogMemoryAndThreading()
                            'Log CIP communication statistics
                            LogCipCommunications()

                            ' The timestamp moves only when no exception escapes the six reports,
                            ' so a failure makes the next tick try again.
                            m_LastPollingStatusLogTime = utcNow
                        Catch ex As Exception
                            ' Log the actual error from the logging methods
                            OASLogs.LogCustomString("Driver-" & m_Name, $"❌ Error calling LogPollingGroupPerformanceMetrics: {ex.Message}")
                        End Try
                    End If

                    ' Memory growth check
                    Dim timeSinceLastMemoryCheck As TimeSpan = utcNow.Subtract(m_LastMemoryCheckTime)
                    ' The memory check shares the same 60-second interval, and its output method
                    ' has an empty body.
                    If timeSinceLastMemoryCheck.TotalSeconds >= ForcedFailoverLogSeconds Then
                        OutputMemoryGrowthToConsole()
                        m_LastMemoryCheckTime = utcNow
                    End If
                End If

                ' Warns while a forced failover is in effect but the channel is not connected and
                ' no rebuild is pending.
                If m_ForceFailover AndAlso m_EnableFailover AndAlso m_UseFailoverSettings AndAlso Not m_DriverInterfaceParameterHasChanged AndAlso Not IsConnected Then
                    ' Logs at most once per ForcedFailoverLogSeconds. The first comparison is true
                    ' because the field starts a century back, and a clock set backwards also
                    ' triggers a log and a new reference time.
                    If utcNow < m_LastFailoverReconnectTime OrElse utcNow > m_LastFailoverReconnectTime.AddSeconds(ForcedFailoverLogSeconds) Then
                        m_LastFailoverReconnectTime = utcNow
                        ForcedFailoverLog.LogForcedFailoverFailure("DriverInterface", m_Name, "not connected to the failover endpoint")
                    End If
                End If

                If m_DriverInterfaceParameterHasChanged Then
                    CurrentStep = 7

                    ' If not normally using the failover parameters force the failover parameters to startup
                    '   Then the system will attempt to reconnect to the main settings at the configured interval.
                    If m_LastFailoverMode = FailOverState.FirstConnect Then
                        m_UseFailoverSettings = False
                        m_LastReconnectTime = utcNow
                        m_LastFailoverMode = FailOverState.Primary
                    End If

                    ' Revert back to the Failover parameters if ForceFailover is true
                    If m_ForceFailover AndAlso m_EnableFailover AndAlso Not m_UseFailoverSettings Then
                        m_UseFailoverSettings = True
                        m_LastFailoverReconnectTime = DateTime.UtcNow
                        m_LastFailoverMode = FailOverState.Failover
                    End If

                    If FailoverAllowed = False Then
                        m_UseFailoverSettings = False
                    End If

                    If LocalLogFlag Then LocalLogString.AppendLine("Parameters have changed")
                    ' Cleared before Connect, so a failing Connect, which sets it again, causes a
                    ' retry on the next tick instead of being lost.
                    m_DriverInterfaceParameterHasChanged = False
                    Connect("DriverInterfaceParameterHasChanged")
                    ' After any rebuild the components are new and hold no tags, so setup must run
                    ' again even when the tag set did not change.
                    m_TagsHaveChanged = True
                End If

                ' If the tags have changed then the tag delegates will be set up again
                Dim shouldSetupTagDelegates = False
                ' Checking and claiming setup under m_SetupGate lets only one thread into
                ' SetupTagDelegatesInGroup. If another run holds the claim, m_TagsHaveChanged
                ' stays True and a later tick takes it.
                SyncLock m_SetupGate
                    If m_TagsHaveChanged AndAlso Not m_SetupInProgress Then
                        m_TagsHaveChanged = False
                        m_SetupInProgress = True
                        shouldSetupTagDelegates = True
                    ElseIf m_TagsHaveChanged AndAlso m_SetupInProgress Then
                        ' Another thread is already running setup; defer to the next tick.
                        OASLogs.LogCustomString("Driver-" & m_Name, "[GUARD] SetupTagDelegatesInGroup already in progress on another thread; deferring to next tick")
                    End If
                End SyncLock

                ' The Finally releases the claim even when setup throws, so a failed setup does
                ' not block later ones.
                If shouldSetupTagDelegates Then
                    Try
                        SetupTagDelegatesInGroup()
                    Finally
                        SyncLock m_SetupGate
                            m_SetupInProgress = False
                        End SyncLock
                    End Try
                End If

                ' Write
                Dim LocalValuesToWrite(-1) As Object
                ' The writes are taken out as one snapshot under the lock, and the queue is then
                ' emptied. WriteValue calls that arrive while this tick writes wait in the queue
                ' and are handled on the next tick.
                SyncLock m_WriteValuesQueue
                    If m_WriteValuesQueue.Count > 0 Then
                        ReDim LocalValuesToWrite(m_WriteValuesQueue.Count - 1)
                        m_WriteValuesQueue.CopyTo(LocalValuesToWrite, 0)
                        m_WriteValuesQueue.Clear()
                    End If
                End SyncLock

                ' Write handling below runs only on ticks that drained at least one request.
                If LocalValuesToWrite.GetLength(0) > 0 Then
                    Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                    Console.WriteLine($"✍️ WRITE OPERATION - {DateTime.Now:HH:mm:ss.fff}")
                    Console.WriteLine($"   Queued Writes: {LocalValuesToWrite.GetLength(0)}")
                    Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

                    CurrentStep = 8
                    ' Write values from the queue
                    If m_WriteLatestValueOnly Then
                        ' Keeps the first position of each address but the last request for it.
                        ' Example: a queue of A=1, B=2, A=3 becomes [A=3, B=2]. The A=1 request's
                        ' OPC UA completion is answered with BadDataUnavailable and its tracked
                        ' result reported at Step14, since that value is not written.
                        Dim WriteValuesOnlyLatest As New List(Of Object)
                        Dim AddressIndexes As New Dictionary(Of String, Object)
                        Dim AddressOPCUAWriteData As New Dictionary(Of String, Object)
                        Dim AddressClassIndexAndGuid As New Dictionary(Of String, Object)
                        Dim localObjectArray As Object()
                        ' Works over the drained snapshot, so requests that arrive during this
                        ' loop are not merged with these.
                        For Each localObjectArray In LocalValuesToWrite
                            Try
                                CurrentStep = 9
                                Dim AddressToCheck As String = CStr(localObjectArray(2))
                                ' A second request for an address overwrites its slot; the
                                ' superseded request's stored completion and tracking data are
                                ' answered before the new request's data is stored.
                                If AddressIndexes.ContainsKey(AddressToCheck) Then
                                    Dim index As Integer = CType(AddressIndexes(AddressToCheck), Integer)
                                    CurrentStep = 10
                                    WriteValuesOnlyLatest(index) = localObjectArray
                                    If AddressOPCUAWriteData.ContainsKey(AddressToCheck) Then
                                        Try
                                            Dim previousOPCUAWriteData As ClassOPCUAWriteData = CType(AddressOPCUAWriteData(AddressToCheck), ClassOPCUAWriteData)
                                            If previousOPCUAWriteData.okToUse Then
                                                CType(CType(previousOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(previousOPCUAWriteData.operationHandle, CType(previousOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadDataUnavailable, False)
                                            End If
                                        Catch
                                        End Try
                                    End If
                                    If AddressClassIndexAndGuid.ContainsKey(AddressToCheck) Then
                                        Dim previousClassIndexAndGuid As ClassIndexAndGuid = CType(AddressClassIndexAndGuid(AddressToCheck), ClassIndexAndGuid)
                                        ModuleCommon_Utils.SetWriteTagsResult(True, previousClassIndexAndGuid.WriteTagsGuid, previousClassIndexAndGuid.WriteIndex, ModuleCommon.SetWriteTagsResultStep.Step14)
                                    End If
                                Else
                                    AddressIndexes.Add(AddressToCheck, WriteValuesOnlyLatest.Count)
                                    WriteValuesOnlyLatest.Add(localObjectArray)
                                End If
                                CurrentStep = 11
                                ' Completion data is stored per address so a later duplicate can
                                ' answer it. A request without the flag leaves the previously
                                ' stored data in place.
                                Dim OPCUAWriteDataOK As Boolean = CBool(localObjectArray(11))
                                If OPCUAWriteDataOK Then
                                    CurrentStep = 12
                                    Dim OPCUAWriteData As ClassOPCUAWriteData = CType(localObjectArray(12), ClassOPCUAWriteData)
                                    If AddressOPCUAWriteData.ContainsKey(AddressToCheck) Then
                                        AddressOPCUAWriteData(AddressToCheck) = OPCUAWriteData
                                    Else
                                        AddressOPCUAWriteData.Add(AddressToCheck, OPCUAWriteData)
                                    End If
                                End If
                                CurrentStep = 13
                                Dim OPCUAWriteDataTrack As Boolean = CBool(localObjectArray(14))
                                If OPCUAWriteDataTrack Then
                                    CurrentStep = 14
                                    ' Tracking data is kept per address the same way, so a
                                    ' superseded tracked write is reported when a newer one
                                    ' replaces it.
                                    Dim localIndex As Integer = CInt(localObjectArray(15))
                                    Dim localGuid As String = CStr(localObjectArray(16))
                                    Dim OPCUAIndexAndGuid As New ClassIndexAndGuid(localIndex, localGuid)
                                    If AddressClassIndexAndGuid.ContainsKey(AddressToCheck) Then
                                        AddressClassIndexAndGuid(AddressToCheck) = OPCUAIndexAndGuid
                                    Else
                                        AddressClassIndexAndGuid.Add(AddressToCheck, OPCUAIndexAndGuid)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                        ' The write array is replaced only when duplicates were removed. Example:
                        ' 5 queued requests with one address appearing twice leave 4.
                        If WriteValuesOnlyLatest.Count <> LocalValuesToWrite.GetLength(0) Then
                            ReDim LocalValuesToWrite(WriteValuesOnlyLatest.Count - 1)
                            WriteValuesOnlyLatest.CopyTo(LocalValuesToWrite, 0)
                        End If
                    End If

                    ' Writes proceed when either of the two licenses is present or the license
                    ' scan has not run yet; otherwise every queued write is refused below.
                    If OASLicense.ABLogix_License Or OASLicense.ABSmart_License Or (Not OASLicense.LicenseScanned) Then
                        CurrentStep = 15
                        ' Build arrays for new write engine
                        Dim writeRequests As New List(Of WriteRequest)
                        ' Requests that convert without error go into writeRequests and
                        ' logicallyValidWrites at the same index, so a result at position i
                        ' belongs to the request array at position i.
                        Dim logicallyValidWrites As New List(Of Object())

                        Console.WriteLine("   Building write requests...")

                        For Each WriteObjects As Object() In LocalValuesToWrite
                            ' Extract TagName first for error logging
                            Dim tagNameForError As String = "Unknown Address"
                            Try
                                ' tagNameForError is set as soon as the address is known, so a
                                ' later failure is reported under the address rather than the
                                ' placeholder.
                                Dim LocalAddress As String = CStr(WriteObjects(2))
                                tagNameForError = LocalAddress
                                Dim LocalWriteValue As Object = WriteObjects(4)

                                ' data‐type selection: respect the OAS choice or infer
                                Dim oasType As ClassOASProperties.DataTypeTypes
                                ' Use localized type resolution (Classic-style inference fallback)
                                If WriteObjects(5) Is Nothing Then
                                    ' AUTO mode takes the data type of the first entry the
                                    ' address's inner dictionary enumerates in
                                    ' m_AddressesAndDelegates, so an address can be written this
                                    ' way only if it is also read. Otherwise the throw below sends
                                    ' the request down the failure path.
                                    Console.WriteLine($"      ℹ️ AUTO mode for '{LocalAddress}' - looking up from read tags...")
                                    ' auto-mode: inference from READ tag metadata (Classic approach)
                                    If m_AddressesAndDelegates.ContainsKey(LocalAddress) Then
                                        Dim fullTagPathCollection As Dictionary(Of String, Object) = CType(m_AddressesAndDelegates(LocalAddress), Dictionary(Of String, Object))
                                        If fullTagPathCollection.Count > 0 Then
                                            Dim firstTag As ClassDriverInterfaceABLogixRuntimeAddressUpdate = Nothing
                                            For Each tagEntry As Object In fullTagPathCollection.Values
                                                firstTag = CType(tagEntry, ClassDriverInterfaceABLogixRuntimeAddressUpdate)
                                                Exit For
                                            Next

                                            If firstTag IsNot Nothing Then
                                                ' The cast relies on TagDataType holding the host
                                                ' data type, which is how TagConfigChange filled it.
                                                oasType = CType(firstTag.TagDataType, ClassOASProperties.DataTypeTypes)
                                                Console.WriteLine($"         ✅ Found from read tags: {oasType}")
                                                OASLogs.LogCustomString("Driver-" & m_Name, $"AUTO write: '{LocalAddress}' type discovered from read tags → {oasType}")
                                            Else
                                                Throw New Exception($"Tag '{LocalAddress}' has AUTO data type but no read tag metadata found")
                                            End If
                                        Else
                                            Throw New Exception($"Tag '{LocalAddress}' has AUTO data type but no delegates registered")
                                        End If
                                    Else
                                        ' Tag not in read list - cannot infer type for write
                                        ' PLC-side writes must be pre-configured in the driver's write list
                                        Throw New Exception($"Tag '{LocalAddress}' has AUTO data type but not configured for reading. Cannot infer type.")
                                    End If
                                Else
                                    ' An explicit type in the request is used as given, without
                                    ' looking at the read side.
                                    oasType = CType(WriteObjects(5), ClassOASProperties.DataTypeTypes)
                                End If

                                ' Convert OAS data type to PLC data type (pass address for error context)
                                Dim plcType As PlcDataType = ConvertToPlcDataType(oasType, LocalAddress)

                                ' Convert value with enhanced logging (pass address for error context)
                                Dim convertedValue As Object = ConvertValueForWrite(LocalWriteValue, plcType, LocalAddress)

                                ' Log the conversion for debugging
                                Dim modeIndicator As String = If(WriteObjects(5) Is Nothing, "[AUTO→READ]", "[EXPLICIT]")
                                Console.WriteLine($"      ✍️ Write: '{LocalAddress}' = {LocalWriteValue} ({LocalWriteValue.GetType().Name}) → {convertedValue} ({If(convertedValue IsNot Nothing, convertedValue.GetType().Name, "NULL")}) [{plcType}] {modeIndicator}")

                                ' Add to write requests
                                writeRequests.Add(New WriteRequest(LocalAddress, convertedValue, plcType))
                                ' Added only after conversion succeeded, which keeps the two lists
                                ' aligned.
                                logicallyValidWrites.Add(WriteObjects)

                                If LocalLogFlag Then
                                    LocalLogString.AppendLine($"Queued write: {LocalAddress} = {LocalWriteValue} -> {convertedValue} [{plcType}] {modeIndicator}")
                                End If

                            Catch ex As Exception
                                ' A request that failed to build is answered here with Bad,
                                ' reported at Step10, set to bad quality and logged as Write -
                                ' 003; it never reaches the write engine.
                                Console.WriteLine($"      ❌ ERROR building write for '{tagNameForError}': {ex.Message}")
                                OASLogs.LogCustomString("Driver-" & m_Name, $"ERROR building write for '{tagNameForError}': {ex.Message}")
                                CurrentStep = 16
                                ' Send the bad News back
                                Try
                                    ' The OPC UA callback and the quality delegate each sit in
                                    ' their own Try, so one failing does not stop the other from
                                    ' running.
                                    If CBool(WriteObjects(11)) Then
                                        CurrentStep = 17
                                        Try
                                            Dim OPCUAWriteData As ClassOPCUAWriteData = CType(WriteObjects(12), ClassOPCUAWriteData)
                                            If OPCUAWriteData.okToUse Then
                                                CType(CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(OPCUAWriteData.operationHandle, CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Bad, False)
                                            End If
                                        Catch
                                        End Try
                                    End If
                                    CurrentStep = 18
                                    Dim localOPCUAWriteDataTrack As Boolean = CBool(WriteObjects(14))
                                    If localOPCUAWriteDataTrack Then
                                        CurrentStep = 19
                                        Dim localIndex As Integer = CInt(WriteObjects(15))
                                        Dim localGuid As String = CStr(WriteObjects(16))
                                        ModuleCommon_Utils.SetWriteTagsResult(localOPCUAWriteDataTrack, localGuid, localIndex, ModuleCommon.SetWriteTagsResultStep.Step10)
                                    End If
                                    Try
                                        CType(WriteObjects(13), ModuleCommon.DelegateQualityUpdate).Invoke(False)
                                    Catch
                                    End Try
                                    If LocalLogFlag Then LocalLogString.AppendLine("*** Write to Address: " & tagNameForError & " Exception: " & ex.Message)
                                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Write - 003", 3, tagNameForError & " Exception: " & ex.Message, False, True, tagNameForError, New System.Diagnostics.StackFrame(0, True))
                                Catch
                                End Try
                            End Try
                        Next

                        ' Execute writes using new write engine
                        Console.WriteLine("   ━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                        Console.WriteLine($"   Built {writeRequests.Count} write requests")
                        OASLogs.LogCustomString("Driver-" & m_Name, $"Built {writeRequests.Count} write requests")

                        ' Nothing is sent when every request failed to build.
                        If writeRequests.Count > 0 Then
                            CurrentStep = 20

                            ' Single mode sends each request separately, so one bad address fails
                            ' alone. Bulk mode sends the whole list in one WriteTags call.
                            If m_SingleWrite Then
                                ' Execute writes one at a time
                                Console.WriteLine("   🔹 SINGLE WRITE MODE")
                                CurrentStep = 21
                                ' writeIndex addresses both writeRequests and logicallyValidWrites
                                ' because the two were filled together.
                                For writeIndex = 0 To writeRequests.Count - 1
                                    Try
                                        Dim tagName As String = writeRequests(writeIndex).TagName
                                        Dim WriteObject As Object() = logicallyValidWrites(writeIndex)

                                        Console.WriteLine($"      [{writeIndex + 1}/{writeRequests.Count}] Writing '{tagName}'...")

                                        If LocalLogFlag Then
                                            LocalLogString.AppendLine($"Single write: {tagName}")
                                        End If

                                        ' Blocks the timer thread until this write finishes, so
                                        ' writes in single mode run strictly one after another.
                                        Dim singleResult = m_WriteEngine.WriteTag(writeRequests(writeIndex).TagName,
                                                                           writeRequests(writeIndex).Value,
                                                                           writeRequests(writeIndex).DataType,
                                                                           0).GetAwaiter().GetResult()

                                        ' On success the write-error latch for the address is
                                        ' cleared, OPC UA is answered Good, the tracked result is
                                        ' reported at Step00 and quality is set good.
                                        If singleResult.Success Then
                                            Console.WriteLine($"         ✅ SUCCESS")
                                            ' Success - remove from error tracking
                                            If m_SystemErrorABLogixWriteItemList.ContainsKey(tagName) Then
                                                ' Removing the key before logging means the recovery
                                                ' entry is written once for each address that failed
                                                ' and then succeeded.
                                                m_SystemErrorABLogixWriteItemList.Remove(tagName)
                                                OASLogs.LogSystemError(0, False, "ABSmart", m_Name, "Write-" & tagName, 1, $"Success writing to {tagName}", False, False, "")
                                            End If

                                            ' Handle callbacks
                                            If CBool(WriteObject(11)) Then
                                                Try
                                                    Dim OPCUAWriteData As ClassOPCUAWriteData = CType(WriteObject(12), ClassOPCUAWriteData)
                                                    If OPCUAWriteData.okToUse Then
                                                        CType(CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(OPCUAWriteData.operationHandle, CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
                                                    End If
                                                Catch
                                                End Try
                                            End If

                                            ' Track write results
                                            If CBool(WriteObject(14)) Then
                                                Dim localIndex As Integer = CInt(WriteObject(15))
                                                Dim localGuid As String = CStr(WriteObject(16))
                                                ModuleCommon_Utils.SetWriteTagsResult(True, localGuid, localIndex, ModuleCommon.SetWriteTagsResultStep.Step00)
                                            End If

                                            ' Update quality
                                            Try
                                                CType(WriteObject(13), ModuleCommon.DelegateQualityUpdate).Invoke(True)
                                            Catch
                                            End Try
                                        Else
                                            ' INVESTIGATION: Log when write fails
                                            Console.WriteLine($"         ❌ FAILED: {singleResult.ErrorMessage}")
                                            ' On failure the error is latched and logged once per
                                            ' address, OPC UA is answered Bad, the tracked result
                                            ' is reported False at Step20 and quality is set bad.
                                            OASLogs.LogCustomString("Driver-" & m_Name, $"Write FAILED: '{tagName}' - {singleResult.ErrorMessage}")

                                            ' Track failure
                                            If Not m_SystemErrorABLogixWriteItemList.ContainsKey(tagName) Then
                                                m_SystemErrorABLogixWriteItemList.Add(tagName, tagName)
                                                OASLogs.LogSystemErrorWithStack(0, True, "ABSmart", m_Name, "Write-" & tagName, 1, $"Error writing to {tagName}: {singleResult.ErrorMessage}", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                            End If

                                            If LocalLogFlag Then LocalLogString.AppendLine($"*** Write failed: {tagName} - {singleResult.ErrorMessage}")

                                            ' Handle error callbacks
                                            If CBool(WriteObject(11)) Then
                                                Try
                                                    Dim OPCUAWriteData As ClassOPCUAWriteData = CType(WriteObject(12), ClassOPCUAWriteData)
                                                    If OPCUAWriteData.okToUse Then
                                                        CType(CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(OPCUAWriteData.operationHandle, CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Bad, False)
                                                    End If
                                                Catch
                                                End Try
                                            End If

                                            ' Track write results
                                            If CBool(WriteObject(14)) Then
                                                Dim localIndex As Integer = CInt(WriteObject(15))
                                                Dim localGuid As String = CStr(WriteObject(16))
                                                ModuleCommon_Utils.SetWriteTagsResult(False, localGuid, localIndex, ModuleCommon.SetWriteTagsResultStep.Step20)
                                            End If

                                            ' Update quality
                                            Try
                                                CType(WriteObject(13), ModuleCommon.DelegateQualityUpdate).Invoke(False)
                                            Catch
                                            End Try
                                        End If

                                    Catch ex As Exception
                                        ' An exception for one request is logged and the loop
                                        ' moves on to the next.
                                        Console.WriteLine($"         ❌ EXCEPTION: {ex.Message}")
                                        If LocalLogFlag Then LocalLogString.AppendLine($"*** Exception during single write {writeIndex}: {ex.Message}")
                                    End Try
                                Next
                            Else
                                ' Execute bulk write
                                Console.WriteLine("   🔹 BULK WRITE MODE")
                                CurrentStep = 22
                                Try
                                    ' INVESTIGATION: Log bulk write details
                                    Console.WriteLine($"      Executing bulk write of {writeRequests.Count} tags...")
                                    If LocalLogFlag Then LocalLogString.AppendLine($"Bulk write: {writeRequests.Count} tags")

                                    ' One call for the whole list, with results returned in a list
                                    ' read by position.
                                    Dim writeResults = m_WriteEngine.WriteTags(writeRequests).GetAwaiter().GetResult()

                                    Console.WriteLine($"      Bulk write completed: {writeResults.Count} results received")
                                    If LocalLogFlag Then LocalLogString.AppendLine($"Bulk write completed: {writeResults.Count} results")

                                    ' Count successes and failures
                                    Dim successCount As Integer = 0
                                    Dim failureCount As Integer = 0
                                    ' The counts only feed the console summary.
                                    For Each resultItem In writeResults
                                        If resultItem.Success Then
                                            successCount += 1
                                        Else
                                            failureCount += 1
                                        End If
                                    Next

                                    Console.WriteLine("      ━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                                    Console.WriteLine($"      📊 WRITE RESULTS:")
                                    Console.WriteLine($"         Success: {successCount}")
                                    Console.WriteLine($"         Failed:  {failureCount}")
                                    Console.WriteLine("      ━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

                                    ' Process results and handle callbacks
                                    For index = 0 To Math.Min(writeResults.Count - 1, logicallyValidWrites.Count - 1)
                                        ' Results are paired with requests by position, up to the
                                        ' shorter of the two lists. Example: 3 requests and 3
                                        ' results give indexes 0 to 2. Only the first five
                                        ' successes print to the console, but every failure
                                        ' prints.
                                        Try
                                            Dim bulkResult = writeResults(index)
                                            ' tagName comes from the request array, not from the
                                            ' result, so the pairing by position must hold.
                                            Dim WriteObject As Object() = logicallyValidWrites(index)
                                            Dim tagName As String = CStr(WriteObject(2))

                                            If bulkResult.Success Then
                                                ' Log only the first few successes (avoid log spam)
                                                If index < 5 Then
                                                    Console.WriteLine($"         [{index + 1}] ✅ '{tagName}' - SUCCESS")
                                                End If

                                                ' Success - remove from error tracking
                                                If m_SystemErrorABLogixWriteItemList.ContainsKey(tagName) Then
                                                    m_SystemErrorABLogixWriteItemList.Remove(tagName)
                                                    OASLogs.LogSystemError(0, False, "ABSmart", m_Name, "Write-" & tagName, 1, $"Success writing to {tagName}", False, False, "")
                                                End If

                                                ' Handle callbacks
                                                If CBool(WriteObject(11)) Then
                                                    Try
                                                        Dim OPCUAWriteData As ClassOPCUAWriteData = CType(WriteObject(12), ClassOPCUAWriteData)
                                                        If OPCUAWriteData.okToUse Then
                                                            CType(CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(OPCUAWriteData.operationHandle, CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Good, False)
                                                        End If
                                                    Catch
                                                    End Try
                                                End If

                                                ' Track write results
                                                If CBool(WriteObject(14)) Then
                                                    Dim localIndex As Integer = CInt(WriteObject(15))
                                                    Dim localGuid As String = CStr(WriteObject(16))
                                                    ModuleCommon_Utils.SetWriteTagsResult(True, localGuid, localIndex, ModuleCommon.SetWriteTagsResultStep.Step00)
                                                End If

                                                ' Update quality
                                                Try
                                                    CType(WriteObject(13), ModuleCommon.DelegateQualityUpdate).Invoke(True)
                                                Catch
                                                End Try
                                            Else
                                                ' INVESTIGATION: Log EVERY failure in bulk write
                                                Console.WriteLine($"         [{index + 1}] ❌ '{tagName}' - FAILED: {bulkResult.ErrorMessage}")
                                                OASLogs.LogCustomString("Driver-" & m_Name, $"Bulk Write FAILED: '{tagName}' - {bulkResult.ErrorMessage}")

                                                ' Track failure
                                                If Not m_SystemErrorABLogixWriteItemList.ContainsKey(tagName) Then
                                                    m_SystemErrorABLogixWriteItemList.Add(tagName, tagName)
                                                    OASLogs.LogSystemErrorWithStack(0, True, "ABSmart", m_Name, "Write-" & tagName, 1, $"Error writing to {tagName}: {bulkResult.ErrorMessage}", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                End If

                                                ' Handle error callbacks
                                                If CBool(WriteObject(11)) Then
                                                    Try
                                                        Dim OPCUAWriteData As ClassOPCUAWriteData = CType(WriteObject(12), ClassOPCUAWriteData)
                                                        If OPCUAWriteData.okToUse Then
                                                            CType(CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(OPCUAWriteData.operationHandle, CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Bad, False)
                                                        End If
                                                    Catch
                                                    End Try
                                                End If

                                                ' Track write results
                                                If CBool(WriteObject(14)) Then
                                                    Dim localIndex As Integer = CInt(WriteObject(15))
                                                    Dim localGuid As String = CStr(WriteObject(16))
                                                    ModuleCommon_Utils.SetWriteTagsResult(False, localGuid, localIndex, ModuleCommon.SetWriteTagsResultStep.Step20)
                                                End If

                                                ' Update quality
                                                Try
                                                    CType(WriteObject(13), ModuleCommon.DelegateQualityUpdate).Invoke(False)
                                                Catch
                                                End Try
                                            End If
                                        Catch ex As Exception
                                            Console.WriteLine($"         ❌ ERROR processing result {index}: {ex.Message}")
                                            If LocalLogFlag Then LocalLogString.AppendLine($"*** Error processing bulk write result {index}: {ex.Message}")
                                        End Try
                                    Next

                                Catch ex As Exception
                                    ' INVESTIGATION: Log bulk write exception details
                                    Console.WriteLine($"      ❌ BULK WRITE EXCEPTION: {ex.Message}")
                                    Console.WriteLine($"         Stack: {ex.StackTrace}")
                                    ' A bulk call that throws gives no per-tag results, so every
                                    ' request in the batch is answered Bad and set to bad quality.
                                    OASLogs.LogCustomString("Driver-" & m_Name, $"Bulk write exception: {ex.Message}")
                                    If LocalLogFlag Then LocalLogString.AppendLine($"*** Bulk write exception: {ex.Message}")

                                    ' Send bad news back to all write callbacks
                                    For Each WriteObject As Object() In logicallyValidWrites
                                        Try
                                            If CBool(WriteObject(11)) Then
                                                Dim OPCUAWriteData As ClassOPCUAWriteData = CType(WriteObject(12), ClassOPCUAWriteData)
                                                If OPCUAWriteData.okToUse Then
                                                    CType(CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(OPCUAWriteData.operationHandle, CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.Bad, False)
                                                End If
                                            End If
                                            ' Quality goes bad even for requests without
                                            ' completion data.
                                            CType(WriteObject(13), ModuleCommon.DelegateQualityUpdate).Invoke(False)
                                        Catch
                                        End Try
                                    Next
                                End Try
                            End If

                            Console.WriteLine("   ━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                            Console.WriteLine("   ✅ Write operation complete")
                            Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                            ' Handle read after write if enabled
                            If m_ReadAfterWrite Then
                                ' The natural polling cycle will update the values
                            End If
                        Else
                            ' Reached when every queued write failed to build; those requests have
                            ' already received their failure callbacks.
                            Console.WriteLine("   ⚠️ No write requests to execute!")
                            Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                        End If

                        ' Handle license success
                        If m_SystemErrorABSmartLicense01 Then
                            ' A licensed tick clears the license latch raised by an earlier
                            ' unlicensed one.
                            m_SystemErrorABSmartLicense01 = False
                            OASLogs.LogSystemError(0, False, "ABSmart", m_Name, "License - 001", 1, "AB Smart Licensed", False, False, "")
                        End If
                    Else
                        Console.WriteLine("   ❌ NO LICENSE - Cannot execute writes")
                        Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
                        ' Without a license each queued write is answered with
                        ' BadLicenseNotAvailable, its tracked result is reported at Step22 and its
                        ' quality is set bad. The error is logged once until a licensed tick
                        ' clears it.
                        For Each WriteObjects As Object() In LocalValuesToWrite
                            Try
                                CurrentStep = 23
                                If CBool(WriteObjects(11)) Then
                                    Try
                                        Dim OPCUAWriteData As ClassOPCUAWriteData = CType(WriteObjects(12), ClassOPCUAWriteData)
                                        If OPCUAWriteData.okToUse Then
                                            CType(CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(OPCUAWriteData.operationHandle, CType(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, NormeTra.UaBase.StatusCodes.BadLicenseNotAvailable, False)
                                        End If
                                    Catch
                                    End Try
                                End If
                                Dim localOPCUAWriteDataTrack As Boolean = CBool(WriteObjects(14))
                                If localOPCUAWriteDataTrack Then
                                    Dim localIndex As Integer = CInt(WriteObjects(15))
                                    Dim localGuid As String = CStr(WriteObjects(16))
                                    ModuleCommon_Utils.SetWriteTagsResult(localOPCUAWriteDataTrack, localGuid, localIndex, ModuleCommon.SetWriteTagsResultStep.Step22)
                                End If
                                CType(WriteObjects(13), ModuleCommon.DelegateQualityUpdate).Invoke(False)
                            Catch ex As Exception
                            End Try
                        Next
                        If Not m_SystemErrorABSmartLicense01 Then
                            m_SystemErrorABSmartLicense01 = True
                            If LocalLogFlag Then LocalLogString.AppendLine("*** AB Smart Not Licensed")
                            OASLogs.LogSystemErrorWithStack(0, True, "ABSmart", m_Name, "License - 001", 1, "AB Smart Not Licensed", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        End If
                    End If
                End If

                ' Check for any values to update
                Dim LocalValuesToUpdate(-1) As ClassHoldValue
                ' Takes every queued value in one copy and replaces the queue with a new one, so
                ' values the batch handler queues after this point wait for the next tick.
                SyncLock m_DataQueue
                    If m_DataQueue.Count > 0 Then
                        ReDim LocalValuesToUpdate(m_DataQueue.Count - 1)
                        m_DataQueue.CopyTo(LocalValuesToUpdate, 0)
                        m_DataQueue = New Concurrent.ConcurrentQueue(Of Object)
                    End If
                End SyncLock

                ' Update values in device list
                If (OASLicense.ABLogix_License Or OASLicense.ABSmart_License Or (Not OASLicense.LicenseScanned)) AndAlso LocalValuesToUpdate.GetLength(0) > 0 Then
                    ' Debug logging for data queue processing
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogCustomString("Driver-" & m_Name,
                        $"📤 Processing {LocalValuesToUpdate.GetLength(0)} values from queue")
                    End If

                    ' Values are delivered only under the same license rule as writes; without it
                    ' the drained values are discarded.
                    Dim LocalTagsDeviceList As Dictionary(Of String, Object)
                    Dim LocalABLogixTagSettings As ClassDriverInterfaceABLogixRuntimeAddressUpdate
                    For Each LocalHoldValue As ClassHoldValue In LocalValuesToUpdate
                        ' A good value clears that name's per-item error latch.
                        If LocalHoldValue.Quality Then
                            If m_SystemErrorItem01List.Count > 0 Then
                                If m_SystemErrorItem01List.ContainsKey(LocalHoldValue.TagName) Then
                                    m_SystemErrorItem01List.Remove(LocalHoldValue.TagName)
                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, LocalHoldValue.TagName, 1, "Good Quality", False, False, "")
                                End If
                            End If
                        End If


                        If LocalLogFlag AndAlso logTagChanges Then
                            LocalLogString.Append("ABSmart.Address: " & LocalHoldValue.TagName & " ABSmart.Quality: " & LocalHoldValue.Quality.ToString)
                            If LocalHoldValue.Quality Then
                                Try
                                    LocalLogString.Append(" ABSmart.Value: " & LocalHoldValue.Value.ToString)
                                Catch
                                    LocalLogString.Append(" ABSmart.Value: Cannot convert to string")
                                End Try
                            Else
                                LocalLogString.Append(" ABSmart.Value : Bad Quality")
                            End If
                            LocalLogString.AppendLine(" TimeStamp: " & LocalHoldValue.TimeStamp.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                        End If

                        ' Each value fans out to every tag path registered for its address. An
                        ' address with no registration is dropped, and when transaction logging is
                        ' on the log lists the registered keys if there are fewer than 20.
                        If m_AddressesAndDelegates.ContainsKey(LocalHoldValue.TagName) Then
                            CurrentStep = 34
                            LocalTagsDeviceList = CType(m_AddressesAndDelegates(LocalHoldValue.TagName), Dictionary(Of String, Object))

                            ' Log when we find a delegate for this tag
                            If OASLogs.m_LogTransactionsABandSiemens AndAlso logTagChanges Then
                                OASLogs.LogCustomString("Driver-" & m_Name,
                                    $"   ✅ Delegate found for: {LocalHoldValue.TagName} | Delegates: {LocalTagsDeviceList.Count}")
                            End If

                            For Each LocalABLogixTagSettings In LocalTagsDeviceList.Values
                                ' Good values reach each tag with quality True, and bad ones send
                                ' Nothing with quality False.
                                If LocalHoldValue.Quality Then
                                    'Update ValueHolder
                                    Dim valueToUse As Object
                                    If LocalABLogixTagSettings.ArrayLength = 1 Then
                                        valueToUse = LocalHoldValue.Value
                                    Else
                                        valueToUse = LocalHoldValue.Value
                                    End If
                                    LocalABLogixTagSettings.UpdateValue(valueToUse, LocalHoldValue.TimeStamp, True)
                                Else
                                    LocalABLogixTagSettings.UpdateValue(Nothing, LocalHoldValue.TimeStamp, False)
                                End If
                            Next
                        Else
                            ' NO DELEGATE FOUND - This will cause UI to never update!
                            If OASLogs.m_LogTransactionsABandSiemens Then
                                OASLogs.LogCustomString("Driver-" & m_Name,
                                    $"   ❌ NO DELEGATE for: {LocalHoldValue.TagName}")
                                ' Debug which tags we DO have delegates for
                                If m_AddressesAndDelegates.Count < 20 Then
                                    For Each key In m_AddressesAndDelegates.Keys
                                        OASLogs.LogCustomString("Driver-" & m_Name,
                                            $"      Registered: {key}")
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If

                ' Process runtime address updates
                If m_DeviceReadItemsAvailable Then
                    ' Cleared before draining, so items added after the drain raise it again for
                    ' the next tick.
                    m_DeviceReadItemsAvailable = False
                    ' Read values on devices to polling list
                    Dim NumberOfItems As Integer = 0
                    Dim LocalArrayOfItemsToRead(-1) As ClassDriverInterfaceTagAndDelegate
                    ' Copies and clears the list under the same lock that UpdateDeviceReadItems
                    ' uses.
                    SyncLock m_DeviceReadItems
                        NumberOfItems = m_DeviceReadItems.Count
                        If NumberOfItems > 0 Then
                            ReDim LocalArrayOfItemsToRead(NumberOfItems - 1)
                            m_DeviceReadItems.CopyTo(LocalArrayOfItemsToRead, 0)
                            m_DeviceReadItems.Clear()
                        End If
                    End SyncLock

                    If NumberOfItems > 0 Then
                        CurrentStep = 38
                        For Each LocalItemRead As ClassDriverInterfaceTagAndDelegate In LocalArrayOfItemsToRead
                            Try
                                ' Item layout: 0 data source, 1 data format, 2 address, 4 element
                                ' count, 5 data type. Only items whose source name equals this
                                ' channel's driver type name are registered.
                                Dim SourceOfRead As ClassParameter.ParameterSourceType = CType(LocalItemRead.DriverInterfaceData(0), ClassParameter.ParameterSourceType)
                                Dim DataFormat As ClassOASProperties.ABLogixDataTypes = CType(LocalItemRead.DriverInterfaceData(1), ClassOASProperties.ABLogixDataTypes)
                                Dim AddressToRead As String = CType(LocalItemRead.DriverInterfaceData(2), String)
                                Dim ArrayLength As Integer = CType(LocalItemRead.DriverInterfaceData(4), Integer)
                                'For internal read for alarm comms failure
                                If SourceOfRead.ToString = m_Driver.ToString Then
                                    ' Registers the item's delegate under its address without
                                    ' adding a polling request, so it receives values only for an
                                    ' address already being polled. A later setup rebuilds the map
                                    ' from PollingList and does not keep it.
                                    Dim NewDriverInterfaceABLogixRuntimeAddressUpdate As New ClassDriverInterfaceABLogixRuntimeAddressUpdate(m_Name, AddressToRead, DataFormat, 0, ArrayLength, LocalItemRead.FullTagPath, CType(LocalItemRead.DriverInterfaceData(5), Integer))
                                    NewDriverInterfaceABLogixRuntimeAddressUpdate.UpdateDelegate = LocalItemRead.DelegateForValueUpdate

                                    ' An existing entry for the same tag path is replaced;
                                    ' otherwise the new one is added beside the others for that
                                    ' address.
                                    If m_AddressesAndDelegates.ContainsKey(AddressToRead) Then
                                        Dim localFullTagPathCollection As Dictionary(Of String, Object) = CType(m_AddressesAndDelegates(AddressToRead), Dictionary(Of String, Object))
                                        If localFullTagPathCollection.ContainsKey(LocalItemRead.FullTagPath) Then
                                            localFullTagPathCollection(LocalItemRead.FullTagPath) = NewDriverInterfaceABLogixRuntimeAddressUpdate
                                        Else
                                            localFullTagPathCollection.Add(LocalItemRead.FullTagPath, NewDriverInterfaceABLogixRuntimeAddressUpdate)
                                        End If
                                    Else
                                        Dim localFullTagPathCollection As New Dictionary(Of String, Object)
                                        localFullTagPathCollection.Add(LocalItemRead.FullTagPath, NewDriverInterfaceABLogixRuntimeAddressUpdate)
                                        m_AddressesAndDelegates.Add(AddressToRead, localFullTagPathCollection)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If

                ' A tick that gets this far clears the Communications - 001 latch.
                If m_SystemErrorABComm01 Then
                    m_SystemErrorABComm01 = False
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Channel: TimerRoutine: OK", False, False, "")
                End If
            Catch ex As Exception
                ' Only the first failing tick is logged as a system error, with CurrentStep
                ' showing how far it got. Example: a tag update that throws during value delivery
                ' reports Step: 34.
                If Not m_SystemErrorABComm01 Then
                    m_SystemErrorABComm01 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "Channel: TimerRoutine: Step: " & CurrentStep.ToString & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                End If
                If OASLogs.m_LogTransactionsABandSiemens Then
                    OASLogs.LogCustomString("Driver-" & m_Name, "*** Driver Interface: " & m_Name & " TimerRoutine: Exception: " & ex.Message)
                End If
            End Try
            If LocalLogFlag Then
                If LocalLogString.Length > 0 Then
                    OASLogs.LogCustomString("Driver-" & m_Name, LocalLogString.ToString)
                End If
            End If
            ' Cleared at the end of every tick that ran, so the next 30 ms tick can enter.
            m_InTimerRoutine = False
        End If
    End Sub

    ' ConvertValueForWrite with added instrumentation to monitor write conversions
    Private Function ConvertValueForWrite(value As Object, dataType As PlcDataType, address As String) As Object

        ' Converts the write value to the .NET type that matches the request type, using Convert,
        ' so out-of-range or unparseable values throw. The catch then returns the original value
        ' unchanged. Example: 300 for SINT throws OverflowException, and 300 is passed on as it
        ' was.
        Try
            ' Enhanced logging to diagnose write conversion issues
            If value Is Nothing Then
                OASLogs.LogCustomString("Driver-" & m_Name, $"WARNING: Null value for write to {address}")
                ' A Nothing value is logged and returned as Nothing without conversion.
                Return Nothing
            End If

            ' Log the actual incoming value type for debugging
            Dim valueTypeName = value.GetType().Name
            'Needs PLC BOOL 0 = False, 1 = True
            Dim localStorage As Object = Nothing
            Select Case dataType
                ' Nonzero integers become True and zero becomes False. Example: Short 5 gives
                ' True, Integer 0 gives False, Double 0.0 gives False, and the string "True" gives
                ' True through Convert.ToBoolean.
                Case PlcDataType.BOOL
                    ' BOOL writes: keep Boolean values, map integer 1/0 to True/False.
                    If TypeOf value Is Boolean Then
                        localStorage = value          ' keep bool as-is
                    ElseIf TypeOf value Is Integer Then
                        localStorage = (CInt(value) <> 0)      ' 1/0 → True/False
                    ElseIf TypeOf value Is Byte Then
                        localStorage = (CByte(value) <> 0)        ' 1/0 → True/False
                    ElseIf TypeOf value Is Short Then
                        localStorage = (CShort(value) <> 0)        ' 1/0 → True/False
                    Else
                        ' covers SByte / Int64 / Double / etc.
                        localStorage = Convert.ToBoolean(value)
                    End If
                    ' Every BOOL write logs its conversion, unlike the other types.
                    OASLogs.LogCustomString("Driver-" & m_Name, $"WRITE CONVERT: {address} | {valueTypeName} ({value}) -> Boolean ({localStorage})")

                Case PlcDataType.SINT
                    If TypeOf value Is SByte Then
                        localStorage = value
                    Else
                        localStorage = Convert.ToSByte(value)
                    End If

                Case PlcDataType.INT
                    If TypeOf value Is Int16 Then
                        localStorage = value
                    Else
                        localStorage = Convert.ToInt16(value)
                    End If

                ' Convert.ToInt32 rounds fractional values to the nearest integer, with halves
                ' going to the even one: 2.5 becomes 2, 3.5 becomes 4 and 7.6 becomes 8.
                Case PlcDataType.DINT
                    If TypeOf value Is Int32 Then
                        localStorage = value
                    Else
                        localStorage = Convert.ToInt32(value)
                    End If

                Case PlcDataType.LINT
                    If TypeOf value Is Int64 Then
                        localStorage = value
                    Else
                        localStorage = Convert.ToInt64(value)
                    End If

                ' Doubles narrow to Single, so digits beyond about seven significant figures are
                ' lost: 123456789.0 becomes 123456792.
                Case PlcDataType.REAL
                    If TypeOf value Is Single Then
                        localStorage = value
                    Else
                        localStorage = Convert.ToSingle(value)
                    End If

                Case PlcDataType.LREAL
                    If TypeOf value Is Double Then
                        localStorage = value
                    Else
                        localStorage = Convert.ToDouble(value)
                    End If

                Case PlcDataType.STR
                    If TypeOf value Is String Then
                        localStorage = value
                    Else
                        localStorage = Convert.ToString(value)
                    End If

                ' UDINT and ULINT, which ConvertToPlcDataType produces for the unsigned host
                ' types, land here and pass through unchanged after a warning.
                Case Else
                    ' Handle additional/future types
                    OASLogs.LogCustomString("Driver-" & m_Name, $"WARNING: Unhandled write data type {dataType} for address {address}, passing value as-is")
                    localStorage = value
            End Select

            Return localStorage

        Catch ex As Exception
            ' Enhanced error logging for conversion failures
            OASLogs.LogCustomString("Driver-" & m_Name, $"ERROR converting write value for {address} (type: {dataType}): {ex.Message}")
            OASLogs.LogCustomString("Driver-" & m_Name, $"ERROR Stack: {ex.StackTrace}")

            ' No fallback to string conversion:
            ' return original value, let underlying system handle error
            Return value
        End Try
    End Function
#End Region

#Region "Connect"
    ''' <summary>
    ''' Builds the driver components for the current settings. On a settings change it first
    ''' disposes the old ones, then fills m_cfg from the primary or failover endpoint and creates
    ''' the PlcChannel, PollingGroupManager and PlcWriteEngine, each only if missing. The manager
    ''' and engine take the channel, so the channel is created first. On any failure tags go bad,
    ''' the Communications - 002 latch is raised and a new attempt is flagged for the next tick.
    ''' </summary>
    Private Sub Connect(SourceOfConnect As String)
        Dim LocalLogFlag As Boolean = False
        Dim LocalLogString As StringBuilder
        If OASLogs.m_LogTransactionsABandSiemens Then
            LocalLogFlag = True
            LocalLogString = New StringBuilder
            LocalLogString.AppendLine("Connect: From " & SourceOfConnect & " " & DateTime.Now.ToString("HH:mm:ss.fff"))
        End If
        ' Without this, values equal to those cached before the rebuild would be suppressed, and
        ' tags set bad by SetAllTagsToBadQuality would stay bad.
        m_LastValues.Clear()

        Try
            Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            Console.WriteLine($"🔌 CONNECT CALLED from {SourceOfConnect} at {DateTime.Now:HH:mm:ss.fff}")
            Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

            ' STEP 1: If this is a parameter change, properly dispose existing components.
            If SourceOfConnect = "DriverInterfaceParameterHasChanged" Then
                Console.WriteLine("   🔄 Parameter change - disposing existing components...")
                ' Disposal resets m_cfg and sets every component to Nothing, so the creation steps
                ' below run in full.
                DisposeDriverComponents()
                Console.WriteLine("   ✅ Components disposed")
            End If

            ' STEP 2: Configure connection parameters based on failover settings
            If m_UseFailoverSettings Then
                ' The failover slot and backplane are stored as nullable integers, like the
                ' primary ones.
                m_cfg.IpAddress = m_Failover_IPAddress
                m_cfg.CpuSlot = CType(m_Failover_Slot, Integer?)
                m_cfg.Backplane = CType(m_Failover_Backplane, Integer?)
            Else
                m_cfg.IpAddress = m_IPAddress
                m_cfg.CpuSlot = m_Slot
                m_cfg.Backplane = m_Backplane
            End If

            ' Set processor type
            Select Case m_ABLogixProcessorType
                Case ABlogixProcessorTypes.ControlLogix
                    m_cfg.ProcessorType = ProcessorType.LGX
                Case ABlogixProcessorTypes.Micro800
                    m_cfg.ProcessorType = ProcessorType.Micro800
            End Select

            ' Configure timeouts
            m_cfg.ConnectionTimeout = m_ConnectionTimeout
            m_cfg.TransactionTimeout = m_TransactionTimeout
            ' The reconnect interval is fixed here rather than taken from the settings array.
            m_cfg.ReconnectTime = 5000 ' Could add to config if needed

            Console.WriteLine($"   IP: {m_cfg.IpAddress}:{m_cfg.Backplane},{m_cfg.CpuSlot}")
            Console.WriteLine($"   Processor: {m_cfg.ProcessorType}")
            Console.WriteLine($"   Timeouts: Connect={m_ConnectionTimeout}ms, Transaction={m_TransactionTimeout}ms, Reconnect={m_cfg.ReconnectTime}ms")

            If LocalLogFlag Then
                LocalLogString.AppendLine(" IP Address: " & m_cfg.IpAddress)
                LocalLogString.AppendLine(" Backplane: " & m_cfg.Backplane.ToString)
                LocalLogString.AppendLine(" Slot: " & m_cfg.CpuSlot.ToString)
                LocalLogString.AppendLine(" Processor Type: " & m_cfg.ProcessorType.ToString)
            End If

            ' STEP 3: Initialize components ONLY if they don't exist
            ' Initialize PLC Channel
            If m_PlcChannel Is Nothing Then
                Console.WriteLine("   Creating PlcChannel...")
                m_PlcChannel = New PlcChannel(m_cfg)
                ' Info messages go to the console and, when transaction logging was on at
                ' creation, to the driver log; warnings and errors always go to both.
                AddHandler m_PlcChannel.Info, Sub(msg As String)
                                                  Console.WriteLine($"[CHAN-INFO] {msg}")
                                                  If LocalLogFlag Then OASLogs.LogCustomString("Driver-" & m_Name, "[CHAN-INFO] " & msg)
                                              End Sub
                AddHandler m_PlcChannel.Warning, Sub(msg As String)
                                                     Console.WriteLine($"[CHAN-WARN] {msg}")
                                                     OASLogs.LogCustomString("Driver-" & m_Name, "[CHAN-WARN] " & msg)
                                                 End Sub
                ' Errors append the exception message when an exception is given.
                AddHandler m_PlcChannel.Error, Sub(msg As String, ex As Exception)
                                                   Dim s = If(ex IsNot Nothing, msg & " " & ex.Message, msg)
                                                   Console.WriteLine($"[CHAN-ERR] {s}")
                                                   OASLogs.LogCustomString("Driver-" & m_Name, "[CHAN-ERR] " & s)
                                               End Sub
                ' A lost connection raises the Communications - 003 latch once, optionally queues
                ' an active alarm, and pushes bad quality to every registered tag.
                AddHandler m_PlcChannel.ConnectionLost, Sub(reason As String, downtime As TimeSpan)
                                                            Console.WriteLine($"🔴 CONNECTION LOST: {reason}")
                                                            OASLogs.LogCustomString("Driver-" & m_Name, $"🔴 CONNECTION LOST: {reason}")
                                                            If Not m_SystemErrorABComm03 Then
                                                                m_SystemErrorABComm03 = True
                                                                OASLogs.LogSystemError(0, True, "DriverInterface", m_Name, "Communications - 003", 3, $"Connection lost to {m_cfg.IpAddress}: {reason}", False, False, "")
                                                                If IncludeOPCErrorsInAlarms Then
                                                                    Dim localAlarm As ClassAlarmToProcess
                                                                    Dim timeStamp As DateTime = If(TimeStampIsUTC, DateTime.UtcNow, DateTime.Now)
                                                                    localAlarm = New ClassAlarmToProcess(m_Name & "_Communications-003", "OPC", "Communications", 0, $"{m_Name} Connection lost to {m_cfg.IpAddress}: {reason}", True, 0, timeStamp, 0, False, True)
                                                                    SyncLock OASAlarms.AlarmsToProcessQueue
                                                                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                                                                    End SyncLock
                                                                End If
                                                            End If
                                                            SetAllTagsToBadQuality($"Connection lost: {reason}")
                                                        End Sub
                AddHandler m_PlcChannel.ReconnectionAttempt, Sub(attempt As Integer)
                                                                 Console.WriteLine($"🔄 Reconnection attempt #{attempt} to {m_cfg.IpAddress}")
                                                                 OASLogs.LogCustomString("Driver-" & m_Name, $"🔄 Reconnection attempt #{attempt} to {m_cfg.IpAddress}")
                                                             End Sub

                ' Restoration clears the same latch and queues an inactive alarm; it does not
                ' change tag quality itself.
                AddHandler m_PlcChannel.ConnectionRestored, Sub(downtime As TimeSpan)
                                                                Console.WriteLine($"🟢 CONNECTION RESTORED to {m_cfg.IpAddress} after {downtime.TotalSeconds:F1}s")
                                                                OASLogs.LogCustomString("Driver-" & m_Name, $"🟢 CONNECTION RESTORED to {m_cfg.IpAddress} after {downtime.TotalSeconds:F1}s")
                                                                If m_SystemErrorABComm03 Then
                                                                    m_SystemErrorABComm03 = False
                                                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, $"Connection restored to {m_cfg.IpAddress}", False, False, "")
                                                                    If IncludeOPCErrorsInAlarms Then
                                                                        Dim localAlarm As ClassAlarmToProcess
                                                                        Dim timeStamp As DateTime = If(TimeStampIsUTC, DateTime.UtcNow, DateTime.Now)
                                                                        localAlarm = New ClassAlarmToProcess(m_Name & "_Communications-003", "OPC", "Communications", 0, $"{m_Name} Connection restored to {m_cfg.IpAddress}", False, 0, timeStamp, 0, False, True)
                                                                        SyncLock OASAlarms.AlarmsToProcessQueue
                                                                            OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                                                                        End SyncLock
                                                                    End If
                                                                End If
                                                            End Sub
                Console.WriteLine("   ✅ PlcChannel created with event handlers")

                If LocalLogFlag Then LocalLogString.AppendLine(" PlcChannel created")
            Else
                Console.WriteLine("   ℹ️ PlcChannel already exists")
            End If

            ' Initialize Polling Group Manager
            If m_PollingGroupManager Is Nothing Then
                Console.WriteLine("   Creating PollingGroupManager...")
                ' Built on the channel just created or kept, so its polling goes through that
                ' connection.
                m_PollingGroupManager = New PollingGroupManager(m_PlcChannel)
                AddHandler m_PollingGroupManager.Warning, AddressOf OnWarning
                AddHandler m_PollingGroupManager.Info, AddressOf OnInfo
                AddHandler m_PollingGroupManager.Error, AddressOf OnError
                Console.WriteLine("   ✅ PollingGroupManager created (Bulk Limit: 50)")

                If LocalLogFlag Then LocalLogString.AppendLine(" PollingGroupManager created")
            Else
                Console.WriteLine("   ℹ️ PollingGroupManager already exists")
            End If

            If m_WriteEngine Is Nothing Then
                Console.WriteLine("   Creating WriteEngine...")
                ' Takes both m_cfg and the channel.
                m_WriteEngine = New PlcWriteEngine(m_cfg, m_PlcChannel)
                AddHandler m_WriteEngine.Info, Sub(msg As String)
                                                   Console.WriteLine($"[WRITE-INFO] {msg}")
                                                   OASLogs.LogCustomString("Driver-" & m_Name, $"WRITE-INFO: {msg}")
                                               End Sub

                AddHandler m_WriteEngine.Warning, Sub(msg As String)
                                                      Console.WriteLine($"[WRITE-WARN] {msg}")
                                                      OASLogs.LogCustomString("Driver-" & m_Name, $"WRITE-WARN: {msg}")
                                                  End Sub

                ' Write engine errors log only the message; the exception argument is not printed.
                AddHandler m_WriteEngine.Error, Sub(msg As String, ex As Exception)
                                                    Console.WriteLine($"[WRITE-ERROR] {msg}")
                                                    OASLogs.LogCustomString("Driver-" & m_Name, $"WRITE-ERROR: {msg}")
                                                End Sub
                Console.WriteLine("   ✅ WriteEngine created")

                If LocalLogFlag Then LocalLogString.AppendLine(" WriteEngine created")
            Else
                Console.WriteLine("   ℹ️ WriteEngine already exists")
            End If

            m_ConnectCalled = True

            ' Reaching here clears a lost-connection latch left over from before the rebuild.
            If m_SystemErrorABComm03 Then
                m_SystemErrorABComm03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, $"Connected to {m_cfg.IpAddress}", False, False, "")
            End If

            Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            Console.WriteLine($"✅ CONNECT COMPLETE to {m_cfg.IpAddress}")
            Console.WriteLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            Console.WriteLine() ' empty line for separation

            If m_SystemErrorABComm02 Then
                m_SystemErrorABComm02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Channel: Connect: OK", False, False, "")
            End If
        Catch ex As Exception
            Console.WriteLine($"❌ CONNECT FAILED: {ex.Message}")
            Console.WriteLine($"   Stack: {ex.StackTrace}")
            Console.WriteLine()

            ' Marks every registered tag bad before the retry flagged below.
            SetAllTagsToBadQuality($"Connection failed: {ex.Message}")
            If Not m_SystemErrorABComm02 Then
                m_SystemErrorABComm02 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 002", 2, "Channel: Connect: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
            If LocalLogFlag Then LocalLogString.AppendLine(" Connect: Exception: " & ex.Message)
            ' The components may be missing or half built, so the next tick connects again.
            m_DriverInterfaceParameterHasChanged = True
        End Try
        If LocalLogFlag Then LocalLogString.AppendLine(" Connect Completed " & DateTime.Now.ToString("HH:mm:ss.fff"))
        If LocalLogFlag Then OASLogs.LogCustomString("Driver-" & m_Name, LocalLogString.ToString)
    End Sub

    ''' <summary>
    ''' Tears down in dependency order: the polling manager with handlers removed, tags cleared and
    ''' disposal, then the write engine, then the channel both were built on. Each step catches its
    ''' own failure, so one failing dispose does not stop the rest, and every reference is set to
    ''' Nothing afterwards.
    ''' </summary>
    Private Sub DisposeDriverComponents()
        Console.WriteLine("   🔄 DisposeDriverComponents called...")

        ' Cleanup and rebuild polling group manager
        If m_PollingGroupManager IsNot Nothing Then
            Try
                For Each group In m_PollingGroupManager.PollingGroups.Values
                    RemoveHandler group.TagValuesBatchUpdated, AddressOf OnTagValuesBatchUpdated
                Next

                RemoveHandler m_PollingGroupManager.Warning, AddressOf OnWarning
                RemoveHandler m_PollingGroupManager.Info, AddressOf OnInfo
                RemoveHandler m_PollingGroupManager.Error, AddressOf OnError

                ' Tags are cleared after all handlers are removed, so nothing the manager raises
                ' during the clear reaches this class.
                m_PollingGroupManager.ClearAllTags().GetAwaiter().GetResult()

                If TypeOf m_PollingGroupManager Is IDisposable Then
                    DirectCast(m_PollingGroupManager, IDisposable).Dispose()
                End If
            Catch ex As Exception
                Console.WriteLine($"      Warning disposing PollingGroupManager: {ex.Message}")
            End Try
            m_PollingGroupManager = Nothing
        End If

        ' Clean up write engine
        If m_WriteEngine IsNot Nothing Then
            Try
                If TypeOf m_WriteEngine Is IDisposable Then
                    DirectCast(m_WriteEngine, IDisposable).Dispose()
                End If
            Catch ex As Exception
                Console.WriteLine($"      Warning disposing WriteEngine: {ex.Message}")
            End Try
            m_WriteEngine = Nothing
        End If

        ' Clean up PLC channel
        If m_PlcChannel IsNot Nothing Then
            Try
                If TypeOf m_PlcChannel Is IDisposable Then
                    DirectCast(m_PlcChannel, IDisposable).Dispose()
                End If
            Catch ex As Exception
                Console.WriteLine($"      Warning disposing PlcChannel: {ex.Message}")
            End Try
            m_PlcChannel = Nothing
        End If

        ' Allow new setup to occur when parameters change and reconnect successfully
        m_cfg = New PlcConnectionConfig()
        m_ConnectCalled = False

        Console.WriteLine("   ✅ All components disposed, config reset")
        ' NOTE: DO NOT reset m_TagsHaveChanged here
        ' It stays set so that when we reconnect,
        ' the TimerRoutine will call SetupTagDelegatesInGroup
    End Sub

    ' Helper method for setting tags to bad quality
    Private Sub SetAllTagsToBadQuality(ByVal reason As String)
        ' Pushes Nothing with bad quality straight to every registered tag, bypassing the value
        ' queue and the change-detection cache. Connection loss, connect failure and Shutdown call
        ' it. Example: two addresses with three tag paths in total give three updates, and the log
        ' reports 3.
        Try
            Console.WriteLine($"   🔴 Setting all tags to bad quality: {reason}")
            OASLogs.LogCustomString("Driver-" & m_Name, $"Setting all tags to bad quality: {reason}")

            Dim timeStamp As DateTime = If(TimeStampIsUTC, DateTime.UtcNow, DateTime.Now)
            Dim tagsSetToBadQuality As Integer = 0

            ' Set all configured tags to bad quality
            SyncLock m_AddressesAndDelegates
                For Each addressEntry As KeyValuePair(Of String, Object) In m_AddressesAndDelegates
                    Dim fullTagPathCollection As Dictionary(Of String, Object) = CType(addressEntry.Value, Dictionary(Of String, Object))
                    For Each tagEntry As KeyValuePair(Of String, Object) In fullTagPathCollection
                        ' A failing tag update is skipped and not counted, so the remaining tags
                        ' still go bad.
                        Try
                            CType(tagEntry.Value, ClassDriverInterfaceABLogixRuntimeAddressUpdate).UpdateValue(Nothing, timeStamp, False)
                            tagsSetToBadQuality += 1
                        Catch
                        End Try
                    Next
                Next
            End SyncLock
            Console.WriteLine($"   🔴 Set {tagsSetToBadQuality} tags to bad quality")
            OASLogs.LogCustomString("Driver-" & m_Name, $"Set {tagsSetToBadQuality} tags to bad quality")

        Catch ex As Exception
            Console.WriteLine($"   ❌ Error setting tags to bad quality: {ex.Message}")
            OASLogs.LogCustomString("Driver-" & m_Name, $"Error setting tags to bad quality: {ex.Message}")
        End Try
    End Sub
#End Region

#Region "Shutdown"
    Friend Sub Shutdown() Implements IDriverChannel.Shutdown
        ' The interface call is the non-restart form.
        Shutdown(False)
    End Sub

    ''' <summary>
    ''' Runs in three guarded stages: release resources, stop the timer again if it is still
    ''' present, then clear every raised system-error latch with a Shutdown entry. Finally
    ''' m_HasBeenShutdown is set, so the next TagConfigChange can flag a reconnect.
    ''' </summary>
    Friend Sub Shutdown(ByVal RestartShutdown As Boolean)
        Try
            ' Start with bad quality - driver interface is going down
            SetAllTagsToBadQuality("Driver interface shutdown / Driver type changed")

            ' Bad quality is pushed before anything is torn down, while the delegate map still
            ' exists. Change with Infinite stops new ticks before the timer is disposed, and a
            ' tick already running may still finish.
            If localTimer IsNot Nothing Then
                localTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                localTimer.Dispose()
                localTimer = Nothing
            End If

            If m_PollingGroupManager IsNot Nothing Then
                ' Properly dispose of the polling group manager
                Try
                    For Each group In m_PollingGroupManager.PollingGroups.Values
                        RemoveHandler group.TagValuesBatchUpdated, AddressOf OnTagValuesBatchUpdated
                    Next

                    ' Here tags are cleared before the manager's Warning, Info and Error handlers
                    ' are removed, so its messages during the clear still reach the log.
                    m_PollingGroupManager.ClearAllTags().GetAwaiter().GetResult()
                    RemoveHandler m_PollingGroupManager.Warning, AddressOf OnWarning
                    RemoveHandler m_PollingGroupManager.Info, AddressOf OnInfo
                    RemoveHandler m_PollingGroupManager.Error, AddressOf OnError

                    If TypeOf m_PollingGroupManager Is IDisposable Then
                        DirectCast(m_PollingGroupManager, IDisposable).Dispose()
                    End If
                Catch ex As Exception
                    OASLogs.LogCustomString("Driver-" & m_Name, $"Error disposing PollingGroupManager: {ex.Message}")
                End Try
                m_PollingGroupManager = Nothing
            End If

            ' Clears driver-level collections (m_LastValues change-detection cache,
            ' m_LREALWarned warning-suppression cache, m_AddressesAndDelegates tag-to-
            ' delegate map, PollingList group registry) so the next SetupTagDelegatesInGroup
            ' after reconnect starts from a known-empty state.
            Try
                ' Emptied after the manager is gone and its batch handlers are removed, so old
                ' groups cannot refill the cache.
                m_LastValues.Clear()
                m_LREALWarned.Clear()
                m_AddressesAndDelegates.Clear()
                SyncLock PollingList
                    PollingList.Clear()
                End SyncLock
            Catch ex As Exception
                OASLogs.LogCustomString("Driver-" & m_Name, $"Shutdown cache-clear exception: {ex.Message}")
            End Try


            ' Proper disposal of driver components to prevent native resource leaks
            If m_WriteEngine IsNot Nothing Then
                ' Dispose write engine if it implements IDisposable
                If TypeOf m_WriteEngine Is IDisposable Then
                    ' The write engine goes before the channel it uses.
                    DirectCast(m_WriteEngine, IDisposable).Dispose()
                End If
                m_WriteEngine = Nothing
            End If

            If m_PlcChannel IsNot Nothing Then
                ' Dispose PLC channel if it implements IDisposable
                If TypeOf m_PlcChannel Is IDisposable Then
                    DirectCast(m_PlcChannel, IDisposable).Dispose()
                End If
                m_PlcChannel = Nothing
            End If

            ' Native libplctag tag handles are released by finalizers.
            ' Ensure the two-step finalization runs synchronously at shutdown so
            ' any outstanding native tags are unlocked and their handles returned
            ' to libplctag before the process continues or exits.
            Try
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                OASLogs.LogCustomString("Driver-" & m_Name, "Shutdown: forced GC + finalizers to release native libplctag handles")
            Catch
            End Try

        Catch ex As Exception
            OASLogs.LogCustomString("Driver-" & m_Name, $"Shutdown exception: {ex.Message}")
        End Try

        Try

            If OASLogs.m_LogTransactionsABandSiemens Then OASLogs.LogCustomString("Driver-" & m_Name, "Driver Interface: " & m_Name & " Shutdown")
            ' Acts only if the first stage failed before it released the timer.
            If localTimer IsNot Nothing Then
                localTimer.Change(-1, -1)
            End If
        Catch
        End Try

        Try

            ' From here each raised latch is cleared with a Shutdown entry and, when OPC errors go
            ' to alarms, an inactive alarm with the matching key.
            If m_SystemErrorABSmartLicense01 Then
                m_SystemErrorABSmartLicense01 = False
                OASLogs.LogSystemError(0, False, "ABSmart", m_Name, "License - 001", 1, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "License-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "License-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If
            If m_SystemErrorABConfig01 Then

                m_SystemErrorABConfig01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If
            If m_SystemErrorABConfig02 Then

                m_SystemErrorABConfig02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-002", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-002", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If
            If m_SystemErrorABConfig03 Then

                m_SystemErrorABConfig03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-003", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-003", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If
            If m_SystemErrorConfig04 Then

                m_SystemErrorConfig04 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-004", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-004", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If
            If m_SystemErrorConfig05 Then

                m_SystemErrorConfig05 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-005", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Configuration-005", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If
            ' Addresses with failed writes are reported as Shutdown but left in the dictionary.
            If m_SystemErrorABLogixWriteItemList.Count > 0 Then
                Dim SystemErrorKey As String
                For Each SystemErrorKey In m_SystemErrorABLogixWriteItemList.Keys
                    OASLogs.LogSystemError(0, False, "ABSmart", m_Name, "Write-" & SystemErrorKey, 1, m_Name & " Shutdown", False, False, "")
                Next SystemErrorKey
            End If
            If m_SystemErrorABComm01 Then

                m_SystemErrorABComm01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Communications-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Communications-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If
            If m_SystemErrorABComm02 Then

                m_SystemErrorABComm02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Communications-002", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Communications-002", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If

            If m_SystemErrorABComm03 Then

                m_SystemErrorABComm03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim localAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Communications-003", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        localAlarm = New ClassAlarmToProcess(m_Name & "_" & "Communications-003", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarm)
                    End SyncLock
                End If
            End If

            ' Per-item errors are reported and then emptied.
            If m_SystemErrorItem01List.Count > 0 Then
                Dim SystemErrorKey As String
                For Each SystemErrorKey In m_SystemErrorItem01List.Keys
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, SystemErrorKey, 1, "Shutdown", False, False, "")
                Next SystemErrorKey
                m_SystemErrorItem01List.Clear()
            End If

        Catch
        End Try
        m_HasBeenShutdown = True      ' Set this to prevent adding devices at Mode/Interface Change
    End Sub
#End Region

    ' Helper method for PollingGroupManager performance logging
#Region "PollingGroupManager Logs"
    ''' <summary>
    ''' Writes one table row per polling group. Each group property is read in its own Try, so a
    ''' failing property keeps its default and the row still prints. The column labelled Theoretical
    ''' shows actualTagsPerSec, the rate expected from tag count and polling rate, while the column
    ''' labelled Actual shows the group's measured TagsPerSecond.
    ''' </summary>
    Private Sub LogPollingGroupPerformanceMetrics()
        Dim logBuilder As New StringBuilder()

        Try
            ' Get current timestamp (consistent with driver's time handling)
            Dim currentTime As DateTime
            If TimeStampIsUTC Then
                currentTime = DateTime.UtcNow
            Else
                currentTime = DateTime.Now
            End If

            logBuilder.AppendLine("")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            logBuilder.AppendLine($"📊 POLLING GROUP PERFORMANCE METRICS - {currentTime:yyyy-MM-dd HH:mm:ss.fff}")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

            ' STEP 1: Null check - protect against accessing dispose objects
            If m_PollingGroupManager Is Nothing Then
                logBuilder.AppendLine("❌ ERROR: PollingGroupManager is Nothing!")
                OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())
                Return
            End If

            If m_PollingGroupManager.PollingGroups Is Nothing Then
                logBuilder.AppendLine("❌ ERROR: PollingGroups collection is Nothing!")
                OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())
                Return
            End If

            logBuilder.AppendLine($"Total Polling Groups: {m_PollingGroupManager.PollingGroups.Count}")
            logBuilder.AppendLine("")

            ' Log Bad Tag Manager statistics
            Try
                Dim badTagCount = 0
                Dim tagsRecovered = 0

                ' Safe calls - failures leave the default values
                Try
                    ' Bad-tag and recovery counts stay 0 when the manager cannot provide them.
                    badTagCount = m_PollingGroupManager.BadTagCount
                Catch
                End Try
                Try
                    Dim recoveryStats = m_PollingGroupManager.GetRecoveryStatistics()
                    If recoveryStats IsNot Nothing Then
                        tagsRecovered = recoveryStats.TagsRecovered
                    End If
                Catch
                End Try
                ' A failing throttling call, unlike the two counts above, aborts this section and
                ' prints the error line instead of the box.
                Dim currentThrottling As ThrottlingStatus = m_PollingGroupManager.GetThrottlingStatus()

                ' Detailed throttle diagnostics
                logBuilder.AppendLine($"   📋 Throttle Status...")
                logBuilder.AppendLine($"   📋 Current Level: {currentThrottling.CurrentLevel}")
                logBuilder.AppendLine($"   📋 Active: {currentThrottling.IsActive}")
                logBuilder.AppendLine($"   📋 Affected Groups: {currentThrottling.AffectedGroups}")


                ' Log bad tag manager status
                Dim statusText = If(badTagCount = 0, "✅ No Bad Tags",
                             If(badTagCount > 10, "⚠️ High Bad Count",
                                "🔄 Active Recovery"))

                ' Status text: 0 bad tags shows none, more than 10 shows high, and 1 to 10 shows
                ' active recovery.
                logBuilder.AppendLine("┌─────────────────────────────────────────────────────────────────────────────────────────────────────────────────────┐")
                logBuilder.AppendLine($"│ BAD TAG MANAGER: {statusText,-50} │ Total: {badTagCount,6} │ Recovered: {tagsRecovered,6} │")
                logBuilder.AppendLine("└─────────────────────────────────────────────────────────────────────────────────────────────────────────────────────┘")
                logBuilder.AppendLine("")
            Catch ex As Exception
                logBuilder.AppendLine($"❌ ERROR reading Bad Tag Manager: {ex.Message}")
                logBuilder.AppendLine("")
                ' Continue with rest of logging - don't let this error stop everything
            End Try


            ' STEP 3: Enhanced table header with throttle status
            Dim actualTagsPerSecTotal As Double = 0.0
            Dim theoreticalTagsPerSecTotal As Double = 0.0
            logBuilder.AppendLine("┌─────────────┬──────────────────────┬────────────┬───────────┬──────────────┬─────────────┬────────────────┬───────────┬─────────────────┬──────────────┬─────────────────────┐")
            logBuilder.AppendLine("│ Polling Rate│       Status         │ Total Tags │ Good Tags │ Success Rate │   Actual    │  Theoretical   │ Efficiency│ Performance Gap │   Throttle   │     Last Poll       │")
            logBuilder.AppendLine("│     (ms)    │                      │            │           │      (%)     │  Tags/Sec   │    Tags/Sec    │    (%)    │   (Tags/Sec)    │    Status    │                     │")
            logBuilder.AppendLine("├─────────────┼──────────────────────┼────────────┼───────────┼──────────────┼─────────────┼────────────────┼───────────┼─────────────────┼──────────────┼─────────────────────┤")


            ' STEP 4: Process each polling group with enhanced error handling
            Dim groupIndex As Integer = 0
            For Each groupKvp In m_PollingGroupManager.PollingGroups
                Try
                    ' The dictionary key is the group's polling rate in ms.
                    Dim pollingRate As Integer = groupKvp.Key
                    Dim groupInfo As PollingGroup = groupKvp.Value
                    groupIndex += 1

                    ' NULL CHECK 1: Group info exists
                    If groupInfo Is Nothing Then
                        logBuilder.Append($"│ {pollingRate,11} ")
                        logBuilder.Append($"│ {"❌ Group is Nothing!",-20} ")
                        logBuilder.Append($"│ {"",-10} ")
                        logBuilder.Append($"│ {"",-9} ")
                        logBuilder.Append($"│ {"",-12} ")
                        logBuilder.Append($"│ {"",-11} ")
                        logBuilder.Append($"│ {"",-14} ")
                        logBuilder.Append($"│ {"",-9} ")
                        logBuilder.Append($"│ {"",-15} ")
                        logBuilder.Append($"│ {"",-12} ")
                        logBuilder.AppendLine($"│ {"",-19} │")
                        Continue For
                    End If

                    ' EXTRACT: All values with multiple safety layers
                    Dim safePollingRate As Integer = 0

                    ' SAFE EXTRACTION: Each property with exception protection
                    Try
                        safePollingRate = groupInfo.PollingRate
                    Catch ex As Exception
                        ' Falls back to the dictionary key when the group's own rate cannot be
                        ' read.
                        safePollingRate = pollingRate ' Fallback to dictionary key
                        logBuilder.AppendLine($"⚠️ Group {groupIndex}: Exception reading PollingRate - {ex.Message}")
                    End Try

                    Dim tagCount As Integer = 0
                    Dim goodTagCount As Integer = 0
                    Dim qualitySuccessRate As Double = 0.0
                    Dim tagsPerSecond As Double = 0.0
                    Dim isRunning As Boolean = False
                    Dim lastPollTime As DateTime = DateTime.MinValue
                    Dim hasThrottleState As Boolean = False

                    Try
                        tagCount = groupInfo.TagCount
                    Catch
                    End Try

                    Try
                        goodTagCount = groupInfo.GoodTagCount
                    Catch
                    End Try

                    Try
                        qualitySuccessRate = groupInfo.QualitySuccessRate
                    Catch
                    End Try

                    Try
                        tagsPerSecond = groupInfo.TagsPerSecond
                    Catch
                    End Try

                    Try
                        isRunning = groupInfo.IsRunning
                    Catch
                    End Try

                    Try
                        lastPollTime = groupInfo.LastPollTime
                    Catch
                    End Try

                    Try
                        hasThrottleState = groupInfo.HasThrottleState
                    Catch
                    End Try

                    ' CALCULATE: Performance metrics with safety checks
                    Dim actualTagsPerSec As Double = 0.0
                    Dim efficiencyPercent As Double = 0.0
                    Dim performanceGap As Double = 0.0

                    ' Example: 200 tags at 500 ms are expected to give 400 tags/s; a measured 300
                    ' tags/s gives 75.0% efficiency and a gap of 100. Groups with no tags or a
                    ' zero rate leave all three at 0.
                    If safePollingRate > 0 AndAlso tagCount > 0 Then
                        actualTagsPerSec = (tagCount * 1000.0) / safePollingRate
                        actualTagsPerSecTotal += actualTagsPerSec
                        If actualTagsPerSec > 0 Then
                            efficiencyPercent = (tagsPerSecond / actualTagsPerSec) * 100.0
                        End If
                        performanceGap = actualTagsPerSec - tagsPerSecond
                    End If

                    theoreticalTagsPerSecTotal += tagsPerSecond

                    ' STATUS STRINGS: Safely build status displays
                    Dim throttleStatus = If(hasThrottleState, "🚦 Throttled", "✅ Normal")
                    Dim runningStatus = If(isRunning, "✅ Running", "⏹️ Stopped")
                    ' An empty group shows as empty whatever its running state.
                    If tagCount = 0 Then runningStatus = "🔍 Empty Group"
                    ' DateTime.MinValue, the value kept when the property cannot be read, prints
                    ' as Never.
                    Dim lastPollDisplay = If(lastPollTime = DateTime.MinValue, "Never", lastPollTime.ToString("HH:mm:ss"))


                    ' FORMAT: Build the table row with error-safe values
                    logBuilder.Append($"│ {safePollingRate,11} ")
                    logBuilder.Append($"│ {runningStatus,-20} ")
                    logBuilder.Append($"│ {tagCount,10} ")
                    logBuilder.Append($"│ {goodTagCount,9} ")
                    logBuilder.Append($"│ {qualitySuccessRate,11:F1}% ")
                    logBuilder.Append($"│ {tagsPerSecond,11:F1} ")
                    logBuilder.Append($"│ {actualTagsPerSec,14:F0} ")
                    logBuilder.Append($"│ {efficiencyPercent,8:F1}% ")
                    logBuilder.Append($"│ {performanceGap,15:F0} ")
                    logBuilder.Append($"│ {throttleStatus,-12} ")
                    logBuilder.AppendLine($"│ {lastPollDisplay,-19} │")

                Catch ex As Exception
                    ' ERROR in processing this group - log and continue
                    logBuilder.Append($"│ {"ERROR",-11} ")
                    ' A failing row prints the error in place of its cells, and the table
                    ' continues.
                    logBuilder.AppendLine($"│ {$"Error processing group {groupIndex}: {ex.Message}",-139} │")
                End Try
            Next
            logBuilder.AppendLine("└─────────────┴──────────────────────┴────────────┴───────────┴──────────────┴─────────────┴────────────────┴───────────┴─────────────────┴──────────────┴─────────────────────┘")


            ' Send to your logging system
            OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())

        Catch ex As Exception
            ' CRITICAL ERROR: Log the error and try minimal info
            OASLogs.LogCustomString("Driver-" & m_Name, $"❌ CRITICAL ERROR in LogPollingGroupPerformanceMetrics: {ex.Message}{vbCrLf}Stack: {ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Prints the manager's performance snapshot with fixed status bands: throughput above 1000
    ''' tags/s is excellent, above 500 good, otherwise low; a full-cycle response under 50 ms is
    ''' excellent, under 200 ms good, otherwise slow.
    ''' </summary>
    Private Sub LogPerformanceOverview()
        Dim logBuilder As New StringBuilder()

        Try
            Dim currentTime As DateTime
            If TimeStampIsUTC Then
                currentTime = DateTime.UtcNow
            Else
                currentTime = DateTime.Now
            End If

            logBuilder.AppendLine("")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            logBuilder.AppendLine($"🎯 PERFORMANCE OVERVIEW - {currentTime:yyyy-MM-dd HH:mm:ss.fff}")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

            ' Null check
            If m_PollingGroupManager Is Nothing Then
                logBuilder.AppendLine("❌ ERROR: PollingGroupManager is Nothing!")
                OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())
                Return
            End If

            ' Get performance snapshot from new architecture
            Dim snapshot As PerformanceSnapshot = m_PollingGroupManager.GetPerformanceSnapshot()

            If snapshot IsNot Nothing Then
                logBuilder.AppendLine("┌───────────────────────────────────┬────────────────────┬────────────────────┐")
                logBuilder.AppendLine("│            Metric                 │      Value         │       Status       │")
                logBuilder.AppendLine("├───────────────────────────────────┼────────────────────┼────────────────────┤")

                Dim throughputStatus = If(snapshot.CurrentTagsPerSecond > 1000, "✅ Excellent",
                                      If(snapshot.CurrentTagsPerSecond > 500, "🟢 Good", "⚠️ Low"))

                ' Response times come from a separate call, made only when a snapshot exists.
                Dim responseTimes = m_PollingGroupManager.GetAverageResponseTimes()
                Dim responseStatus = If(responseTimes.FullCycleMs < 50, "✅ Excellent",
                                    If(responseTimes.FullCycleMs < 200, "🟢 Good", "⚠️ Slow"))

                logBuilder.Append($"│ {"Total Throughput (tags/sec)",-33} ")
                logBuilder.Append($"│ {snapshot.CurrentTagsPerSecond,18:F1} ")
                logBuilder.AppendLine($"│ {throughputStatus,-18} │")

                logBuilder.Append($"│ {"Full Cycle Response Time (ms)",-33} ")
                logBuilder.Append($"│ {responseTimes.FullCycleMs,18:F1} ")
                logBuilder.AppendLine($"│ {responseStatus,-18} │")

                logBuilder.Append($"│ {"Network Response Time (ms)",-33} ")
                logBuilder.Append($"│ {responseTimes.NetworkMs,18:F1} ")
                logBuilder.AppendLine($"│ {"",18} │")

                logBuilder.Append($"│ {"Quality Rate (%)",-33} ")
                logBuilder.Append($"│ {snapshot.QualityRate,18:F1} ")
                logBuilder.AppendLine($"│ {"",18} │")

                logBuilder.Append($"│ {"Active Polling Groups",-33} ")
                logBuilder.Append($"│ {snapshot.ActivePollingGroups,18} ")
                logBuilder.AppendLine($"│ {"",18} │")

                logBuilder.Append($"│ {"Bad Tags in Recovery",-33} ")
                logBuilder.Append($"│ {snapshot.BadTagsInRecovery,18} ")
                logBuilder.AppendLine($"│ {"",18} │")

                logBuilder.AppendLine("└───────────────────────────────────┴────────────────────┴────────────────────┘")
                logBuilder.AppendLine("")

                ' Lifetime statistics
                logBuilder.AppendLine("Lifetime Statistics:")
                logBuilder.AppendLine($"  Uptime: {snapshot.LifetimeStats.UptimeHours:F1} hours")
                logBuilder.AppendLine($"  Total Batches: {snapshot.LifetimeStats.TotalBatchesProcessed}")
                logBuilder.AppendLine($"  Total Tag Updates: {snapshot.LifetimeStats.TotalTagUpdatesProcessed}")
                logBuilder.AppendLine($"  Average Tags/Sec: {snapshot.LifetimeStats.AverageTagsPerSecond:F1}")
            Else
                logBuilder.AppendLine("⚠️ Performance metrics not available")
            End If

            OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())

        Catch ex As Exception
            OASLogs.LogCustomString("Driver-" & m_Name, $"❌ ERROR in LogPerformanceOverview: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Prints the manager's throttling state, the thresholds in force, each throttled group's
    ''' original and throttled rate, and the last five history entries.
    ''' </summary>
    Private Sub LogAdaptiveThrottling()
        Dim logBuilder As New StringBuilder()

        Try
            Dim currentTime As DateTime
            If TimeStampIsUTC Then
                currentTime = DateTime.UtcNow
            Else
                currentTime = DateTime.Now
            End If

            logBuilder.AppendLine("")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            logBuilder.AppendLine($"🎛️ ADAPTIVE THROTTLING STATUS - {currentTime:yyyy-MM-dd HH:mm:ss.fff}")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

            ' Null check
            If m_PollingGroupManager Is Nothing Then
                logBuilder.AppendLine("❌ ERROR: PollingGroupManager is Nothing!")
                OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())
                Return
            End If

            Dim currentThrottling As ThrottlingStatus = m_PollingGroupManager.GetThrottlingStatus()

            If currentThrottling IsNot Nothing Then
                logBuilder.AppendLine($"Current Status: {If(currentThrottling.IsActive, "🚦 Active", "✅ Normal")}")
                logBuilder.AppendLine($"Throttle Level: {currentThrottling.CurrentLevel}")
                logBuilder.AppendLine($"Affected Groups: {currentThrottling.AffectedGroups}")

                If currentThrottling.IntelligentStatusText IsNot Nothing Then
                    logBuilder.AppendLine($"Intelligent Status: {currentThrottling.IntelligentStatusText}")
                End If

                logBuilder.AppendLine("")

                ' Current thresholds
                If currentThrottling.CurrentThresholds IsNot Nothing Then
                    logBuilder.AppendLine("Current Thresholds:")
                    logBuilder.AppendLine($"  Response Time - Normal: <{currentThrottling.CurrentThresholds.ResponseTime_Normal}ms")
                    logBuilder.AppendLine($"  Response Time - Warning: {currentThrottling.CurrentThresholds.ResponseTime_Warning}ms")
                    logBuilder.AppendLine($"  Response Time - Critical: {currentThrottling.CurrentThresholds.ResponseTime_Critical}ms")
                    logBuilder.AppendLine($"  Response Time - Emergency: >{currentThrottling.CurrentThresholds.ResponseTime_Emergency}ms")
                    logBuilder.AppendLine("")
                    logBuilder.AppendLine($"  Success Rate - Normal: >{currentThrottling.CurrentThresholds.SuccessRate_Normal}%")
                    logBuilder.AppendLine($"  Success Rate - Warning: <{currentThrottling.CurrentThresholds.SuccessRate_Warning}%")
                    logBuilder.AppendLine($"  Success Rate - Critical: <{currentThrottling.CurrentThresholds.SuccessRate_Critical}%")
                    logBuilder.AppendLine($"  Success Rate - Emergency: <{currentThrottling.CurrentThresholds.SuccessRate_Emergency}%")
                    logBuilder.AppendLine("")
                    logBuilder.AppendLine($"  Efficiency - Warning: <{currentThrottling.CurrentThresholds.EfficiencyWarning}%")
                    logBuilder.AppendLine($"  Efficiency - Critical: <{currentThrottling.CurrentThresholds.EfficiencyCritical}%")
                    logBuilder.AppendLine($"  Efficiency - Emergency: <{currentThrottling.CurrentThresholds.EfficiencyEmergency}%")
                End If

                ' Throttled group details
                If currentThrottling.ThrottledGroupDetails IsNot Nothing AndAlso currentThrottling.ThrottledGroupDetails.Count > 0 Then
                    logBuilder.AppendLine("")
                    logBuilder.AppendLine("Throttled Groups:")
                    For Each detail As GroupThrottleState In currentThrottling.ThrottledGroupDetails
                        logBuilder.AppendLine($"  {detail.OriginalRate}ms → {detail.ThrottledRate}ms ({detail.ThrottleLevel})")
                    Next
                End If

                ' Performance history
                If currentThrottling.PerformanceHistory IsNot Nothing AndAlso currentThrottling.PerformanceHistory.Count > 0 Then
                    logBuilder.AppendLine("")
                    logBuilder.AppendLine("Recent Performance History:")
                    ' TakeLast(5) keeps the last five entries in list order when the history holds
                    ' more.
                    For Each snapshot As ThrottlePerformanceSnapshot In currentThrottling.PerformanceHistory.TakeLast(5)
                        logBuilder.AppendLine($"  {snapshot.ThrottleTimestamp:HH:mm:ss}: {snapshot.TagsPerSecond:F1} tags/sec, {snapshot.SuccessRate:F1}% success")
                    Next
                End If
            Else
                logBuilder.AppendLine("⚠️ Throttling status not available")
            End If

            OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())

        Catch ex As Exception
            OASLogs.LogCustomString("Driver-" & m_Name, $"❌ ERROR in LogAdaptiveThrottling: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Sums per-group quality counts and adds quarantine details from the manager. A group whose
    ''' statistics call throws is left out of the totals.
    ''' </summary>
    Private Sub LogQualityManager()
        Dim logBuilder As New StringBuilder()

        Try
            Dim currentTime As DateTime
            If TimeStampIsUTC Then
                currentTime = DateTime.UtcNow
            Else
                currentTime = DateTime.Now
            End If

            logBuilder.AppendLine("")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            logBuilder.AppendLine($"🏥 QUALITY MANAGER STATUS - {currentTime:yyyy-MM-dd HH:mm:ss.fff}")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

            ' Null check
            If m_PollingGroupManager Is Nothing Then
                logBuilder.AppendLine("❌ ERROR: PollingGroupManager is Nothing!")
                OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())
                Return
            End If

            ' Aggregate quality statistics from all polling groups
            Dim totalTags As Integer = 0
            Dim goodQualityTags As Integer = 0
            Dim badQualityTags As Integer = 0
            Dim uncertainQualityTags As Integer = 0

            For Each groupKvp In m_PollingGroupManager.PollingGroups
                Dim group As PollingGroup = groupKvp.Value
                If group IsNot Nothing Then
                    Try
                        Dim groupStats As QualityStatistics = group.GetQualityStatistics()
                        totalTags += groupStats.TotalTags
                        goodQualityTags += groupStats.GoodQualityTags
                        badQualityTags += groupStats.BadQualityTags
                        uncertainQualityTags += groupStats.UncertainQualityTags
                    Catch
                    End Try
                End If
            Next

            Dim badTagCount As Integer = 0
            badTagCount = m_PollingGroupManager.BadTagCount

            Dim badTagsDetails As List(Of BadTagInfo) = m_PollingGroupManager.GetBadTags()

            ' Math.Max with 1 in the rows below and the explicit test here keep an empty manager
            ' at 0% instead of dividing by zero. Example: 120 tags with 80 good give 66.7% good
            ' and 66.7% overall.
            Dim qualityRate As Double = If(totalTags > 0, (goodQualityTags * 100.0 / totalTags), 0)

            logBuilder.AppendLine("┌───────────────────────────────────┬────────────────────┬────────────────────┐")
            logBuilder.AppendLine("│            Metric                 │      Count         │    Percentage      │")
            logBuilder.AppendLine("├───────────────────────────────────┼────────────────────┼────────────────────┤")

            logBuilder.Append($"│ {"Total Tags",-33} ")
            logBuilder.Append($"│ {totalTags,18} ")
            logBuilder.AppendLine($"│ {"",18} │")

            logBuilder.Append($"│ {"Good Quality Tags",-33} ")
            logBuilder.Append($"│ {goodQualityTags,18} ")
            logBuilder.AppendLine($"│ {goodQualityTags * 100.0 / Math.Max(totalTags, 1),17:F1}% │")

            logBuilder.Append($"│ {"Bad Quality Tags",-33} ")
            logBuilder.Append($"│ {badQualityTags,18} ")
            logBuilder.AppendLine($"│ {badQualityTags * 100.0 / Math.Max(totalTags, 1),17:F1}% │")

            logBuilder.Append($"│ {"Uncertain Quality Tags",-33} ")
            logBuilder.Append($"│ {uncertainQualityTags,18} ")
            logBuilder.AppendLine($"│ {uncertainQualityTags * 100.0 / Math.Max(totalTags, 1),17:F1}% │")

            ' Bad tag manager status
            logBuilder.Append($"│ {"Quarantined Tags",-33} ")
            logBuilder.Append($"│ {badTagCount,18} ")
            logBuilder.AppendLine($"│ {"",18} │")

            logBuilder.AppendLine("├───────────────────────────────────┼────────────────────┼────────────────────┤")
            logBuilder.Append($"│ {"Overall Quality",-33} ")
            logBuilder.Append($"│ {"",18} ")
            logBuilder.AppendLine($"│ {qualityRate,17:F1}% │")
            logBuilder.AppendLine("└───────────────────────────────────┴────────────────────┴────────────────────┘")

            Dim recoveryStats As RecoveryStatistics = m_PollingGroupManager.GetRecoveryStatistics()
            If recoveryStats IsNot Nothing Then
                logBuilder.AppendLine("")
                logBuilder.AppendLine("Bad Tag Recovery Statistics:")
                logBuilder.AppendLine($"  Total Bad Tags: {recoveryStats.TotalBadTags}")
                logBuilder.AppendLine($"  Tags Recovered: {recoveryStats.TagsRecovered}")
            End If

            ' Details of bad tags if any
            If badTagsDetails IsNot Nothing AndAlso badTagsDetails.Count > 0 Then
                logBuilder.AppendLine("")
                logBuilder.AppendLine("Bad Tags in Quarantine (showing up to 10):")
                ' At most ten quarantined tags are listed.
                For Each badTag As BadTagInfo In badTagsDetails.Take(10)
                    logBuilder.AppendLine($"  • {badTag.TagName}: {badTag.InitialErrorMessage}")
                Next
            End If

            OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())

        Catch ex As Exception
            OASLogs.LogCustomString("Driver-" & m_Name, $"❌ ERROR in LogQualityManager: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Reports process memory, thread and handle counts, thread-pool capacity and GC counts, then
    ''' rough driver estimates.
    ''' </summary>
    Private Sub LogMemoryAndThreading()
        Dim logBuilder As New StringBuilder()

        Try
            Dim currentTime As DateTime
            If TimeStampIsUTC Then
                currentTime = DateTime.UtcNow
            Else
                currentTime = DateTime.Now
            End If

            logBuilder.AppendLine("")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            logBuilder.AppendLine($"💾 MEMORY AND THREADING STATUS - {currentTime:yyyy-MM-dd HH:mm:ss.fff}")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

            ' Get process information
            Dim currentProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()

            ' Memory usage
            Dim workingSetMb As Long = currentProcess.WorkingSet64 / (1024 * 1024)
            ' Byte counts are divided by 1,048,576 and rounded into a Long. Example: a working set
            ' of 157,286,400 bytes shows as 150 MB, which falls in the Normal band of 100 to 499
            ' MB.
            Dim privateMemoryMb As Long = currentProcess.PrivateMemorySize64 / (1024 * 1024)

            ' Get GC memory (approximate)
            Dim gcMemoryMb As Long = GC.GetTotalMemory(False) / (1024 * 1024)
            logBuilder.AppendLine("┌───────────────────────────────────┬────────────────────┬────────────────────┐")
            logBuilder.AppendLine("│            Metric                 │      Value         │       Status       │")
            logBuilder.AppendLine("├───────────────────────────────────┼────────────────────┼────────────────────┤")

            ' Memory information
            Dim memoryStatus = If(workingSetMb < 100, "✅ Low", If(workingSetMb < 500, "🟢 Normal", "⚠️ High"))

            logBuilder.Append($"│ {"Process Working Set (MB)",-33} ")
            logBuilder.Append($"│ {workingSetMb,18} ")
            logBuilder.AppendLine($"│ {memoryStatus,-18} │")

            logBuilder.Append($"│ {"Private Memory (MB)",-33} ")
            logBuilder.Append($"│ {privateMemoryMb,18} ")
            logBuilder.AppendLine($"│ {"",18} │")

            logBuilder.Append($"│ {"GC Memory (MB)",-33} ")
            logBuilder.Append($"│ {gcMemoryMb,18} ")
            logBuilder.AppendLine($"│ {"",18} │")

            logBuilder.Append($"│ {"Thread Count",-33} ")
            logBuilder.Append($"│ {currentProcess.Threads.Count,18} ")
            logBuilder.AppendLine($"│ {"",18} │")

            logBuilder.Append($"│ {"Handle Count",-33} ")
            logBuilder.Append($"│ {currentProcess.HandleCount,18} ")
            logBuilder.AppendLine($"│ {"",18} │")

            logBuilder.AppendLine("└───────────────────────────────────┴────────────────────┴────────────────────┘")
            logBuilder.AppendLine("")

            ' Thread pool information
            logBuilder.AppendLine("Thread Pool Information:")

            Dim workerThreads As Integer
            Dim completionPortThreads As Integer
            ' These are free threads, not busy ones; the busy count is the maximum below minus
            ' this figure.
            System.Threading.ThreadPool.GetAvailableThreads(workerThreads, completionPortThreads)

            logBuilder.AppendLine($"  Available Worker Threads: {workerThreads}")
            logBuilder.AppendLine($"  Available I/O Threads: {completionPortThreads}")

            Dim maxWorkerThreads As Integer
            Dim maxCompletionPortThreads As Integer
            System.Threading.ThreadPool.GetMaxThreads(maxWorkerThreads, maxCompletionPortThreads)
            logBuilder.AppendLine($"  Max Worker Threads: {maxWorkerThreads}")
            logBuilder.AppendLine($"  Max I/O Threads: {maxCompletionPortThreads}")

            logBuilder.AppendLine("")

            ' GC Collections
            logBuilder.AppendLine("Garbage Collection:")
            logBuilder.AppendLine($"  Gen 0 Collections: {GC.CollectionCount(0)}")
            logBuilder.AppendLine($"  Gen 1 Collections: {GC.CollectionCount(1)}")
            logBuilder.AppendLine($"  Gen 2 Collections: {GC.CollectionCount(2)}")

            ' Driver-specific memory usage estimates
            If m_PollingGroupManager IsNot Nothing Then
                logBuilder.AppendLine("")
                logBuilder.AppendLine("Driver Memory Estimates:")

                Dim groupCount = m_PollingGroupManager.PollingGroups.Count
                Dim totalTags As Integer = 0
                For Each kvp As KeyValuePair(Of Integer, PollingGroup) In m_PollingGroupManager.PollingGroups
                    If kvp.Value IsNot Nothing Then
                        totalTags += kvp.Value.TagCount
                    End If
                Next

                ' Fixed guesses per unit in KB, divided by 1024 for MB. Example: 5,000 tags give
                ' 10,000 KB, shown as 9.8 MB, and 12 groups give 1,200 KB, shown as 1.2 MB.
                Dim estimatedTagMemory = totalTags * 2 ' Rough estimate: 2KB  per tag
                Dim estimatedPoliingGroupMemoryContribution = groupCount * 100 ' Rough estimate: 100KB per polling group

                logBuilder.AppendLine($"  Polling Groups: {groupCount}")
                logBuilder.AppendLine($"  Total Tags: {totalTags}")
                logBuilder.AppendLine($"  Estimated Tag Memory: {estimatedTagMemory / 1024.0:F1} MB")
                logBuilder.AppendLine($"  Estimated Buffer Memory: {estimatedPoliingGroupMemoryContribution / 1024.0:F1} MB")
            End If

            OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())

        Catch ex As Exception
            OASLogs.LogCustomString("Driver-" & m_Name, $"❌ ERROR in LogMemoryAndThreading: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Prints the connection settings held in m_cfg and sums service errors, partial transfers and
    ''' bulk read failures from each group's bulk read engine.
    ''' </summary>
    Private Sub LogCipCommunications()
        Dim logBuilder As New StringBuilder()

        Try
            Dim currentTime As DateTime
            If TimeStampIsUTC Then
                currentTime = DateTime.UtcNow
            Else
                currentTime = DateTime.Now
            End If

            logBuilder.AppendLine("")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")
            logBuilder.AppendLine($"📡 CIP COMMUNICATIONS STATUS - {currentTime:yyyy-MM-dd HH:mm:ss.fff}")
            logBuilder.AppendLine("━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━━")

            ' Check connection status
            If m_PlcChannel Is Nothing Then
                logBuilder.AppendLine("❌ ERROR: PlcChannel is Nothing!")
                OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())
                Return
            End If

            ' Basic connection information
            logBuilder.AppendLine($"Connection Status: {If(m_PlcChannel.IsConnected, "🟢 Connected", "🔴 Disconnected")}")
            logBuilder.AppendLine($"IP Address: {m_cfg.IpAddress}")
            logBuilder.AppendLine($"Backplane/Slot: {m_cfg.Backplane}/{m_cfg.CpuSlot}")
            logBuilder.AppendLine($"Processor Type: {m_cfg.ProcessorType}")
            logBuilder.AppendLine($"Connection Timeout: {m_cfg.ConnectionTimeout}ms")
            logBuilder.AppendLine($"Transaction Timeout: {m_cfg.TransactionTimeout}ms")
            logBuilder.AppendLine($"Reconnect Time: {m_cfg.ReconnectTime}ms")

            ' Get real-time CIP stats from bulk read engines
            If m_PollingGroupManager IsNot Nothing Then
                logBuilder.AppendLine("")
                logBuilder.AppendLine("CIP Communication Statistics (from Bulk Read Engines):")

                ' Aggregate real-time CIP statistics from all active polling groups
                Dim totalServiceErrors As Integer = 0
                Dim totalPartialTransfers As Integer = 0
                Dim totalBulkReadFailures As Integer = 0

                For Each groupKvp In m_PollingGroupManager.PollingGroups
                    Dim group As PollingGroup = groupKvp.Value
                    ' Groups without a bulk read engine, and engines whose stats call throws, add
                    ' nothing.
                    If group IsNot Nothing AndAlso group.BulkReadEngine IsNot Nothing Then
                        Try
                            ' Get REAL-TIME CIP stats from each group's bulk read engine
                            Dim groupCipStats As CipRealTimeStats = group.BulkReadEngine.GetRealTimeCipStats()
                            totalServiceErrors += groupCipStats.ServiceErrors
                            totalPartialTransfers += groupCipStats.PartialTransfers
                            totalBulkReadFailures += groupCipStats.BulkReadFailures
                        Catch
                        End Try
                    End If
                Next

                logBuilder.AppendLine($"  Service Errors: {totalServiceErrors}")
                logBuilder.AppendLine($"  Partial Transfers: {totalPartialTransfers}")
                logBuilder.AppendLine($"  Bulk Read Failures: {totalBulkReadFailures}")

                ' Calculate health metrics based on actual CIP errors
                Dim totalErrors As Integer = totalServiceErrors + totalPartialTransfers + totalBulkReadFailures
                Dim communicationEfficiency As Double = 100.0

                ' Each error takes half a point off 100%, floored at 0. Example: 30 errors give
                ' 85.0%, and 200 or more give 0.0%.
                If totalErrors > 0 Then
                    ' Reduce efficiency based on error ratio
                    communicationEfficiency = Math.Max(0.0, 100.0 - (totalErrors * 0.5))
                End If

                logBuilder.AppendLine($"  Communication Efficiency: {communicationEfficiency:F1}%")
            End If

            OASLogs.LogCustomString("Driver-" & m_Name, logBuilder.ToString())

        Catch ex As Exception
            OASLogs.LogCustomString("Driver-" & m_Name, $"❌ ERROR in LogCipCommunications: {ex.Message}")
        End Try
    End Sub

    ' Memory growth output.
    ' WriteLine/Error.WriteLine goes to stdout/stderr which can fill up when
    ' the service host buffers the pipe.
    Private Sub OutputMemoryGrowthToConsole()
    ' No-op: memory growth is no longer logged to avoid
    ' filling the log file and consuming file-descriptor resources.
    End Sub

    ''' <summary>
    ''' Routes by message text: throttling warnings and persistent CIP failures go to the console,
    ''' and any other warning stops at the transaction log because LogGeneralWarning has an empty
    ''' body. The throttling check comes first, so a message with both markers is treated as
    ''' throttling.
    ''' </summary>
    Private Sub OnWarning(ByVal message As String)
        If OASLogs.m_LogTransactionsABandSiemens Then OASLogs.LogCustomString("Driver-" & m_Name, $"[WARNING] {message}")

        ' A) Pre-overload threshold warnings
        If message.Contains("🎛️ THROTTLING") Then
            LogThrottlingWarning(message)
            Return
        End If
        ' Persistent CIP failure - surface the actionable message to the console.
        If message.Contains("Persistent CIP failure") Then
            LogCipWarning(message)
            Return
        End If
        ' Other warnings at lower level
        LogGeneralWarning(message)
    End Sub

    ''' <summary>
    ''' Only throttling releases and performance improvements reach the console; other info messages
    ''' stop at the transaction log.
    ''' </summary>
    Private Sub OnInfo(ByVal message As String)
        If OASLogs.m_LogTransactionsABandSiemens Then OASLogs.LogCustomString("Driver-" & m_Name, $"[INFO] {message}")

        ' B) Throttling release events
        If message.Contains("✅ THROTTLING RELEASED") Then
            LogThrottlingRelease(message)
            Return
        End If

        ' C) Performance improvement status
        If message.Contains("📈 PERFORMANCE IMPROVED") Then
            LogPerformanceImprovement(message)
            Return
        End If
    End Sub

    ''' <summary>
    ''' Errors go to the console whatever the logging switch.
    ''' </summary>
    Private Sub OnError(ByVal message As String, ByVal ex As Exception)
        LogError(message, ex)
    End Sub

    ' B) LOG THROTTLING WARNING
    Private Sub LogThrottlingWarning(ByVal message As String)
        Console.WriteLine($"[THROTTLE WARNING] {DateTime.Now:HH:mm:ss.fff} - {message}")
    End Sub

    ' C. LOG THROTTLING RELEASE - Performance recovery status
    Private Sub LogThrottlingRelease(ByVal message As String)
        Console.WriteLine($"[THROTTLE RELEASE] {DateTime.Now:HH:mm:ss.fff} - {message}")
    End Sub

    ' D. LOG PERFORMANCE IMPROVEMENT
    Private Sub LogPerformanceImprovement(ByVal message As String)
        Console.WriteLine($"[PERFORMANCE] {DateTime.Now:HH:mm:ss.fff} - {message}")
    End Sub

    ' E. LOG CIP WARNING - Persistent CIP failure escalation.
    ' Plain Console so it shows up alongside other connection messages.
    Private Sub LogCipWarning(ByVal message As String)
        Console.WriteLine($"[CIP WARNING] {DateTime.Now:HH:mm:ss.fff} - {message}")
    End Sub

    ' F. LOG GENERAL WARNING - Low-level status info (minimal spam)
    Private Sub LogGeneralWarning(ByVal message As String)
        ' Only show critical warnings to avoid spam
    End Sub

    ' G. LOG ERROR - All errors to console
    Private Sub LogError(ByVal message As String, ByVal ex As Exception)
        ' ex?.Message yields Nothing when no exception is given, so the line still prints with an
        ' empty tail.
        Console.WriteLine($"[ERROR] {DateTime.Now:HH:mm:ss.fff} - {message}: {ex?.Message}")
    End Sub

#End Region

End Class
