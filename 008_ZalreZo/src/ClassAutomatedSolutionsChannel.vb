' Holds the settings, connection objects and error flags for one PLC communication channel built
' on the AutomatedSolutions ASComm Logix, Legacy and S7 libraries, and serves as its
' IDriverChannel. The constructor records the channel name and raises any system-error flags whose
' field names are passed in, so error state can be carried into a new instance.
' UpdateDriverInterfaceInfo copies a positional settings array into the parameter fields, compares
' each one with a snapshot taken first, and raises m_DriverInterfaceParameterHasChanged on any
' difference; the ForceFailover and ForcePrimary setters raise the same flag. A thread-pool timer
' calls TimerRoutine every 30 milliseconds from construction onward, so these fields are shared
' between that callback and the callers of this class.
Imports System.Collections.Concurrent

Partial Public Class ClassAutomatedSolutionsChannel
    Implements IDriverChannel

    'Channel System Errors
    Private m_DisableEventErrors As Boolean = False

    Private m_ChannelError As Boolean = False
    Private m_DeviceError As Boolean = False
    Private m_NeedsChannelRestart As Boolean = False
    Private m_ListOfErrorsOnRestart As New List(Of Object)
    Private m_ChannelOffline As Boolean = False
    ''' <summary>
    ''' Both times start a century before the current UTC time, so they read as long ago until
    ''' something assigns them.
    ''' </summary>
    Private m_LastChannelOfflineTime As Date = DateTime.UtcNow.AddYears(-100)
    Private m_LastChannelOnlineTime As Date = DateTime.UtcNow.AddYears(-100)

    Private m_ChannelStableClearSeconds As Double = 5  'How long the OPC Server is stable before we clear Channel Errors

    'Has comms and items been started and are waiting for responses
    Private m_GroupsThatShouldBeActive As New HashSet(Of String)

    ''' <summary>
    ''' Each Boolean flag in this block except the write dictionaries can be raised at construction
    ''' by passing its exact field name in InitSystemErrors; configuration flag 01 is also set by a
    ''' failing UpdateDriverInterfaceInfo and cleared by the next successful one.
    ''' </summary>
    Private m_SystemErrorABConfig01 As Boolean = False
    Private m_SystemErrorABConfig02 As Boolean = False
    Private m_SystemErrorABConfig03 As Boolean = False
    Private m_SystemErrorConfig04 As Boolean = False
    Private m_SystemErrorConfig05 As Boolean = False
    Private m_SystemErrorChannel01 As Boolean = False
    Private m_SystemErrorDevice01 As Boolean = False
    Private m_SystemErrorItem01List As New Generic.Dictionary(Of String, Object)

    ''' <summary>
    ''' When the driver type changes, UpdateDriverInterfaceInfo logs every key in these three
    ''' dictionaries, prefixed with "Write-", under its driver family name; the dictionaries
    ''' themselves are not emptied there.
    ''' </summary>
    Private m_SystemErrorABLogixWriteItemList As New Generic.Dictionary(Of String, Object)
    Private m_SystemErrorABClassicWriteItemList As New Generic.Dictionary(Of String, Object)
    Private m_SystemErrorSiemensWriteItemList As New Generic.Dictionary(Of String, Object)
    Private m_SystemErrorABComm01 As Boolean = False  'Timeout
    Private m_SystemErrorABComm02 As Boolean = False  'Not Responding
    Private m_SystemErrorABComm03 As Boolean = False  'Not Connected
    ''' <summary>
    ''' The license flags are raised only through the InitSystemErrors names in the constructor.
    ''' </summary>
    Private m_SystemErrorABLogixLicense01 As Boolean = False
    Private m_SystemErrorABClassicLicense01 As Boolean = False
    Private m_SystemErrorSiemensLicense01 As Boolean = False

    Private m_ConnectCalled As Boolean = False

    ''' <summary>
    ''' True when any of the three AB communication flags or channel flag 01 is set; configuration,
    ''' device, license and write-item flags are not consulted. Example: only m_SystemErrorABComm02
    ''' set gives True, while only m_SystemErrorDevice01 set gives False.
    ''' </summary>
    Friend ReadOnly Property HasCommError As Boolean
        Get
            If m_SystemErrorABComm01 = True Then Return True
            If m_SystemErrorABComm02 = True Then Return True
            If m_SystemErrorABComm03 = True Then Return True
            If m_SystemErrorChannel01 = True Then Return True
            Return False
        End Get
    End Property

    'Define Channel Parameters
    '  Keep the default values in sync with the class definition/
    '  Keep the default values in sync with the class definition/
    '  Keep the default values in sync with the class definition/

    Private m_Name As String = ""
    ''' <summary>
    ''' Every parameter from here to m_OfflineOnError, apart from m_UseFailoverSettings,
    ''' m_ForceFailover, m_ForcePrimary and the two reconnect times, is overwritten by
    ''' UpdateDriverInterfaceInfo from a fixed array index.
    ''' </summary>
    Private m_IPAddress As String = "111.111.111.111"
    Private m_Driver As DriverTypes = DriverTypes.Modbus
    Private m_ABLogixProcessorType As ABlogixProcessorTypes = ABlogixProcessorTypes.ControlLogix
    Private m_ABClassicProcessorType As ABProcessorTypes = ABProcessorTypes.PLC5
    Private m_SiemensProcessorType As SiemensProcessorTypes = SiemensProcessorTypes.S7_1500
    Private m_SiemensLinkType As SiemensLinkTypes = SiemensLinkTypes.PC
    Private m_Backplane As Integer = 1
    Private m_Slot As Integer = 0
    Private m_SiemensRack As Integer = 0
    Private m_SiemensSlot As Integer = 1
    Private m_Simulate As Boolean = False
    Private m_Gateway As Boolean = False
    Private m_ABDriver As ABDriverTypes = ABDriverTypes.CSP
    Private m_TransactionTimeout As Integer = 1000
    Private m_ConnectionTimeout As Integer = 2500
    Private m_AB_CSP_TCPPortNumber As Integer = 2222
    Private m_AB_EIP_TCPPortNumber As Integer = 44818
    Private m_WriteLatestValueOnly As Boolean = False
    Private m_ReadAfterWrite As Boolean = False
    Private m_SingleWrite As Boolean = False
    Private m_EnableFailover As Boolean = False
    ''' <summary>
    ''' The failover address, backplane, slot, rack and port fields mirror the primary ones and each
    ''' change in them raises the parameter-changed flag.
    ''' </summary>
    Private m_Failover_IPAddress As String = "111.111.111.111"
    Private m_Failover_Backplane As Integer = 1
    Private m_Failover_Slot As Integer = 0
    Private m_Failover_SiemensRack As Integer = 0
    Private m_Failover_SiemensSlot As Integer = 1
    Private m_Failover_AB_CSP_TCPPortNumber As Integer = 2222
    Private m_Failover_AB_EIP_TCPPortNumber As Integer = 44818
    ''' <summary>
    ''' Read by IsUsingFailoverParameters and by the ForcePrimary setter, which acts only while this
    ''' is True.
    ''' </summary>
    Private m_UseFailoverSettings As Boolean = False
    Private m_ForceFailover As Boolean = False
    Private m_ForcePrimary As Boolean = False
    Private m_LastReconnectTime As DateTime = DateTime.UtcNow.AddYears(-100) 'remember when we last tried to reconnect
    Private m_LastFailoverReconnectTime As DateTime = DateTime.UtcNow.AddYears(-100) 'remember when we last tried to reconnect
    Private m_OfflineOnError As Boolean = True
    Private m_CheckToReturnToOnlineRate As Double = 60
    ''' <summary>
    ''' Starts as FirstConnect and is put back to FirstConnect by every successful settings update,
    ''' by clearing ForceFailover while failover is enabled, and by forcing primary while failover
    ''' settings are in use.
    ''' </summary>
    Private m_LastFailoverMode As FailOverState = FailOverState.FirstConnect

    Friend ReadOnly Property IsUsingFailoverParameters As Boolean
        Get
            Return m_UseFailoverSettings
        End Get
    End Property

    ''' <summary>
    ''' The setter does nothing unless the value actually changes. With failover enabled, any change
    ''' raises the parameter-changed flag and turning it off also resets the failover mode to
    ''' FirstConnect; with failover disabled only the stored value changes.
    ''' </summary>
    Friend Property ForceFailover As Boolean
        Get
            Return m_ForceFailover
        End Get
        Set(value As Boolean)

            If value <> m_ForceFailover Then
                m_ForceFailover = value
                If m_EnableFailover = True Then
                    If value = False Then
                        m_LastFailoverMode = FailOverState.FirstConnect
                    End If
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Created as a field initializer, so the timer first fires 30 ms after the instance is built
    ''' and then every 30 ms with a null state; Threading.Timer runs each callback on a thread-pool
    ''' thread and starts the next one on schedule even if the previous one is still running.
    ''' </summary>
    Private localTimer As New Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    Private m_InTimerRoutine As Boolean = False

    ''' <summary>
    ''' The setter does nothing unless the value changes, and only a change to True while failover
    ''' is enabled and failover settings are in use resets the mode and raises the parameter-changed
    ''' flag. Example: enabled and on failover settings, False to True resets and raises; the same
    ''' change on primary settings only stores True; True to False always only stores.
    ''' </summary>
    Friend Property ForcePrimary As Boolean
        Get
            Return m_ForcePrimary
        End Get
        Set(value As Boolean)
            If value <> m_ForcePrimary Then
                m_ForcePrimary = value
                If value = True AndAlso m_EnableFailover = True AndAlso m_UseFailoverSettings = True Then
                    m_LastFailoverMode = FailOverState.FirstConnect
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when failover is enabled and primary is not forced; ForceFailover has no part in
    ''' this test.
    ''' </summary>
    Private ReadOnly Property FailoverAllowed As Boolean
        Get
            Return m_EnableFailover = True AndAlso m_ForcePrimary = False
        End Get
    End Property

    ''' <summary>
    ''' Raised by UpdateDriverInterfaceInfo, by its exception path and by the two force setters; no
    ''' member above sets it back to False.
    ''' </summary>
    Private m_DriverInterfaceParameterHasChanged As Boolean
    Private m_DriverInterfaceParameterHaveBeenSetOnce As Boolean
    Private m_HasBeenShutdown As Boolean
    Private m_TagsHaveChanged As Boolean
    ''' <summary>
    ''' One channel and device pair per library family; each stays Nothing until assigned.
    ''' </summary>
    Private myABLogixChannel As AutomatedSolutions.ASCommStd.AB.Logix.Net.Channel
    Private myABLogixDevice As AutomatedSolutions.ASCommStd.AB.Logix.Device

    Private myABClassicChannel As AutomatedSolutions.ASCommStd.AB.Legacy.Net.Channel
    Private myABClassicDevice As AutomatedSolutions.ASCommStd.AB.Legacy.Device

    Private mySiemensChannel As AutomatedSolutions.ASCommStd.SI.S7.Net.Channel
    Private mySiemensDevice As AutomatedSolutions.ASCommStd.SI.S7.Device

    Private PollingList As New Generic.Dictionary(Of String, Object)
    Private m_AddressesAndDelegates As New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' ConcurrentQueue lets different threads enqueue and dequeue without an explicit lock.
    ''' </summary>
    Private m_ABLogixDataQueue As New ConcurrentQueue(Of Object)
    Private m_ABClassicDataQueue As New ConcurrentQueue(Of Object)
    Private m_SiemensDataQueue As New ConcurrentQueue(Of Object)

    'We will push what we get in the queue to the device each time the group executes
    Private m_WriteValuesQueue As New ConcurrentQueue(Of Object)
    Private m_WriteAddressesWithIndexList As New Generic.Dictionary(Of String, Object)

    Private m_DeviceReadTags As New Generic.Dictionary(Of String, Object)
    Private m_TagsAndAddressesThatHaveBeenAddedBefore As New Generic.Dictionary(Of String, Object)

    Private m_DeviceReadItems As New List(Of Object)
    Private m_DeviceReadItemsAvailable As Boolean = False
    Private m_ItemsForDeviceRead As New Generic.Dictionary(Of String, Object)

    Private m_LastMinuteForTransactionStatus As Integer = 0

    ''' <summary>
    ''' Items are appended under a lock on the list object itself, so other code touching
    ''' m_DeviceReadItems must lock that same object. The availability flag is set only after the
    ''' items are added; an empty array still sets it, and passing Nothing makes AddRange throw
    ''' ArgumentNullException.
    ''' </summary>
    Friend Sub UpdateDeviceReadItems(localArrayOfItems() As ClassDriverInterfaceTagAndDelegate)

        SyncLock m_DeviceReadItems
            m_DeviceReadItems.AddRange(localArrayOfItems)
        End SyncLock
        m_DeviceReadItemsAvailable = True

    End Sub

    ''' <summary>
    ''' Each entry of InitSystemErrors that equals a flag's field name sets that flag; unknown names
    ''' are ignored, duplicates set the same flag twice, and Nothing or an empty array leaves all
    ''' flags False. Example: passing {"m_SystemErrorABComm02"} makes HasCommError True from the
    ''' start.
    ''' </summary>
    Public Sub New(NewName As String, InitSystemErrors() As String)
        m_Name = NewName

        If Not InitSystemErrors Is Nothing Then
            For Each item As String In InitSystemErrors
                Select Case item
                    Case "m_SystemErrorABConfig01"
                        m_SystemErrorABConfig01 = True
                    Case "m_SystemErrorABConfig02"
                        m_SystemErrorABConfig02 = True
                    Case "m_SystemErrorABConfig03"
                        m_SystemErrorABConfig03 = True
                    Case "m_SystemErrorConfig04"
                        m_SystemErrorConfig04 = True
                    Case "m_SystemErrorConfig05"
                        m_SystemErrorConfig05 = True
                    Case "m_SystemErrorChannel01"
                        m_SystemErrorChannel01 = True
                    Case "m_SystemErrorDevice01"
                        m_SystemErrorDevice01 = True
                    Case "m_SystemErrorABComm01"
                        m_SystemErrorABComm01 = True
                    Case "m_SystemErrorABComm02"
                        m_SystemErrorABComm02 = True
                    Case "m_SystemErrorABComm03"
                        m_SystemErrorABComm03 = True
                    Case "m_SystemErrorABLogixLicense01"
                        m_SystemErrorABLogixLicense01 = True
                    Case "m_SystemErrorABClassicLicense01"
                        m_SystemErrorABClassicLicense01 = True
                    Case "m_SystemErrorSiemensLicense01"
                        m_SystemErrorSiemensLicense01 = True
                End Select
            Next
        End If

    End Sub

    ''' <summary>
    ''' Expects an array of at least 33 elements whose values convert implicitly to each field's
    ''' type; a Nothing array, a shorter array or an unconvertible value throws inside the Try and
    ''' ends in the Catch.
    ''' </summary>
    Friend Sub UpdateDriverInterfaceInfo(DriverInterfaceInfo() As Object)

        Try
            'Check if if anything has changed and we need to restart a group 
            Dim oldm_Driver As DriverTypes = m_Driver
            ' The snapshot is taken before any assignment. m_Name, m_CheckToReturnToOnlineRate and
            ' m_OfflineOnError are not snapshotted, so changing only those never raises the
            ' parameter-changed flag.
            Dim oldm_IPAddress As String = m_IPAddress
            Dim oldm_ABLogixProcessorType As ABlogixProcessorTypes = m_ABLogixProcessorType
            Dim oldm_ABClassicProcessorType As ABProcessorTypes = m_ABClassicProcessorType
            Dim oldm_SiemensProcessorType As SiemensProcessorTypes = m_SiemensProcessorType
            Dim oldm_SiemensLinkType As SiemensLinkTypes = m_SiemensLinkType
            Dim oldm_Backplane As Integer = m_Backplane
            Dim oldm_Slot As Integer = m_Slot
            Dim oldm_SiemensRack As Integer = m_SiemensRack
            Dim oldm_SiemensSlot As Integer = m_SiemensSlot
            Dim oldm_Simulate As Boolean = m_Simulate
            Dim oldm_Gateway As Boolean = m_Gateway
            Dim oldm_ABDriver As ABDriverTypes = m_ABDriver
            Dim oldm_TransactionTimeout As Integer = m_TransactionTimeout
            Dim oldm_ConnectionTimeout As Integer = m_ConnectionTimeout
            Dim oldm_AB_CSP_TCPPortNumber As Integer = m_AB_CSP_TCPPortNumber
            Dim oldm_AB_EIP_TCPPortNumber As Integer = m_AB_EIP_TCPPortNumber
            Dim oldm_WriteLatestValueOnly As Boolean = m_WriteLatestValueOnly
            Dim oldm_ReadAfterWrite As Boolean = m_ReadAfterWrite
            Dim oldm_SingleWrite As Boolean = m_SingleWrite
            Dim oldm_EnableFailover As Boolean = m_EnableFailover
            Dim oldm_Failover_IPAddress As String = m_Failover_IPAddress
            Dim oldm_Failover_Backplane As Integer = m_Failover_Backplane
            Dim oldm_Failover_Slot As Integer = m_Failover_Slot
            Dim oldm_Failover_SiemensRack As Integer = m_Failover_SiemensRack
            Dim oldm_Failover_SiemensSlot As Integer = m_Failover_SiemensSlot
            Dim oldm_Failover_AB_CSP_TCPPortNumber As Integer = m_Failover_AB_CSP_TCPPortNumber
            Dim oldm_Failover_AB_EIP_TCPPortNumber As Integer = m_Failover_AB_EIP_TCPPortNumber

            ' Transaction logging is optional and keyed by the channel name, which at this point
            ' is still the previous name.
            If FENREVELLogs.m_LogTransactionsABandSiemens = True Then
                FENREVELLogs.LogCustomString("Driver-" & m_Name, "Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo")
            End If
            ' Fields are assigned in order, so an exception at any index leaves the earlier fields
            ' with new values and the later ones with old values. The change checks below are then
            ' skipped, so the Catch flags a restart instead. Indexes 0 and 18 are never read.
            m_Name = DriverInterfaceInfo(1)
            m_Driver = DriverInterfaceInfo(2)
            m_IPAddress = DriverInterfaceInfo(3)
            m_ABLogixProcessorType = DriverInterfaceInfo(4)
            m_ABClassicProcessorType = DriverInterfaceInfo(5)
            m_Backplane = DriverInterfaceInfo(6)
            m_Slot = DriverInterfaceInfo(7)
            m_Simulate = DriverInterfaceInfo(8)
            m_Gateway = DriverInterfaceInfo(9)
            m_ABDriver = DriverInterfaceInfo(10)
            m_TransactionTimeout = DriverInterfaceInfo(11)
            m_ConnectionTimeout = DriverInterfaceInfo(12)
            m_AB_CSP_TCPPortNumber = DriverInterfaceInfo(13)
            m_AB_EIP_TCPPortNumber = DriverInterfaceInfo(14)
            m_SiemensProcessorType = DriverInterfaceInfo(15)
            m_SiemensRack = DriverInterfaceInfo(16)
            m_SiemensSlot = DriverInterfaceInfo(17)
            m_SiemensLinkType = DriverInterfaceInfo(19)

            m_EnableFailover = DriverInterfaceInfo(20)

            m_Failover_IPAddress = DriverInterfaceInfo(21)
            m_Failover_Backplane = DriverInterfaceInfo(22)
            m_Failover_Slot = DriverInterfaceInfo(23)
            m_Failover_AB_CSP_TCPPortNumber = DriverInterfaceInfo(24)
            m_Failover_AB_EIP_TCPPortNumber = DriverInterfaceInfo(25)
            m_Failover_SiemensRack = DriverInterfaceInfo(26)
            m_Failover_SiemensSlot = DriverInterfaceInfo(27)

            m_CheckToReturnToOnlineRate = DriverInterfaceInfo(28)

            m_WriteLatestValueOnly = DriverInterfaceInfo(29)
            m_ReadAfterWrite = DriverInterfaceInfo(30)
            m_SingleWrite = DriverInterfaceInfo(31)

            m_OfflineOnError = DriverInterfaceInfo(32)


            ' Runs after every pass that assigns all fields, even when nothing changed, so both
            ' reconnect times read as a century ago and the failover mode starts again at
            ' FirstConnect.
            m_LastReconnectTime = DateTime.UtcNow.AddYears(-100)
            m_LastFailoverReconnectTime = m_LastReconnectTime
            m_LastFailoverMode = FailOverState.FirstConnect

            ' A driver change raises the flag and then logs every pending write-item key of all
            ' three driver families, using the same False second argument as the OK entry below.
            If oldm_Driver <> m_Driver Then
                m_DriverInterfaceParameterHasChanged = True

                If m_SystemErrorABLogixWriteItemList.Count > 0 Then
                    For Each KeyItem As String In m_SystemErrorABLogixWriteItemList.Keys
                        FENREVELLogs.LogSystemError(0, False, "ABLogix", m_Name, "Write-" & KeyItem, 1, m_Name & " driver type changed", False, False, "")
                    Next
                End If

                If m_SystemErrorABClassicWriteItemList.Count > 0 Then
                    For Each KeyItem As String In m_SystemErrorABClassicWriteItemList.Keys
                        FENREVELLogs.LogSystemError(0, False, "ABClassic", m_Name, "Write-" & KeyItem, 1, m_Name & " driver type changed", False, False, "")
                    Next
                End If

                If m_SystemErrorSiemensWriteItemList.Count > 0 Then
                    For Each KeyItem As String In m_SystemErrorSiemensWriteItemList.Keys
                        FENREVELLogs.LogSystemError(0, False, "Siemens", m_Name, "Write-" & KeyItem, 1, m_Name & " driver type changed", False, False, "")
                    Next
                End If

                'Force a restart of the communication with a new driver
            End If


            ' Each remaining check compares one field with its snapshot; any single difference
            ' sets the flag and none of them clear it. Example: only the slot going from 0 to 2
            ' fires just the slot check and the flag becomes True.
            If oldm_IPAddress <> m_IPAddress Then m_DriverInterfaceParameterHasChanged = True
            If oldm_ABLogixProcessorType <> m_ABLogixProcessorType Then m_DriverInterfaceParameterHasChanged = True
            If oldm_ABClassicProcessorType <> m_ABClassicProcessorType Then m_DriverInterfaceParameterHasChanged = True
            If oldm_SiemensProcessorType <> m_SiemensProcessorType Then m_DriverInterfaceParameterHasChanged = True
            If oldm_SiemensLinkType <> m_SiemensLinkType Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Backplane <> m_Backplane Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Slot <> m_Slot Then m_DriverInterfaceParameterHasChanged = True
            If oldm_SiemensRack <> m_SiemensRack Then m_DriverInterfaceParameterHasChanged = True
            If oldm_SiemensSlot <> m_SiemensSlot Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Simulate <> m_Simulate Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Gateway <> m_Gateway Then m_DriverInterfaceParameterHasChanged = True
            If oldm_ABDriver <> m_ABDriver Then m_DriverInterfaceParameterHasChanged = True
            If oldm_TransactionTimeout <> m_TransactionTimeout Then m_DriverInterfaceParameterHasChanged = True
            If oldm_ConnectionTimeout <> m_ConnectionTimeout Then m_DriverInterfaceParameterHasChanged = True
            If oldm_AB_CSP_TCPPortNumber <> m_AB_CSP_TCPPortNumber Then m_DriverInterfaceParameterHasChanged = True
            If oldm_AB_EIP_TCPPortNumber <> m_AB_EIP_TCPPortNumber Then m_DriverInterfaceParameterHasChanged = True
            If oldm_WriteLatestValueOnly <> m_WriteLatestValueOnly Then m_DriverInterfaceParameterHasChanged = True
            If oldm_ReadAfterWrite <> m_ReadAfterWrite Then m_DriverInterfaceParameterHasChanged = True
            If oldm_SingleWrite <> m_SingleWrite Then m_DriverInterfaceParameterHasChanged = True
            If oldm_EnableFailover <> m_EnableFailover Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Failover_IPAddress <> m_Failover_IPAddress Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Failover_Backplane <> m_Failover_Backplane Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Failover_Slot <> m_Failover_Slot Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Failover_SiemensRack <> m_Failover_SiemensRack Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Failover_SiemensSlot <> m_Failover_SiemensSlot Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Failover_AB_CSP_TCPPortNumber <> m_Failover_AB_CSP_TCPPortNumber Then m_DriverInterfaceParameterHasChanged = True
            If oldm_Failover_AB_EIP_TCPPortNumber <> m_Failover_AB_EIP_TCPPortNumber Then m_DriverInterfaceParameterHasChanged = True

            ' Set only after every assignment succeeded; the Catch never sets it, so a call that
            ' throws on its first run leaves it False.
            m_DriverInterfaceParameterHaveBeenSetOnce = True

            ' A success after an earlier failure clears configuration flag 01, logs the OK entry
            ' and, when OPC errors are included in alarms, queues an alarm with False where the
            ' failure alarm passes True. Example: first call throws and raises the flag, second
            ' call succeeds and clears it with one OK alarm.
            If m_SystemErrorABConfig01 = True Then
                m_SystemErrorABConfig01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Channel: UpdateDriverInterfaceInfo: OK", False, False, "")
                If ModuleCommon.IncludeOPCErrorsInAlarms = True Then
                    Dim newAlarmToProcess As ClassAlarmToProcess
                    ' ModuleCommon.TimeStampIsUTC chooses UTC or local time for the alarm
                    ' timestamp; the rest of the alarm is identical in both branches.
                    If ModuleCommon.TimeStampIsUTC = True Then
                        newAlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-001", "OPC", "Communications", 0, m_Name & " Channel: UpdateDriverInterfaceInfo: OK", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        newAlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-001", "OPC", "Communications", 0, m_Name & " Channel: UpdateDriverInterfaceInfo: OK", False, 0, DateTime.Now, 0, False, True)
                    End If
                    ' Enqueueing under a lock on the queue object serialises with any other code
                    ' holding that same lock.
                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(newAlarmToProcess)
                    End SyncLock
                End If
            End If

        Catch ex As Exception
            ' Logging and alarming happen only on the transition into error, so repeated failing
            ' calls produce one entry until a successful call clears flag 01, while the
            ' transaction log below is written on every failure.
            m_DriverInterfaceParameterHasChanged = True
            If m_SystemErrorABConfig01 = False Then
                m_SystemErrorABConfig01 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 001", 1, "Channel: UpdateDriverInterfaceInfo: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                If ModuleCommon.IncludeOPCErrorsInAlarms = True Then
                    Dim newAlarmToProcess As ClassAlarmToProcess
                    If ModuleCommon.TimeStampIsUTC = True Then
                        newAlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-001", "OPC", "Communications", 0, m_Name & " Channel: UpdateDriverInterfaceInfo: Exception: " & ex.Message, True, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        newAlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-001", "OPC", "Communications", 0, m_Name & " Channel: UpdateDriverInterfaceInfo: Exception: " & ex.Message, True, 0, DateTime.Now, 0, False, True)
                    End If

                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(newAlarmToProcess)
                    End SyncLock
                End If

            End If
            If FENREVELLogs.m_LogTransactionsABandSiemens = True Then
                FENREVELLogs.LogCustomString("Driver-" & m_Name, "*** Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo: Exception: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Explicit interface member that forwards to the Friend method, so calls through
    ''' IDriverChannel and direct calls inside the assembly run identical logic.
    ''' </summary>
    Private Sub IDriverChannel_UpdateDriverInterfaceInfo(DriverInterfaceInfo() As Object) Implements IDriverChannel.UpdateDriverInterfaceInfo
        UpdateDriverInterfaceInfo(DriverInterfaceInfo)

    End Sub

End Class
