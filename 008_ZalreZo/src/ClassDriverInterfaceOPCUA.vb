' Connects a named driver interface to an OPC UA server through ClassDriverInterfaceOPCUAClient
' and moves tag values in both directions. UpdateDriverInterfaceInfo and TagConfigChange only
' store settings, rebuild PollingList and raise flags. The real work happens in TimerRoutine,
' driven by a 30 ms timer: it connects, builds one subscription per update rate in
' SetupTagDelegatesInGroup, sends queued writes, performs one-off device reads and hands received
' values to tag delegates. Client events only enqueue value batches or set a bad-quality flag, so
' tag delegates run on the timer thread. Shutdown disables that work, and a later
' UpdateDriverInterfaceInfo re-enables it.
#Region "Imports"


Imports System.Collections.Concurrent
Imports System.Threading
Imports NormeTra.UaBase
Imports NormeTra.UaClient
Imports NormeTra.UaServer
Imports Newtonsoft.Json.Linq

#End Region

''' <summary>
''' One instance serves one driver interface name, which it stamps on its log entries and hands to
''' the client it creates. Its methods are reached from three kinds of thread: configuration
''' callers, the timer, and client events. Locks guard PollingList, the two concurrent queues and
''' m_DeviceReadItems. The Boolean flags are plain fields that the timer polls on each tick.
''' </summary>
Public Class ClassDriverInterfaceOPCUA
    ''' <summary>
    ''' Each m_SystemError flag records that one error category is currently logged as active. The
    ''' error is logged once, when the flag goes from False to True, and a matching OK entry is
    ''' logged once, when the operation next succeeds and the flag is cleared. This avoids repeating
    ''' the same error on every 30 ms tick. Shutdown clears any flag still set.
    ''' </summary>
    Private m_SystemErrorConfig01 As Boolean = False
    Private m_SystemErrorConfig02 As Boolean = False ' Reserved for Tag Configuration errors
    Private m_SystemErrorConfig03 As Boolean = False
    Private m_SystemErrorConfig04 As Boolean = False
    Private m_SystemErrorConfig05 As Boolean = False
    Private m_SystemErrorChannel01 As Boolean = False
    Private m_SystemErrorDevice01 As Boolean = False
    ''' <summary>
    ''' Acts as a set of node strings, from the NodeIDsandNamespaces of incoming batches; key and
    ''' value are the same string. It holds items currently logged as bad quality or as an
    ''' ExtensionObject that could not be turned into JSON. An entry suppresses repeat logging until
    ''' a good, parsed value removes it.
    ''' </summary>
    Private m_SystemErrorItem01List As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Same set pattern as the list above, limited to items whose DataTypeManager.ParseValue call
    ''' threw. An entry is removed, with an OK log entry, the next time that node parses
    ''' successfully.
    ''' </summary>
    Private m_SystemErrorItem02List As New Dictionary(Of String, Object)
    Private m_SystemErrorComm01 As Boolean = False
    Private m_SystemErrorComm02 As Boolean = False
    Private m_SystemErrorOPCUAWrite_01 As Boolean = False

    Private m_Name As String
    Private m_OPCUAServer As String = ""
    Private m_OPCUAEndPoint As String = ""
    Private m_OPCUAUseSecurity As Boolean = False
    Private m_OPCUADomainNameSecurityOverride As String = ""
    Private m_OPCUADisableEndpointValidation As Boolean = False
    Private m_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
    Private m_OPCUAUsername As String = ""
    Private m_OPCUAPassword As String = ""
    Private m_OPCUAPFXCertificateFilePath As String = ""
    Private m_OPCUAPFXCertificatePassword As String = ""
    Private m_AllowInvalidCertificate As Boolean = False
    ''' <summary>
    ''' These numeric defaults apply only until UpdateDriverInterfaceInfo overwrites them. They are
    ''' passed unchanged into the client's Connect, and a change to any of them forces a disconnect
    ''' and reconnect on the next tick.
    ''' </summary>
    Private m_OPCUAWatchdogTimeout As Double = 60
    Private m_OPCUASessionTimeout As Double = 600
    Private m_OPCUAOperationTimeout As Double = 120
    Private m_OPCUAPublishTimeout As Double = 60
    Private m_OPCUASecureChannelTimeout As Double = 120
    Private m_OPCUAMaxKeepAliveTime As Double = 100
    Private m_OPCUALifetime As Double = 1200
    Private m_OPCUAMaxNotificationsPerPublish As UInteger = 0
    Private m_OPCUAPriority As Byte = 0
    Private m_OPCUAWatchdogCycleTime As Double = 30   ' Period between watchdog checks in seconds
    Private m_OPCUAReconnectDelay As Double = 60      ' Delay before reconnecting watchdog
    Private m_OPCUAReconnectTimeout As Double = 60    ' Number of seconds of trying to reconnect before Failover connection
    Private m_OPCUADefaultNamespaceIndex As Integer = 2
    ''' <summary>
    ''' The failover settings are used here only as Connect arguments. Switching between primary and
    ''' failover is left to the client, which this class reaches through ForceFailover, ForcePrimary
    ''' and IsUsingFailoverParameters.
    ''' </summary>
    Private m_EnableFailover As Boolean = False
    Private m_Failover_OPCUAServer As String = ""
    Private m_Failover_OPCUAEndPoint As String = ""
    Private m_Failover_OPCUAUseSecurity As Boolean = False
    Private m_Failover_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
    Private m_Failover_OPCUAUsername As String = ""
    Private m_Failover_OPCUAPassword As String = ""
    Private m_Failover_OPCUAPFXCertificateFilePath As String = ""
    Private m_Failover_OPCUAPFXCertificatePassword As String = ""
    Private m_UseFailoverSettings As Boolean = False  ' Set to true if failed over to secondary device
    Private m_CheckToReturnToOnlineRate As Double = 60  ' Rate to check if primary PLC comes back online in seconds.

    ''' <summary>
    ''' Starts as Modbus, so subscriptions, writes and device reads stay inactive until
    ''' UpdateDriverInterfaceInfo stores DriverTypes.OPCUA from element 2. Parameter-change
    ''' reconnects and connects in SetupTagDelegatesInGroup do not check this value.
    ''' </summary>
    Private m_Driver As DriverTypes = DriverTypes.Modbus
    ''' <summary>
    ''' This field initializer runs at construction, with a 30 ms due time and a 30 ms period.
    ''' TimerRoutine can therefore start before any settings or tags have arrived, and the empty
    ''' PollingList and default flags make those early ticks harmless. Thread-pool callbacks can
    ''' overlap, which is why m_InTimerRoutine exists.
    ''' </summary>
    Private localTimer As Threading.Timer = New Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' Set under m_TimerRoutineLock when a tick starts its work. A tick that finds it True returns
    ''' at once, so at most one TimerRoutine body runs at a time.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    Private ReadOnly m_TimerRoutineLock As New Object
    ''' <summary>
    ''' Raised by UpdateDriverInterfaceInfo when any stored setting differs, and by Shutdown, the
    ''' disabled path of the timer and TagConfigChange after a shutdown. TimerRoutine clears it,
    ''' then disconnects, clears m_CurrentGroups and connects again.
    ''' </summary>
    Private m_DriverInterfaceParameterHasChanged As Boolean
    ''' <summary>
    ''' Becomes True after the first UpdateDriverInterfaceInfo that finishes its assignments.
    ''' TagConfigChange checks it so that a post-shutdown reconnect is only requested once settings
    ''' exist to connect with.
    ''' </summary>
    Private m_DriverInterfaceParameterHaveBeenSetOnce As Boolean
    ''' <summary>
    ''' Passed as the last-but-one argument to each Connect call and reset to False right after. A
    ''' forced connect is therefore requested at most once per raise of the flag: at construction,
    ''' in Shutdown, in the disabled path of the timer, or in TagConfigChange after shutdown.
    ''' </summary>
    Private m_ForceConnect As Boolean = True
    ''' <summary>
    ''' Set at the end of Shutdown and consumed by the next TagConfigChange, which decides whether
    ''' to request a forced reconnect.
    ''' </summary>
    Private m_HasBeenShutdown As Boolean

    ''' <summary>
    ''' Set by TagConfigChange and by the timer after a reconnect or tag-refresh request. The timer
    ''' clears it before calling SetupTagDelegatesInGroup, so a change arriving during that call
    ''' triggers one more rebuild on the following tick.
    ''' </summary>
    Private m_TagsHaveChanged As Boolean

    ' updates the rates and the monitored items in the group
    Private PollingList As New Dictionary(Of String, Object)

    ' links a delegate to an address and the group name it is in
    ' they key is the address and update rate followed by group name
    ' the Generic is a ClassDriverInterfaceTypeUpdate
    Private m_AddressesAndDelegates As New Dictionary(Of String, Object)

    ' Queue for returned values from OPCUA
    ' Array returned containes
    ' Put into array and then post into queue
    ' (0) UpdateRate
    ' (1) Array of Address
    ' (2) Array of Values in form of JSON
    ' (3) Array of Qualities

    Private m_OPCUADataQueue As New ConcurrentQueue(Of Object)
    ' Queue for Writing Values
    ' FullTagPath
    ' Device Read Type
    ' Offset
    ' Secondary Offset
    ' Numberofpoints
    ' BitNumber
    ' Tag Type
    ' Value to write in form of JSON
    ' Connection is a write
    ' If UseWriteTagsResult is True
    '       Delegate of item
    ' If OPCUA Write
    '     ClassOPCUAWriteData
    ' If not OPCUA Write
    '     Delegate QualityUpdate
    ' UseWriteTagsResult
    ' writeTagsIndex
    ' writeTagsGuid

    Private m_WriteValuesQueue As New ConcurrentQueue(Of Object)

    ' DeviceReadTags is only used for reading tags that have never been used before
    Private m_DeviceReadTags As New Dictionary(Of String, Object)

    ' List of addresses and update rates that hvae been added before so as to not constantly reset it back to bad quality
    Private m_TagsAndAddressesThatHaveBeenAddedBefore As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Holds tag-and-delegate items queued for a one-off read by UpateDeviceReadItems. The timer
    ''' copies and clears it while holding its own lock, and the disabled path discards its
    ''' contents.
    ''' </summary>
    Private m_DeviceReadItems As New List(Of Object)
    ''' <summary>
    ''' Set after the items are added, so the timer sees either no flag or a flag with the items
    ''' already in the list. The timer also connects when the flag is raised, even if the list has
    ''' since been emptied.
    ''' </summary>
    Private m_DeviceReadItemsAvailable As Boolean = False

    Private m_ItemsForDeviceRead As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Mirrors the subscriptions created on the server. The key is the update rate in milliseconds
    ''' as a string, for example "500". The value is the dictionary from node key to
    ''' ClassOPCUANodeIDandNamespace that was subscribed for that rate. Clearing it makes the next
    ''' SetupTagDelegatesInGroup treat every rate as new and call AddMonitoredItems for all items
    ''' again.
    ''' </summary>
    Private m_CurrentGroups As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Created once in the constructor and never replaced here. Connect, Disconnect and Shutdown
    ''' act on this same object for the life of the instance.
    ''' </summary>
    Private m_OPCUAClient As ClassDriverInterfaceOPCUAClient
    ''' <summary>
    ''' Reports False when no client exists, so callers get a plain answer before construction
    ''' completes.
    ''' </summary>
    Friend ReadOnly Property UIConnected As Boolean
        Get
            Return Me.m_OPCUAClient IsNot Nothing AndAlso Me.m_OPCUAClient.IsConnected
        End Get
    End Property

    Friend ReadOnly Property IsUsingFailoverParameters As Boolean
        Get
            Return Me.m_OPCUAClient IsNot Nothing AndAlso Me.m_OPCUAClient.IsUsingFailoverParameters
        End Get
    End Property

    ''' <summary>
    ''' When no client exists the value is dropped without notice. The same holds for ForcePrimary.
    ''' </summary>
    Friend WriteOnly Property ForceFailover As Boolean
        Set(value As Boolean)
            If Me.m_OPCUAClient IsNot Nothing Then
                Me.m_OPCUAClient.ForceFailover = value
            End If
        End Set
    End Property

    Friend WriteOnly Property ForcePrimary As Boolean
        Set(value As Boolean)
            If Me.m_OPCUAClient IsNot Nothing Then
                Me.m_OPCUAClient.ForcePrimary = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set by the ConnectionLost handler on a client thread. The timer reads it after dispatching
    ''' the values of the current tick, then pushes bad quality with no value to every registered
    ''' delegate.
    ''' </summary>
    Private m_SetAllAsBadQuality As Boolean
    ''' <summary>
    ''' True after Shutdown and False after UpdateDriverInterfaceInfo. While True, each tick takes
    ''' the disabled path instead of the normal one.
    ''' </summary>
    Private m_Disabled As Boolean = False

    ''' <summary>
    ''' The two event handlers are attached here and are never detached in this class. They only
    ''' enqueue value batches or set a flag; they do not touch delegates directly.
    ''' </summary>
    Sub New(NewName As String)
        m_Name = NewName
        m_OPCUAClient = New ClassDriverInterfaceOPCUAClient(m_Name)
        AddHandler m_OPCUAClient.ConnectionLost, AddressOf m_OPCUAClient_ConnectionLost
        AddHandler m_OPCUAClient.ValuesChanged, AddressOf m_OPCUAClient_ValuesChanged1
    End Sub

    ''' <summary>
    ''' Appends under the list lock, so several callers can queue reads between ticks. The timer
    ''' sends them all in one ReadNodeIDsandNamespaces batch.
    ''' </summary>
    Friend Sub UpateDeviceReadItems(ByVal localArrayOfItems() As ClassDriverInterfaceTagAndDelegate)
        SyncLock m_DeviceReadItems
            m_DeviceReadItems.AddRange(localArrayOfItems)
        End SyncLock
        ' Raised after the lock is released. A tick that sees the flag before a second caller's
        ' AddRange still picks up those items on a later tick.
        m_DeviceReadItemsAvailable = True
    End Sub

    'Called if the Driver parameters are changed
    Friend Sub UpdateDriverInterfaceInfo(DriverInterfaceInfo() As Object)
        ' Cleared before the Try, so even a call whose settings fail to convert re-enables the
        ' timer's normal path.
        m_Disabled = False
        Try
            ' Save previous state
            Dim localDriverInterface = Me.m_Driver
            ' Every stored setting is copied before the new values overwrite it, so the
            ' comparisons further down can tell whether a reconnect is needed.
            Dim localDriverInterfaceChannel = Me.m_OPCUAServer
            Dim localDriverInterfaceDevice = Me.m_OPCUAEndPoint
            Dim localDriverInterfaceOpcUseSecurity = Me.m_OPCUAUseSecurity
            Dim localDriverInterfaceDomainNameSecurityOverride = Me.m_OPCUADomainNameSecurityOverride
            Dim localDriverInterfaceOPCUADisableEndpointValidation = Me.m_OPCUADisableEndpointValidation
            Dim localDriverInterfaceOPCUAAuthenticationType = Me.m_OPCUAAuthenticationType
            Dim localDriverInterfaceOPCUAUsername = Me.m_OPCUAUsername
            Dim localDriverInterfaceOPCUAPassword = Me.m_OPCUAPassword
            Dim localDriverInterfaceOPCUAPFXCertificateFilePath = Me.m_OPCUAPFXCertificateFilePath
            Dim localDriverInterfaceOPCUAPFXCertificatePassword = Me.m_OPCUAPFXCertificatePassword
            Dim localDriverInterfaceOPCUAAllowInvalidCertificate = Me.m_AllowInvalidCertificate
            Dim localDriverInterfaceOPCUAWatchdogTimeout = Me.m_OPCUAWatchdogTimeout

            Dim localDriverInterfaceOPCUASessionTimeout = Me.m_OPCUASessionTimeout
            Dim localDriverInterfaceOPCUAOperationTimeout = Me.m_OPCUAOperationTimeout
            Dim localDriverInterfaceOPCUALifetime = Me.m_OPCUALifetime
            Dim localDriverInterfaceOPCUAMaxNotificationsPerPublish = Me.m_OPCUAMaxNotificationsPerPublish
            Dim localDriverInterfaceOPCUAPriority = Me.m_OPCUAPriority
            Dim localDriverInterfaceOPCUAPublishTimeout = Me.m_OPCUAPublishTimeout

            Dim localDriverInterfaceOPCUASecureChannelTimeout = Me.m_OPCUASecureChannelTimeout
            Dim localDriverInterfaceOPCUAMaxKeepAliveTime = Me.m_OPCUAMaxKeepAliveTime


            Dim localDriverInterfaceOPCUAWatchdogCycleTime = Me.m_OPCUAWatchdogCycleTime
            Dim localDriverInterfaceOPCUAReconnectDelay = Me.m_OPCUAReconnectDelay
            Dim localDriverInterfaceOPCUAReconnectTimeout = Me.m_OPCUAReconnectTimeout
            Dim localDriverInterfaceOPCUADefaultNamespaceIndex = Me.m_OPCUADefaultNamespaceIndex
            Dim localDriverInterfaceEnableFailover = Me.m_EnableFailover
            Dim localDriverInterfaceFailoverOPCUAServer = Me.m_Failover_OPCUAServer
            Dim localDriverInterfaceFailoverEndPoint = Me.m_Failover_OPCUAEndPoint
            Dim localDriverInterfaceFailoverOpcUseSecurity = Me.m_Failover_OPCUAUseSecurity
            Dim localDriverInterfaceFailoverOPCUAAuthenticationType = Me.m_Failover_OPCUAAuthenticationType
            Dim localDriverInterfaceFailoverOPCUAUsername = Me.m_Failover_OPCUAUsername
            Dim localDriverInterfaceFailoverOPCUAPassword = Me.m_Failover_OPCUAPassword
            Dim localDriverInterfaceFailoverOPCUAPFXCertificateFilePath = Me.m_Failover_OPCUAPFXCertificateFilePath
            Dim localDriverInterfaceFailoverOPCUAPFXCertificatePassword = Me.m_Failover_OPCUAPFXCertificatePassword
            Dim localDriverInterfaceCheckToReturnToOnlineRate = Me.m_CheckToReturnToOnlineRate

            If OASLogs.m_LogTransactionsOPCUA Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " " & "UpdateDriverInterfaceInfo")
            If OASLogs.OPCUATracking Then OASLogs.LogCustomString("OPCUATracking", "Driver Interface: " & m_Name & " " & "UpdateDriverInterfaceInfo")

            ' Elements are read by position and converted implicitly from Object. Elements 0 and 1
            ' are not used here, and the order does not follow the field order; for example,
            ' element 3 is the server and element 9 is the endpoint. A conversion failure jumps to
            ' the Catch with the earlier fields already overwritten, and the change comparison is
            ' then skipped.
            m_Driver = DriverInterfaceInfo(2)
            m_OPCUAServer = DriverInterfaceInfo(3)
            m_OPCUADomainNameSecurityOverride = DriverInterfaceInfo(4)
            m_OPCUAUseSecurity = DriverInterfaceInfo(5)
            m_OPCUAAuthenticationType = DriverInterfaceInfo(6)
            m_OPCUAUsername = DriverInterfaceInfo(7)
            m_OPCUAPassword = DriverInterfaceInfo(8)
            m_OPCUAEndPoint = DriverInterfaceInfo(9)
            m_AllowInvalidCertificate = DriverInterfaceInfo(10)
            m_OPCUAWatchdogTimeout = DriverInterfaceInfo(11)
            m_OPCUASessionTimeout = DriverInterfaceInfo(12)
            m_OPCUAWatchdogCycleTime = DriverInterfaceInfo(13)
            m_OPCUAReconnectDelay = DriverInterfaceInfo(14)
            m_OPCUAReconnectTimeout = DriverInterfaceInfo(15)
            m_EnableFailover = DriverInterfaceInfo(16)
            m_Failover_OPCUAServer = DriverInterfaceInfo(17)
            m_Failover_OPCUAUseSecurity = DriverInterfaceInfo(18)
            m_Failover_OPCUAAuthenticationType = DriverInterfaceInfo(19)
            m_Failover_OPCUAUsername = DriverInterfaceInfo(20)
            m_Failover_OPCUAPassword = DriverInterfaceInfo(21)
            m_Failover_OPCUAEndPoint = DriverInterfaceInfo(22)
            m_CheckToReturnToOnlineRate = DriverInterfaceInfo(23)
            m_OPCUADefaultNamespaceIndex = DriverInterfaceInfo(24)
            m_OPCUAOperationTimeout = DriverInterfaceInfo(25)
            m_OPCUAPublishTimeout = DriverInterfaceInfo(26)
            m_OPCUASecureChannelTimeout = DriverInterfaceInfo(27)
            m_OPCUAMaxKeepAliveTime = DriverInterfaceInfo(28)
            m_OPCUALifetime = DriverInterfaceInfo(29)
            m_OPCUAMaxNotificationsPerPublish = DriverInterfaceInfo(30)
            m_OPCUAPriority = DriverInterfaceInfo(31)
            m_OPCUADisableEndpointValidation = DriverInterfaceInfo(32)
            m_OPCUAPFXCertificateFilePath = DriverInterfaceInfo(33)
            m_OPCUAPFXCertificatePassword = DriverInterfaceInfo(34)
            m_Failover_OPCUAPFXCertificateFilePath = DriverInterfaceInfo(35)
            m_Failover_OPCUAPFXCertificatePassword = DriverInterfaceInfo(36)

            ' Override Certificate validation Certificate
            If m_AllowInvalidCertificate Then
                ' OverrideCertificate is only ever set to True in this method, so once one driver
                ' interface allows invalid certificates or gives a domain-name override, the
                ' shared setting stays on for the rest of the run as far as this class is
                ' concerned.
                OASOPCUA.OverrideCertificate = True
            End If
            If m_OPCUADomainNameSecurityOverride <> "" Then
                OASOPCUA.OverrideCertificate = True
            End If

            ' Check to see if any changes later
            If localDriverInterface <> m_Driver Then m_DriverInterfaceParameterHasChanged = True
            ' Each comparison can only raise the flag, never lower it. A second call with
            ' identical values therefore leaves a change from an earlier call pending until the
            ' timer consumes it.
            If localDriverInterfaceChannel <> m_OPCUAServer Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceDevice <> m_OPCUAEndPoint Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOpcUseSecurity <> m_OPCUAUseSecurity Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceDomainNameSecurityOverride <> m_OPCUADomainNameSecurityOverride Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUADisableEndpointValidation <> m_OPCUADisableEndpointValidation Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAAuthenticationType <> m_OPCUAAuthenticationType Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAUsername <> m_OPCUAUsername Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAPassword <> m_OPCUAPassword Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAPFXCertificateFilePath <> m_OPCUAPFXCertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAPFXCertificatePassword <> m_OPCUAPFXCertificatePassword Then m_DriverInterfaceParameterHasChanged = True

            If localDriverInterfaceOPCUAAllowInvalidCertificate <> m_AllowInvalidCertificate Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAWatchdogTimeout <> m_OPCUAWatchdogTimeout Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUASessionTimeout <> m_OPCUASessionTimeout Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAOperationTimeout <> m_OPCUAOperationTimeout Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAPublishTimeout <> m_OPCUAPublishTimeout Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUASecureChannelTimeout <> m_OPCUASecureChannelTimeout Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAMaxKeepAliveTime <> m_OPCUAMaxKeepAliveTime Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUALifetime <> m_OPCUALifetime Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAMaxNotificationsPerPublish <> m_OPCUAMaxNotificationsPerPublish Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAPriority <> m_OPCUAPriority Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAWatchdogCycleTime <> m_OPCUAWatchdogCycleTime Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAReconnectDelay <> m_OPCUAReconnectDelay Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUAReconnectTimeout <> m_OPCUAReconnectTimeout Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceOPCUADefaultNamespaceIndex <> m_OPCUADefaultNamespaceIndex Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceEnableFailover <> m_EnableFailover Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceFailoverOPCUAServer <> m_Failover_OPCUAServer Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceFailoverEndPoint <> m_Failover_OPCUAEndPoint Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceFailoverOpcUseSecurity <> m_Failover_OPCUAUseSecurity Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceFailoverOPCUAAuthenticationType <> m_Failover_OPCUAAuthenticationType Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceFailoverOPCUAUsername <> m_Failover_OPCUAUsername Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceFailoverOPCUAPassword <> m_Failover_OPCUAPassword Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceFailoverOPCUAPFXCertificateFilePath <> m_Failover_OPCUAPFXCertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceFailoverOPCUAPFXCertificatePassword <> m_Failover_OPCUAPFXCertificatePassword Then m_DriverInterfaceParameterHasChanged = True
            If localDriverInterfaceCheckToReturnToOnlineRate <> m_CheckToReturnToOnlineRate Then m_DriverInterfaceParameterHasChanged = True

            ' Set even when nothing changed, because TagConfigChange only needs to know that
            ' usable settings exist.
            m_DriverInterfaceParameterHaveBeenSetOnce = True

            'Make sure the error log for channel is cleared
            If m_SystemErrorConfig01 = True Then
                ' Reached only on a successful pass, so an earlier configuration exception is
                ' cleared with one OK entry.
                m_SystemErrorConfig01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Channel: UpdateDriverInterfaceInfo: OK", False, False)
            End If
        Catch ex As Exception
            ' Builds the logged text from the exception message and, when the direct inner
            ' exception is an AggregateException, appends a header line and one line for each
            ' inner message. For example, an outer "Failed" with inner messages "A" and "B" logs
            ' "Failed", "Inner Exceptions:", "A" and "B" on separate lines.
            Dim localMessage = ex.Message
            Dim localAggregateExceptions As AggregateException
            Try
                ' GetType() Is GetType(AggregateException) matches that exact type only, and only
                ' one level down. The surrounding empty Catch keeps a failure while formatting
                ' from hiding the original error.
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    localAggregateExceptions = ex.InnerException
                    If localAggregateExceptions.InnerExceptions.Count > 0 Then
                        localMessage = localMessage + vbCrLf + "Inner Exceptions:" + vbCrLf
                        For Each localException In localAggregateExceptions.InnerExceptions
                            localMessage = localMessage + localException.Message + vbCrLf
                        Next
                    End If
                End If
            Catch
            End Try

            ' Logs the error once and then stays quiet until a successful call clears the flag.
            ' Exceptions on later calls still reach the transaction and tracking logs below.
            If m_SystemErrorConfig01 = False Then
                m_SystemErrorConfig01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 001", 1, "Channel: UpdateDriverInterfaceInfo: Exception: " & localMessage, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If

            If OASLogs.m_LogTransactionsOPCUA Then OASLogs.LogTransaction("*** Driver Interface: " & m_Name & " " & "UpdateDriverInterfaceInfo: Exception: " & localMessage)
            If OASLogs.OPCUATracking Then OASLogs.LogCustomString("OPCUATracking", "*** Driver Interface: " & m_Name & " " & "UpdateDriverInterfaceInfo: Exception: " & localMessage)
        End Try
    End Sub

    ''' <summary>
    ''' The two arrays are parallel: key i is a full tag path, and value i carries that tag's
    ''' source, driver data and update delegate. Every call replaces the whole PollingList with the
    ''' tags given, and the timer then reconciles the server's subscriptions with it.
    ''' </summary>
    Friend Sub TagConfigChange(DevicesForTagsKeys() As String, DevicesForTagsValues() As ClassDriverInterfaceTagAndDelegate)
        Try
            ' After a shutdown, an empty PollingList means no tags were subscribed before. Raising
            ' both connection flags then makes the next tick reconnect. This only happens when
            ' settings have been stored at least once, so the connect has a server to use.
            If m_HasBeenShutdown = True Then
                m_HasBeenShutdown = False
                If PollingList.Count = 0 AndAlso m_DriverInterfaceParameterHaveBeenSetOnce = True Then
                    m_ForceConnect = True
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If

            ' Log lines are gathered in one builder and written once at the end, so a large tag
            ' list produces a single transaction entry instead of one per tag.
            Dim LogTrans As New System.Text.StringBuilder
            Dim addressesAndUpdateForGroup As Dictionary(Of String, Object)
            Dim ItemIndex As Integer
            Dim localClassDriverInterfaceTagAndDelegate As ClassDriverInterfaceTagAndDelegate
            Dim localOPCUANodeID As String
            Dim localOPCUANamespace As String
            Dim localOPCUAIdType As ClassParameterOPCUATag.IdTypes
            Dim localOPCUAUpdateRate As Double
            Dim localOPCUARegisterNodeID As Boolean
            Dim localOPCUAQueueSize As UInteger
            Dim localOPCUADiscardOldest As Boolean
            Dim localOPCUASamplingInterval As Double
            Dim localOPCUADataChangeTrigger As ClassOASProperties.OPCUADataChangeTriggerTypes
            Dim localOPCUADeadbandType As ClassOASProperties.OPCUADeadbandTypes
            Dim localOPCUADeadband As Double

            Dim listForAddressesAndDelegates As List(Of Object)
            Dim localClassDriverInterfaceOPCUAUpdate As ClassDriverInterfaceOPCUAUpdate
            Dim localNodeIDKey As String

            If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                LogTrans.AppendLine("Driver Interface: " & Me.m_Name & " " & "TagConfigChange")
            End If

            ' Cleared and rebuilt under the same lock that SetupTagDelegatesInGroup holds, so the
            ' timer never reads a half-built list.
            SyncLock PollingList
                PollingList.Clear()
                ' Indexes both arrays with the keys' length. A values array shorter than the keys
                ' array throws, and the Catch then logs Configuration - 002 with the list left
                ' partly rebuilt.
                For ItemIndex = 0 To DevicesForTagsKeys.GetLength(0) - 1
                    ' the key of the array contains the FullTagPath
                    Dim localTag = DevicesForTagsKeys(ItemIndex)
                    ' the value of the array contains the DriverInterface and delegate.
                    localClassDriverInterfaceTagAndDelegate = DevicesForTagsValues(ItemIndex)
                    ' Tags from other sources are skipped, so a call with no OPC UA tags leaves
                    ' PollingList empty. On the next rebuild that causes every existing
                    ' subscription to be removed.
                    If localClassDriverInterfaceTagAndDelegate.DataSource = ClassParameter.ParameterSourceType.OPCUA Then
                        ' DriverInterfaceData element 0 holds the source type, as read during
                        ' device reads. Elements 1 to 11 hold the node ID, namespace, IdType,
                        ' update rate, register flag, queue size, discard-oldest flag, sampling
                        ' interval, trigger, deadband type and deadband.
                        localOPCUANodeID = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(1)
                        localOPCUANamespace = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(2)
                        localOPCUAIdType = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(3)
                        localOPCUAUpdateRate = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(4)
                        localOPCUARegisterNodeID = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(5)
                        localOPCUAQueueSize = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(6)
                        localOPCUADiscardOldest = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(7)
                        localOPCUASamplingInterval = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(8)
                        localOPCUADataChangeTrigger = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(9)
                        localOPCUADeadbandType = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(10)
                        localOPCUADeadband = localClassDriverInterfaceTagAndDelegate.DriverInterfaceData(11)
                        ' See if update rate group already exists and create if not
                        If PollingList.ContainsKey(localOPCUAUpdateRate) Then
                            ' PollingList has String keys, so the Double rate is converted to its
                            ' text form; a rate of 0.5 becomes the key "0.5". Each value is a
                            ' dictionary from node key to a list of
                            ' ClassDriverInterfaceOPCUAUpdate, one group per distinct rate.
                            addressesAndUpdateForGroup = PollingList(localOPCUAUpdateRate)
                        Else
                            addressesAndUpdateForGroup = New Dictionary(Of String, Object)
                            PollingList.Add(localOPCUAUpdateRate, addressesAndUpdateForGroup)
                        End If
                        ' see if address and update rate exists already and if not add it to the group
                        localNodeIDKey = localOPCUANodeID & "_|_" & localOPCUANamespace & "_|_" & localOPCUAIdType.ToString() & "_|_" & localOPCUAQueueSize.ToString & "_|_" & localOPCUADiscardOldest.ToString() & "_|_" & localOPCUASamplingInterval.ToString & "_|_" & localOPCUADataChangeTrigger.ToString & "_|_" & localOPCUADeadbandType.ToString & "_|_" & localOPCUADeadband.ToString
                        ' The node key joins the node ID, namespace, IdType and the monitored-item
                        ' settings with "_|_". Tags that agree on all of these share one list and
                        ' one monitored item. The register flag is not part of the key, so for
                        ' tags that differ only in that flag, the first one's flag is used when
                        ' subscribing.
                        If addressesAndUpdateForGroup.ContainsKey(localNodeIDKey) Then
                            listForAddressesAndDelegates = addressesAndUpdateForGroup.Item(localNodeIDKey)
                        Else
                            listForAddressesAndDelegates = New List(Of Object)
                            addressesAndUpdateForGroup.Add(localNodeIDKey, listForAddressesAndDelegates)
                        End If
                        ' One update object is created per tag even when tags share a key, so each
                        ' tag keeps its own delegate and all of them receive every value for that
                        ' node.
                        localClassDriverInterfaceOPCUAUpdate = New ClassDriverInterfaceOPCUAUpdate(localClassDriverInterfaceTagAndDelegate.DriverInterface, localOPCUANodeID, localOPCUANamespace, localOPCUAIdType, localOPCUARegisterNodeID, localOPCUAQueueSize, localOPCUADiscardOldest, localOPCUASamplingInterval, localOPCUADataChangeTrigger, localOPCUADeadbandType, localOPCUADeadband)
                        localClassDriverInterfaceOPCUAUpdate.UpdateDelegate = localClassDriverInterfaceTagAndDelegate.DelegateForValueUpdate
                        listForAddressesAndDelegates.Add(localClassDriverInterfaceOPCUAUpdate)
                        ' Now send an update with a bad data quality to clear any alarms that might have previous
                        If m_TagsAndAddressesThatHaveBeenAddedBefore.ContainsKey(localClassDriverInterfaceTagAndDelegate.FullTagPath & localNodeIDKey) = False Then
                            ' The key joins the full tag path and the node key with no separator.
                            ' The bad-quality push happens only the first time a tag and address
                            ' pair is seen by this instance, because the dictionary is never
                            ' cleared here. Re-sending the same configuration therefore does not
                            ' flash existing tags to bad quality.
                            m_TagsAndAddressesThatHaveBeenAddedBefore.Add(localClassDriverInterfaceTagAndDelegate.FullTagPath & localNodeIDKey, localNodeIDKey)
                            localClassDriverInterfaceOPCUAUpdate.UpdateValue(Nothing, Nothing, DateTime.Now, False, False)
                            If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                                LogTrans.AppendLine(" " & "Setting Tag to bad quality on initial change: " & "FullTagPath: " & localClassDriverInterfaceTagAndDelegate.FullTagPath & " " & "NodeID: " & localOPCUANodeID & " " & "Namespace: " & localOPCUANamespace & " " & "IdType: " & localOPCUAIdType.ToString)
                            End If
                        End If
                    End If
                Next
            End SyncLock

            ' Both logs receive the same gathered text. The builder holds at least the header line
            ' whenever either logging switch is on.
            If OASLogs.m_LogTransactionsOPCUA AndAlso LogTrans.Length > 0 Then OASLogs.LogTransaction(LogTrans.ToString)
            If OASLogs.OPCUATracking AndAlso LogTrans.Length > 0 Then OASLogs.LogCustomString("OPCUATracking", LogTrans.ToString)


            'Tags have changed so reset the items for each group in the timer
            m_TagsHaveChanged = True

            'Make sure the error log for channel is cleared
            If m_SystemErrorConfig02 = True Then
                m_SystemErrorConfig02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "Channel: TagConfigChange: OK", False, False)
            End If
        Catch ex As Exception
            Dim localMessage = ex.Message
            Dim localAggregateExceptions As AggregateException
            Try
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType() Is GetType(AggregateException) Then
                    localAggregateExceptions = ex.InnerException
                    If localAggregateExceptions.InnerExceptions.Count > 0 Then
                        localMessage = localMessage + vbCrLf + "Inner Exceptions:" + vbCrLf
                        For Each localException In localAggregateExceptions.InnerExceptions
                            localMessage = localMessage + localException.Message + vbCrLf
                        Next
                    End If
                End If
            Catch
            End Try

            If m_SystemErrorConfig02 = False Then
                m_SystemErrorConfig02 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 002", 2, "Channel: TagConfigChange: Exception: " & localMessage, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If

            If OASLogs.m_LogTransactionsOPCUA Then OASLogs.LogTransaction("*** Driver Interface: " & m_Name & " " & "TagConfigChange: Exception: " & localMessage)
            If OASLogs.OPCUATracking Then OASLogs.LogCustomString("OPCUATracking", "*** Driver Interface: " & m_Name & " " & "TagConfigChange: Exception: " & localMessage)
        End Try
    End Sub

    ' This function is called after the tag configuration have changed and the device groups and devices must be reconfiguried
    Private Sub SetupTagDelegatesInGroup()
        ' localStep is updated as the method progresses so that the three levels of Catch can
        ' report how far they got. Configuration - 003 covers the whole method, 005 covers one
        ' rate group and 004 covers one node inside a group. A failure at an inner level is logged
        ' and skipped while the loops continue.
        Dim localStep = 0
        Try
            localStep = 1
            Dim LogTrans As New System.Text.StringBuilder
            If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                LogTrans.AppendLine("Driver Interface: " & Me.m_Name & " " & "SetupTagDelegatesInGroup")
            End If
            Dim addressesAndUpdateForGroup As Dictionary(Of String, Object)
            Dim localClassDriverInterfaceOPCUAUpdate As ClassDriverInterfaceOPCUAUpdate
            Dim localCountOfGroups As Integer
            Dim localKeyUpdateRateValue As KeyValuePair(Of String, Object)
            Dim listForAddressesAndDelegates As List(Of Object)
            Dim listOfItemsToBeRemoved As List(Of String)
            Dim listOfNodeIDs As List(Of String)
            Dim listOfNamespaces As List(Of String)
            Dim listOfIdTypes As List(Of ClassParameterOPCUATag.IdTypes)
            Dim tagsAndAddresses As Dictionary(Of String, Object)
            Dim listOfRegisterNodeIDs As List(Of Boolean)
            Dim listOfQueueSizes As List(Of UInteger)
            Dim listOfDiscardOldests As List(Of Boolean)
            Dim listOfSamplingIntervals As List(Of Double)
            Dim listOfDataChangeTriggers As List(Of ClassOASProperties.OPCUADataChangeTriggerTypes)
            Dim listOfDeadbandTypes As List(Of ClassOASProperties.OPCUADeadbandTypes)
            Dim listOfDeadbands As List(Of Double)
            Dim localKey As String
            Dim nodeIDsAndNamespaces As Dictionary(Of String, Object)
            Dim nodeIDandNamespace As ClassOPCUANodeIDandNamespace
            Dim index As Integer
            Dim localUpdaterate As Integer

            localStep = 2

            localStep = 5

            ' Now go through the polling list a group at a time and see if any groups need to be created
            localCountOfGroups = 0

            'Now clear the Items for each group so that the monitored items can be rebuilt in the group
            m_ItemsForDeviceRead.Clear()

            ' The rest of the method runs under the PollingList lock, so TagConfigChange waits
            ' rather than replacing the list in the middle of a rebuild.
            localStep = 6

            ' All Groups should have been stopped when this routine was called so that monitored item statuses could be changed
            SyncLock PollingList
                ' First Connect if necessary
                If PollingList.Count > 0 Then
                    localStep = 7

                    ' A connect is attempted only when there are tags. The reason string
                    ' "SetupTagDelegatesInGroup" is passed to the client, and the pending
                    ' m_ForceConnect value is consumed here. With an empty PollingList no connect
                    ' is made, and the loop below has nothing to add.
                    m_OPCUAClient.Connect(m_OPCUAServer, m_OPCUAUseSecurity, m_OPCUADomainNameSecurityOverride, m_OPCUAAuthenticationType, m_OPCUAUsername, m_OPCUAPassword, m_OPCUAPFXCertificateFilePath, m_OPCUAPFXCertificatePassword, m_OPCUAEndPoint, m_AllowInvalidCertificate, m_OPCUAWatchdogTimeout, m_OPCUASessionTimeout, m_OPCUAWatchdogCycleTime, m_OPCUAReconnectDelay, m_OPCUAReconnectTimeout, m_EnableFailover, m_Failover_OPCUAServer, m_Failover_OPCUAUseSecurity, m_Failover_OPCUAAuthenticationType, m_Failover_OPCUAUsername, m_Failover_OPCUAPassword, m_Failover_OPCUAPFXCertificateFilePath, m_Failover_OPCUAPFXCertificatePassword, m_Failover_OPCUAEndPoint, m_CheckToReturnToOnlineRate, m_OPCUADefaultNamespaceIndex, m_OPCUAOperationTimeout, m_OPCUAPublishTimeout, m_OPCUASecureChannelTimeout, m_OPCUAMaxKeepAliveTime, m_OPCUALifetime, m_OPCUAMaxNotificationsPerPublish, m_OPCUAPriority, "SetupTagDelegatesInGroup", m_ForceConnect, m_OPCUADisableEndpointValidation)

                    ' Reset force Connect
                    m_ForceConnect = False
                End If

                localStep = 8

                localStep = 9
                ' The dispatch map is rebuilt from scratch. This also discards one-off device-read
                ' entries ending in "_|_0", so values that arrive later for those reads no longer
                ' reach their delegates.
                m_AddressesAndDelegates.Clear()

                localStep = 10
                ' First make sure the groups have the right rates
                Dim newUpdateRates As Dictionary(Of String, Object)
                ' Collects the millisecond rates still in use. After the loop, any group in
                ' m_CurrentGroups whose rate is missing here has its subscription removed.
                newUpdateRates = New Dictionary(Of String, Object)

                ' One pass per rate group. Monitored items for a group are added or removed only
                ' when the driver is OPC UA and the client is connected; otherwise only the
                ' dispatch map is rebuilt.
                For Each localKeyUpdateRateValue In PollingList
                    Try
                        localStep = 11
                        'new update rate will have to be added here if necessary
                        localUpdaterate = CInt(localKeyUpdateRateValue.Key * 1000)
                        If newUpdateRates.ContainsKey(localUpdaterate) = False Then
                            newUpdateRates.Add(localUpdaterate, localUpdaterate)
                        End If
                        ' See if update rate group already exists and create if not
                        addressesAndUpdateForGroup = localKeyUpdateRateValue.Value

                        ' Fresh lists for each group. Their contents are used only when the group
                        ' is new; an existing group rebuilds its own lists from tagsAndAddresses.
                        listOfNodeIDs = New List(Of String)
                        listOfNamespaces = New List(Of String)
                        listOfIdTypes = New List(Of ClassParameterOPCUATag.IdTypes)
                        tagsAndAddresses = New Dictionary(Of String, Object)
                        listOfRegisterNodeIDs = New List(Of Boolean)
                        listOfQueueSizes = New List(Of UInteger)
                        listOfDiscardOldests = New List(Of Boolean)
                        listOfSamplingIntervals = New List(Of Double)
                        listOfDataChangeTriggers = New List(Of ClassOASProperties.OPCUADataChangeTriggerTypes)
                        listOfDeadbandTypes = New List(Of ClassOASProperties.OPCUADeadbandTypes)
                        listOfDeadbands = New List(Of Double)

                        localStep = 12
                        For Each localKeyUpdateRateValue2 In addressesAndUpdateForGroup
                            Try
                                localStep = 13
                                listForAddressesAndDelegates = localKeyUpdateRateValue2.Value
                                localKey = localKeyUpdateRateValue2.Key

                                localStep = 14

                                localStep = 15
                                ' The first update object in the list stands for every tag sharing
                                ' this node key, since they all agree on the settings that make up
                                ' the key.
                                localClassDriverInterfaceOPCUAUpdate = listForAddressesAndDelegates(0)

                                localStep = 16

                                localStep = 19

                                'turn this into a array of namespaces, address, idType and monitored item attribites for device and item

                                localStep = 20

                                localStep = 22
                                ' These parallel lists must stay the same length, because
                                ' AddMonitoredItems receives them as matched arrays where position
                                ' i describes one monitored item.
                                listOfNodeIDs.Add(localClassDriverInterfaceOPCUAUpdate.OPCUANodeID)
                                listOfNamespaces.Add(localClassDriverInterfaceOPCUAUpdate.OPCUANamespace)
                                listOfIdTypes.Add(localClassDriverInterfaceOPCUAUpdate.OPCUAIdType)
                                listOfRegisterNodeIDs.Add(localClassDriverInterfaceOPCUAUpdate.OPCUARegisterNodeID)
                                listOfQueueSizes.Add(localClassDriverInterfaceOPCUAUpdate.OPCUAQueueSize)
                                listOfDiscardOldests.Add(localClassDriverInterfaceOPCUAUpdate.OPCUADiscardOldest)
                                listOfSamplingIntervals.Add(localClassDriverInterfaceOPCUAUpdate.OPCUASamplingInterval)
                                listOfDataChangeTriggers.Add(localClassDriverInterfaceOPCUAUpdate.OPCUADataChangeTrigger)
                                listOfDeadbandTypes.Add(localClassDriverInterfaceOPCUAUpdate.OPCUADeadbandType)
                                listOfDeadbands.Add(localClassDriverInterfaceOPCUAUpdate.OPCUADeadband)

                                If tagsAndAddresses.ContainsKey(localKey) = False Then
                                    ' tagsAndAddresses becomes the group's record of subscribed
                                    ' items. For a new group, it is stored in m_CurrentGroups as
                                    ' it is.
                                    tagsAndAddresses.Add(localKey, New ClassOPCUANodeIDandNamespace(localClassDriverInterfaceOPCUAUpdate.OPCUANodeID, localClassDriverInterfaceOPCUAUpdate.OPCUANamespace, localClassDriverInterfaceOPCUAUpdate.OPCUAIdType, localClassDriverInterfaceOPCUAUpdate.OPCUARegisterNodeID, localClassDriverInterfaceOPCUAUpdate.OPCUAQueueSize, localClassDriverInterfaceOPCUAUpdate.OPCUADiscardOldest, localClassDriverInterfaceOPCUAUpdate.OPCUASamplingInterval, localClassDriverInterfaceOPCUAUpdate.OPCUADataChangeTrigger, localClassDriverInterfaceOPCUAUpdate.OPCUADeadbandType, localClassDriverInterfaceOPCUAUpdate.OPCUADeadband))
                                End If

                                localStep = 23
                                If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                                    LogTrans.AppendLine(" " & "OPCUA NodeID added: " & "NodeID: " & localClassDriverInterfaceOPCUAUpdate.OPCUANodeID & " " & "Namespace: " & localClassDriverInterfaceOPCUAUpdate.OPCUANamespace & " " & "IdType: " & localClassDriverInterfaceOPCUAUpdate.OPCUAIdType.ToString & " " & "SamplingInterval: " & localClassDriverInterfaceOPCUAUpdate.OPCUASamplingInterval.ToString & " " & "DataChangeTrigger: " & localClassDriverInterfaceOPCUAUpdate.OPCUADataChangeTrigger.ToString & " " & "DeadbandType: " & localClassDriverInterfaceOPCUAUpdate.OPCUADeadbandType.ToString & " " & "Deadband: " & localClassDriverInterfaceOPCUAUpdate.OPCUADeadband.ToString)
                                End If

                                localStep = 24

                                ' Set the delegates for the group
                                ' have to add the delegates to the list first
                                localStep = 25

                                ' The dispatch key is the node key plus "_|_" plus the millisecond
                                ' rate, for example a node key followed by "_|_500". TimerRoutine
                                ' looks values up with the reported node string, "_|_" and
                                ' UpdateRateInMS, so a value reaches these delegates only when the
                                ' client reports the same node key and rate.
                                If m_AddressesAndDelegates.ContainsKey(localKey & "_|_" & localUpdaterate.ToString()) = True Then
                                    ' this error should not occur since the NodeID and Namespace is the key to the items so this error should never be logged
                                    If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                                        LogTrans.AppendLine("*** NodeID and Namespace " & localKey & " is duplicated in same update rate")
                                    End If
                                    If OASLogs.m_LogErrors Then
                                        OASLogs.LogError("*** The " & m_Driver.ToString & " NodeID and Namespace " & localKey & " is duplicated in same update rate")
                                    End If
                                Else
                                    ' The list object itself is stored rather than a copy, so the
                                    ' dispatch map and PollingList share the same update objects.
                                    localStep = 27

                                    ' add the address and UpdateRate to the Group Addresses
                                    m_AddressesAndDelegates.Add(localKey & "_|_" & localUpdaterate.ToString(), localKeyUpdateRateValue2.Value)
                                End If

                                'Make sure the error log for config is cleared
                                If m_SystemErrorConfig04 = True Then
                                    m_SystemErrorConfig04 = False
                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: OK", False, False)
                                End If
                            Catch ex As Exception
                                ' A failure on one node is logged once and skipped; later nodes in
                                ' the same group are still processed.
                                If m_SystemErrorConfig04 = False Then
                                    m_SystemErrorConfig04 = True
                                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: Step: " & localStep.ToString() & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                End If
                            End Try
                        Next

                        localStep = 28

                        ' Now set the monitored items for this group

                        localStep = 29

                        ' When the client is not connected, m_CurrentGroups is left unchanged, but
                        ' the rate is still recorded as in use. The subscription is created on a
                        ' later rebuild, after a reconnect or tag-refresh request sets
                        ' m_TagsHaveChanged again.
                        If m_Driver = DriverTypes.OPCUA Then
                            If m_OPCUAClient.IsConnected = True Then
                                localStep = 30
                                ' Now the subscriptions and monitored items must be created
                                If m_CurrentGroups.ContainsKey(localUpdaterate.ToString) = True Then
                                    ' Existing group: the stored dictionary is compared with the
                                    ' new items. Node keys no longer present are removed from the
                                    ' server, and the stored dictionary is then updated in place.
                                    nodeIDsAndNamespaces = m_CurrentGroups(localUpdaterate.ToString)
                                    listOfItemsToBeRemoved = New List(Of String)
                                    listOfNodeIDs = New List(Of String)
                                    listOfNamespaces = New List(Of String)
                                    listOfIdTypes = New List(Of ClassParameterOPCUATag.IdTypes)
                                    listOfRegisterNodeIDs = New List(Of Boolean)
                                    listOfQueueSizes = New List(Of UInteger)
                                    listOfDiscardOldests = New List(Of Boolean)
                                    listOfSamplingIntervals = New List(Of Double)
                                    listOfDataChangeTriggers = New List(Of ClassOASProperties.OPCUADataChangeTriggerTypes)
                                    listOfDeadbandTypes = New List(Of ClassOASProperties.OPCUADeadbandTypes)
                                    listOfDeadbands = New List(Of Double)

                                    ' For example, if the stored group holds keys A and B and the
                                    ' new tags give B and C, then A is queued for removal.
                                    For Each localNodeIDandNamespace In nodeIDsAndNamespaces.Keys
                                        If tagsAndAddresses.ContainsKey(localNodeIDandNamespace) = False Then
                                            listOfItemsToBeRemoved.Add(localNodeIDandNamespace)
                                            If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                                                LogTrans.AppendLine("Removing Item " & localNodeIDandNamespace & " from Group with rate" & localUpdaterate.ToString)
                                            End If
                                        End If
                                    Next

                                    ' Every current item, not only the new ones, goes into the add
                                    ' lists. Continuing the example, both B and C are passed to
                                    ' AddMonitoredItems, and C is added to the stored dictionary.
                                    For Each localNodeIDandNamespace In tagsAndAddresses
                                        nodeIDandNamespace = localNodeIDandNamespace.Value
                                        If nodeIDsAndNamespaces.ContainsKey(localNodeIDandNamespace.Key) = False Then
                                            nodeIDsAndNamespaces.Add(localNodeIDandNamespace.Key, nodeIDandNamespace)
                                        End If
                                        listOfNodeIDs.Add(nodeIDandNamespace.NodeID)
                                        listOfNamespaces.Add(nodeIDandNamespace.TheNamespace)
                                        listOfIdTypes.Add(nodeIDandNamespace.IdType)
                                        listOfRegisterNodeIDs.Add(nodeIDandNamespace.RegisterNodeID)
                                        listOfQueueSizes.Add(nodeIDandNamespace.QueueSize)
                                        listOfDiscardOldests.Add(nodeIDandNamespace.DiscardOldest)
                                        listOfSamplingIntervals.Add(nodeIDandNamespace.SamplingInterval)
                                        listOfDataChangeTriggers.Add(nodeIDandNamespace.DataChangeTrigger)
                                        listOfDeadbandTypes.Add(nodeIDandNamespace.DeadbandType)
                                        listOfDeadbands.Add(nodeIDandNamespace.Deadband)
                                        If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                                            LogTrans.AppendLine("Adding Item " & localNodeIDandNamespace.Key & " to Group with rate" & localUpdaterate.ToString)
                                        End If
                                    Next

                                    If listOfItemsToBeRemoved.Count > 0 Then
                                        ' The removal is sent to the server before the stored
                                        ' record is changed, and it uses the millisecond rate to
                                        ' identify the subscription.
                                        m_OPCUAClient.RemoveMonitoredItems(localUpdaterate, listOfItemsToBeRemoved.ToArray)
                                        For Each localNodeIDandNamespace In listOfItemsToBeRemoved
                                            If nodeIDsAndNamespaces.ContainsKey(localNodeIDandNamespace) = True Then
                                                nodeIDsAndNamespaces.Remove(localNodeIDandNamespace)
                                            End If
                                        Next
                                    End If
                                    ' The add call is skipped only when the group has no items
                                    ' left.
                                    If listOfNodeIDs.Count > 0 Then
                                        m_OPCUAClient.AddMonitoredItems(localUpdaterate, listOfNodeIDs.ToArray, listOfNamespaces.ToArray, listOfIdTypes.ToArray, listOfRegisterNodeIDs.ToArray, listOfQueueSizes.ToArray, listOfDiscardOldests.ToArray, listOfSamplingIntervals.ToArray, listOfDataChangeTriggers.ToArray, listOfDeadbandTypes.ToArray, listOfDeadbands.ToArray)
                                    End If

                                Else
                                    ' Are all the subscriptions and monitored Items created at the beginning?
                                    m_OPCUAClient.AddMonitoredItems(localUpdaterate, listOfNodeIDs.ToArray, listOfNamespaces.ToArray, listOfIdTypes.ToArray, listOfRegisterNodeIDs.ToArray, listOfQueueSizes.ToArray, listOfDiscardOldests.ToArray, listOfSamplingIntervals.ToArray, listOfDataChangeTriggers.ToArray, listOfDeadbandTypes.ToArray, listOfDeadbands.ToArray)
                                    ' New group: the monitored items are created first, then the
                                    ' group's dictionary is recorded. A later rebuild compares
                                    ' against this record and updates it.
                                    m_CurrentGroups.Add(localUpdaterate.ToString, tagsAndAddresses)
                                    If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                                        For index = 0 To listOfNodeIDs.Count - 1
                                            LogTrans.AppendLine("Adding NodeID " & listOfNodeIDs(index) & " Namespace: " & listOfNamespaces(index) & " IdType: " & listOfIdTypes(index).ToString & " to new Group with rate " & localUpdaterate.ToString)
                                        Next
                                    End If
                                End If
                            End If
                        End If
                        localStep = 35

                        localStep = 36
                        localCountOfGroups = localCountOfGroups + 1

                        'Make sure the error log for config is cleared
                        If m_SystemErrorConfig05 = True Then
                            m_SystemErrorConfig05 = False
                            OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: OK", False, False)
                        End If

                    Catch ex As Exception
                        ' A failure in one rate group is logged once under Configuration - 005,
                        ' and the other groups are still processed.
                        If m_SystemErrorConfig05 = False Then
                            m_SystemErrorConfig05 = True
                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: Step: " & localStep.ToString() & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        End If
                    End Try
                Next

                ' remove monitoried items and subscriptions for rates that no longer exist

                Dim localUpdateRatesToBeRemoved As New List(Of Object)
                ' The String keys are converted to Integer through the loop variable, and back to
                ' String for the lookups. For example, a stored group "500" with no 500 ms tags
                ' left has RemoveSubscription(500) called when the driver is OPC UA.
                For Each localUpdaterate In m_CurrentGroups.Keys

                    If newUpdateRates.ContainsKey(localUpdaterate) = False Then
                        localUpdateRatesToBeRemoved.Add(localUpdaterate)
                        ' For OPCUA, the subscription will be removed
                        If m_Driver = DriverTypes.OPCUA Then
                            m_OPCUAClient.RemoveSubscription(localUpdaterate)
                        End If
                    End If
                Next
                ' Removal happens in a second loop because a dictionary cannot be modified while
                ' its Keys are being enumerated.
                For Each localUpdaterate In localUpdateRatesToBeRemoved
                    ' remove the update rate from the current groups
                    If m_CurrentGroups.ContainsKey(localUpdaterate) Then
                        m_CurrentGroups.Remove(localUpdaterate)
                    End If
                Next
            End SyncLock

            If OASLogs.m_LogTransactionsOPCUA AndAlso LogTrans.Length > 0 Then OASLogs.LogTransaction(LogTrans.ToString)
            If OASLogs.OPCUATracking AndAlso LogTrans.Length > 0 Then OASLogs.LogCustomString("OPCUATracking", LogTrans.ToString)

            'Make sure the error log for config is cleared
            If m_SystemErrorConfig03 = True Then
                m_SystemErrorConfig03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: OK", False, False)
            End If
        Catch ex As Exception
            ' An outer failure, including one from Connect, is logged once with the last step
            ' reached. The lock is released by SyncLock even when an exception occurs.
            If m_SystemErrorConfig03 = False Then
                m_SystemErrorConfig03 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: Step: " & localStep.ToString() & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If

            If OASLogs.m_LogTransactionsOPCUA Then OASLogs.LogTransaction("*** Driver Interface: " & m_Name & " " & "SetupTagDelegatesInGroup: Step: " & localStep.ToString() & " Exception: " & ex.Message())
            If OASLogs.OPCUATracking Then OASLogs.LogCustomString("OPCUATracking", "*** Driver Interface: " & m_Name & " " & "SetupTagDelegatesInGroup: " & "Step: " & localStep.ToString() & " Exception: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Only enqueues; the timer sends the write on a later tick. Code that reads these arrays uses
    ''' these positions: 2 node ID, 3 namespace, 4 IdType, 5 value, 6 write type, 11 a flag for a
    ''' pending write-complete callback, 12 its ClassOPCUAWriteData, 13 a quality delegate, and 14
    ''' to 16 the write-tags result flag, index and guid.
    ''' </summary>
    Friend Sub WriteValue(DriverSpecificInfo() As Object)
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each tick does the following in order: reconnect if settings changed or a refresh was
    ''' requested, rebuild subscriptions, send queued writes, dispatch received values, apply a
    ''' pending bad-quality push, and perform one-off device reads. When the runtime is stopped or
    ''' the instance is disabled, it instead fails the pending work and drops the queues.
    ''' </summary>
    Private Sub TimerRoutine(State As Object)
        Dim LogTrans As New System.Text.StringBuilder
        Dim localClassDriverInterfaceOPCUAUpdate As ClassDriverInterfaceOPCUAUpdate
        Dim localClassOPCUADataValues As ClassOPCUADataValues
        Dim listForAddressesAndDelegates As List(Of Object)

        Dim localEnterTimerRoutine As Boolean = False
        ' The check and the set happen inside one lock, so two overlapping timer callbacks cannot
        ' both enter. The one that loses simply returns until the next tick.
        SyncLock m_TimerRoutineLock
            If m_InTimerRoutine = False Then
                m_InTimerRoutine = True
                localEnterTimerRoutine = True
            End If
        End SyncLock
        If localEnterTimerRoutine Then
            'Don't Reenter Timer routine

            If ModuleCommon.RuntimeStarted = False Or m_Disabled = True Then
                ' A disconnect here also raises both connection flags, so that when the runtime
                ' starts again or settings re-enable the instance, the normal path reconnects from
                ' scratch.
                If m_OPCUAClient.IsConnected = True Then
                    m_OPCUAClient.Disconnect()
                    m_ForceConnect = True
                    m_DriverInterfaceParameterHasChanged = True
                End If

                ' Writes still queued are failed instead of sent. Each gets a BadNoCommunication
                ' write-complete when element 11 is set, write-tags result 5 when element 14 is
                ' set, and a quality update of False.
                SyncLock m_WriteValuesQueue
                    If m_WriteValuesQueue.Count > 0 Then
                        While m_WriteValuesQueue.Count > 0
                            Dim objectArray() As Object = Nothing
                            Dim localObject As Object = Nothing
                            m_WriteValuesQueue.TryDequeue(localObject)
                            ' Fill up ObjectArray from Object
                            objectArray = localObject
                            ' Generate Write complete if enabled
                            If objectArray(11) Then
                                ' The transaction and callback are cast to the server library's
                                ' types and invoked only when okToUse is set. A failure in the
                                ' callback is swallowed so the remaining queued writes are still
                                ' failed.
                                Try
                                    Dim localClassOPCUAWriteData As ClassOPCUAWriteData = objectArray(12)
                                    If localClassOPCUAWriteData.okToUse Then
                                        CType(CType(localClassOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(localClassOPCUAWriteData.operationHandle, CType(localClassOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, StatusCodes.BadNoCommunication, False)
                                    End If
                                Catch
                                End Try
                            End If

                            ' Update the write results if necessary
                            Dim localuseWriteTagsResult As Boolean = objectArray(14)
                            ' Result code 5 marks writes dropped because communication is
                            ' disabled. The normal write path uses 10 for writes that failed while
                            ' being prepared.
                            If localuseWriteTagsResult Then
                                Dim localWriteTagsIndex As Integer = objectArray(15)
                                Dim localWriteTagsGuid As String = objectArray(16)
                                ModuleCommon_Utils.SetWriteTagsResult(localuseWriteTagsResult, localWriteTagsGuid, localWriteTagsIndex, 5)
                            End If
                            ' Call the quality update delegate to update quality on failure
                            Try
                                ' Element 13 must be a DelegateQualityUpdate; anything else makes
                                ' the cast throw, which is swallowed.
                                CType(objectArray(13), ModuleCommon.DelegateQualityUpdate).Invoke(False)
                            Catch
                            End Try

                        End While
                    End If
                End SyncLock

                ' Value batches received while disabled are discarded, so stale data is not
                ' delivered when the instance resumes.
                SyncLock m_OPCUADataQueue
                    If m_OPCUADataQueue.Count > 0 Then
                        m_OPCUADataQueue.Clear()
                    End If
                End SyncLock

                SyncLock m_DeviceReadItems
                    If m_DeviceReadItems.Count > 0 Then
                        m_DeviceReadItems.Clear()
                    End If
                End SyncLock

                ' Clearing the subscribed-group record means the next rebuild creates every
                ' subscription anew instead of comparing against groups that may no longer exist
                ' on the server.
                m_CurrentGroups.Clear()

                ' A connection-lost notice received while disabled is dropped, so no bad-quality
                ' push follows when the instance resumes.
                m_SetAllAsBadQuality = False

                ' The guard must be released here because Return skips the reset at the end of the
                ' routine.
                m_InTimerRoutine = False
                Return
            End If

            Try
                ' A settings change takes priority over a pending tag refresh in the same tick.
                ' The refresh flag stays set and is handled on a later tick, once no change is
                ' pending.
                If m_DriverInterfaceParameterHasChanged Then
                    If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                        LogTrans.AppendLine("Driver Interface: " & m_Name & " " & "Parameters have changed")
                    End If

                    m_DriverInterfaceParameterHasChanged = False
                    'Reset the Device on parameter change
                    m_OPCUAClient.Disconnect()
                    'Reset the groups as they will have to be readded
                    m_CurrentGroups.Clear()

                    ' Connects with the new settings and the reason
                    ' "DriverInterfaceParameterHasChanged". The subscription record was cleared
                    ' above, so every group is created again.
                    m_OPCUAClient.Connect(m_OPCUAServer, m_OPCUAUseSecurity, m_OPCUADomainNameSecurityOverride, m_OPCUAAuthenticationType, m_OPCUAUsername, m_OPCUAPassword, m_OPCUAPFXCertificateFilePath, m_OPCUAPFXCertificatePassword, m_OPCUAEndPoint, m_AllowInvalidCertificate, m_OPCUAWatchdogTimeout, m_OPCUASessionTimeout, m_OPCUAWatchdogCycleTime, m_OPCUAReconnectDelay, m_OPCUAReconnectTimeout, m_EnableFailover, m_Failover_OPCUAServer, m_Failover_OPCUAUseSecurity, m_Failover_OPCUAAuthenticationType, m_Failover_OPCUAUsername, m_Failover_OPCUAPassword, m_Failover_OPCUAPFXCertificateFilePath, m_Failover_OPCUAPFXCertificatePassword, m_Failover_OPCUAEndPoint, m_CheckToReturnToOnlineRate, m_OPCUADefaultNamespaceIndex, m_OPCUAOperationTimeout, m_OPCUAPublishTimeout, m_OPCUASecureChannelTimeout, m_OPCUAMaxKeepAliveTime, m_OPCUALifetime, m_OPCUAMaxNotificationsPerPublish, m_OPCUAPriority, "DriverInterfaceParameterHasChanged", m_ForceConnect, m_OPCUADisableEndpointValidation)
                    m_ForceConnect = False
                    ' The rebuild is requested only after a successful connect. If the connect
                    ' fails, subscriptions wait for a later refresh or settings change.
                    If m_OPCUAClient.IsConnected Then
                        m_TagsHaveChanged = True
                    End If
                ElseIf m_OPCUAClient.IsConnected AndAlso m_OPCUAClient.NeedTagRefresh Then
                    ' The client asks for a full refresh, for example after it re-establishes a
                    ' session. Clearing m_CurrentGroups makes the rebuild add every monitored item
                    ' again.
                    m_OPCUAClient.NeedTagRefresh = False
                    'Reset the groups as they will have to be readded
                    m_CurrentGroups.Clear()
                    m_TagsHaveChanged = True
                End If


                ' If the tag list has changed then the groups have to be updated
                If m_TagsHaveChanged Then
                    ' Cleared before the rebuild runs, so a TagConfigChange that lands during the
                    ' rebuild raises it again and causes one more pass.
                    m_TagsHaveChanged = False
                    SetupTagDelegatesInGroup()
                End If

                ' check if there is a need to resbuscribe after a retry connect
                If Not m_OPCUAClient Is Nothing Then
                    ' A resubscribe-retry request is turned into NeedTagRefresh. That flag is
                    ' checked near the top of the routine, so the resubscription happens on the
                    ' next tick, not in this one.
                    If m_OPCUAClient.NeedResubscribeRetry Then
                        m_OPCUAClient.NeedResubscribeRetry = False
                        m_OPCUAClient.NeedTagRefresh = True
                    End If
                End If

                ' Write the queued values
                Dim localObjectArray As Object() = Array.Empty(Of Object)()
                ' The copy and the clear happen under the same lock that WriteValue takes. No
                ' write can be enqueued between them and lost.
                SyncLock m_WriteValuesQueue
                    If m_WriteValuesQueue.Count > 0 Then
                        ReDim localObjectArray(m_WriteValuesQueue.Count - 1)
                        m_WriteValuesQueue.CopyTo(localObjectArray, 0)
                        m_WriteValuesQueue.Clear()
                    End If
                End SyncLock

                ' Writes are only sent for the OPC UA driver. For any other driver the copied
                ' writes are dropped without callbacks.
                If localObjectArray.GetLength(0) > 0 Then
                    If m_Driver = DriverTypes.OPCUA Then
                        ' Get the information and add it to the List and then Write it

                        Dim opcNodeIds As New List(Of String)
                        ' These lists are parallel and become matched arrays for WriteValues.
                        ' listOfDriverReadTypes is filled last for each write, so its count is the
                        ' number of writes fully added, and the Catch trims the other lists back
                        ' to that count.
                        Dim opcNodeNamespaces As New List(Of String)
                        Dim opcNodeIdTypes As New List(Of ClassParameterOPCUATag.IdTypes)
                        Dim listOfValues As New List(Of Object)
                        Dim listOfUseWriteTagsResults As New List(Of Boolean)
                        Dim listOfOpcUaWriteData As New List(Of ClassOPCUAWriteData)
                        Dim listOfPulseTypes As New List(Of Boolean)
                        Dim listOfWriteTagsIndexes As New List(Of Integer)
                        Dim listOfWriteTagsGuids As New List(Of String)
                        Dim listOfDelegateQualityUpdates As New List(Of ModuleCommon.DelegateQualityUpdate)
                        Dim listOfDriverReadTypes As New List(Of Boolean)

                        ' step1 records progress through one write. The Catch uses it to label
                        ' JSON errors (steps 10 to 14) and the write-side Catch uses it to decide
                        ' which failures to rethrow.
                        Dim step1 As Integer = 0
                        Dim objectArray() As Object = Nothing
                        For Each objectArray In localObjectArray
                            Try
                                step1 = 1

                                opcNodeIds.Add(objectArray(2))
                                step1 = 2
                                opcNodeNamespaces.Add(objectArray(3))
                                step1 = 3
                                opcNodeIdTypes.Add(objectArray(4))
                                step1 = 4
                                Dim isDriverRead As Boolean = False
                                ' The write type is converted to Integer and compared with the
                                ' enum. Only a plain Write has its value checked for structured
                                ' JSON; other types pass their value through unchanged.
                                Dim localDriverWriteType As Integer = objectArray(6)
                                step1 = 5

                                Select Case localDriverWriteType
                                    Case ClassOASProperties.DriverWriteType.Write
                                        step1 = 6
                                        ' Write the value to the Device 
                                        ' don't need to add if value is invalid
                                        If Not objectArray(5) Is Nothing Then
                                            step1 = 7
                                            ' Only String values are tried as structures. Numbers,
                                            ' Booleans and other types are sent exactly as queued.
                                            If objectArray(5).GetType() Is GetType(System.String) Then
                                                step1 = 8
                                                ' Determine if the JSON is a structured variable
                                                Try
                                                    ' JObject.Parse fails for text that is not a JSON
                                                    ' object, such as "abc" or "[1,2]". That failure
                                                    ' happens at step 8 and is swallowed below, so the
                                                    ' original string is written. A JSON object without
                                                    ' "StructureName" is also written as the original
                                                    ' string.
                                                    Dim m_JObject As JObject = JObject.Parse(objectArray(5))
                                                    Dim m_JToken As JToken = m_JObject.Item("StructureName")
                                                    step1 = 9
                                                    If m_JToken IsNot Nothing Then
                                                        ' build list of the fields if the type if known
                                                        step1 = 10
                                                        Try
                                                            ' The client supplies the server's structure
                                                            ' description for the target node. The fields of the
                                                            ' new GenericEncodeableObject start with that type's
                                                            ' default Variants, whose TypeInfo drives the
                                                            ' conversions below.
                                                            Dim structureDataType = Me.m_OPCUAClient.GetGSDataType(objectArray(2), objectArray(3), objectArray(4))
                                                            step1 = 11
                                                            Dim genericValue As New GenericEncodeableObject(structureDataType)
                                                            step1 = 12
                                                            ' Fields are matched to JSON properties by field
                                                            ' name. A field with no matching property keeps its
                                                            ' default value, so a partial JSON object writes
                                                            ' defaults for the missing fields.
                                                            For i = 0 To structureDataType.Fields.Count - 1
                                                                Try
                                                                    ' A ValueRank of 1 marks a one-dimensional array
                                                                    ' field, which must appear in the JSON as an array.
                                                                    ' Any other rank is handled as a single value or a
                                                                    ' nested structure.
                                                                    If structureDataType(i).ValueRank = 1 Then
                                                                        ' Is an array of Items 
                                                                        Dim jArray As JArray = m_JObject.Item(structureDataType.Fields.Item(i))
                                                                        If Not jArray Is Nothing Then

                                                                            Dim listOfGenericEncodableObjects As List(Of GenericEncodeableObject) = New List(Of GenericEncodeableObject)
                                                                            ' Array of structures: each JSON element becomes its
                                                                            ' own GenericEncodeableObject of the element type,
                                                                            ' filled field by field with the same conversion
                                                                            ' rules.
                                                                            If structureDataType(i).TypeDescription.TypeClass = GenericDataTypeClass.Structured Then
                                                                                Dim structuredDataType As GenericStructureDataType = structureDataType(i).TypeDescription

                                                                                For j As Integer = 0 To jArray.Count - 1
                                                                                    ' for each element create a GenercEncodableObject for the type indicated
                                                                                    Dim j_genericValue As New GenericEncodeableObject(structureDataType(i).TypeDescription)

                                                                                    Dim eachJobject As JObject = jArray.Item(j)
                                                                                    For k = 0 To structuredDataType.Fields.Count - 1
                                                                                        ' Fill in each field in the j_genericVAlue
                                                                                        Dim subjToken As JToken = eachJobject.Item(structuredDataType.Fields.Item(k))
                                                                                        If Not subjToken Is Nothing Then
                                                                                            Dim k_value As [Variant] = j_genericValue(k)
                                                                                            ' The target type comes from the default Variant's
                                                                                            ' TypeInfo, and the JSON token's text goes through
                                                                                            ' the matching Convert method. For example, an Int32
                                                                                            ' field with JSON 42 becomes Convert.ToInt32("42").
                                                                                            ' LocalizedText and Guid are built from the text,
                                                                                            ' and unlisted types receive the text as a String
                                                                                            ' Variant.
                                                                                            Select Case k_value.TypeInfo
                                                                                                Case TypeInfo.Scalars.Double
                                                                                                    Dim j_value_k As New [Variant](Convert.ToDouble(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.Float
                                                                                                    Dim j_value_k As New [Variant](Convert.ToSingle(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.Int16
                                                                                                    Dim j_value_k As New [Variant](Convert.ToInt16(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.Int32
                                                                                                    Dim j_value_k As New [Variant](Convert.ToInt32(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.Int64
                                                                                                    Dim j_value_k As New [Variant](Convert.ToInt64(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.Boolean
                                                                                                    Dim j_value_k As New [Variant](Convert.ToBoolean(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.Byte
                                                                                                    Dim j_value_k As New [Variant](Convert.ToByte(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.SByte
                                                                                                    Dim j_value_k As New [Variant](Convert.ToSByte(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.DateTime
                                                                                                    Dim j_value_k As New [Variant](Convert.ToDateTime(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.UInt16
                                                                                                    Dim j_value_k As New [Variant](Convert.ToUInt16(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.UInt32
                                                                                                    Dim j_value_k As New [Variant](Convert.ToUInt32(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.UInt64
                                                                                                    Dim j_value_k As New [Variant](Convert.ToUInt64(subjToken.ToString))
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.LocalizedText
                                                                                                    Dim j_value_k As New LocalizedText(subjToken.ToString)
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case TypeInfo.Scalars.Guid
                                                                                                    Dim j_value_k As New Guid(subjToken.ToString)
                                                                                                    j_genericValue(k) = j_value_k
                                                                                                Case Else
                                                                                                    Dim j_value_k As New [Variant](subjToken.ToString)
                                                                                                    j_genericValue(k) = j_value_k
                                                                                            End Select
                                                                                        End If

                                                                                    Next
                                                                                    ' Elements keep their JSON order, and the element
                                                                                    ' count becomes the array length written to the
                                                                                    ' server.
                                                                                    listOfGenericEncodableObjects.Add(j_genericValue)
                                                                                Next
                                                                                ' Assigns the finished array to the outer field at
                                                                                ' position i.
                                                                                genericValue(i) = listOfGenericEncodableObjects.ToArray

                                                                            Else
                                                                                ' For Simple Types
                                                                                Dim listOfSimpleValues As New List(Of Object)
                                                                                ' Array of simple values: each token is converted to
                                                                                ' the element's scalar type and the results are
                                                                                ' packed into a typed array.
                                                                                For j As Integer = 0 To jArray.Count - 1
                                                                                    Dim j_genericValue As Object
                                                                                    Dim tapArre As JToken = jArray.Item(j)
                                                                                    If Not tapArre Is Nothing Then
                                                                                        ' Determine the type of simple value
                                                                                        Dim value As [Variant] = genericValue(i)
                                                                                        ' The field's own TypeInfo has array rank, so a
                                                                                        ' scalar TypeInfo with the same BuiltInType is built
                                                                                        ' to match the Scalars cases.
                                                                                        Select Case New TypeInfo(value.TypeInfo.BuiltInType, ValueRanks.Scalar)

                                                                                            Case TypeInfo.Scalars.Double
                                                                                                j_genericValue = New [Variant](Convert.ToDouble(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.Float
                                                                                                j_genericValue = New [Variant](Convert.ToSingle(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.Int16
                                                                                                j_genericValue = New [Variant](Convert.ToInt16(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.Int32
                                                                                                j_genericValue = New [Variant](Convert.ToInt32(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.Int64
                                                                                                j_genericValue = New [Variant](Convert.ToInt64(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.Boolean
                                                                                                j_genericValue = New [Variant](Convert.ToBoolean(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.Byte
                                                                                                j_genericValue = New [Variant](Convert.ToByte(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.SByte
                                                                                                j_genericValue = New [Variant](Convert.ToSByte(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.DateTime
                                                                                                j_genericValue = New [Variant](Convert.ToDateTime(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.UInt16
                                                                                                j_genericValue = New [Variant](Convert.ToUInt16(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.UInt32
                                                                                                j_genericValue = New [Variant](Convert.ToUInt32(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.UInt64
                                                                                                j_genericValue = New [Variant](Convert.ToUInt64(tapArre.ToString))
                                                                                            Case TypeInfo.Scalars.Guid
                                                                                                j_genericValue = New Guid(tapArre.ToString)
                                                                                            Case Else
                                                                                                j_genericValue = New [Variant](tapArre.ToString)
                                                                                        End Select
                                                                                    End If
                                                                                    ' The raw value is taken out of each Variant, so the
                                                                                    ' typed array holds plain values such as Integer. A
                                                                                    ' Guid is added as it is.
                                                                                    listOfSimpleValues.Add(If(TypeOf j_genericValue Is [Variant], CType(j_genericValue, [Variant]).Value, j_genericValue))

                                                                                Next
                                                                                ' The element type is taken from the first value.
                                                                                ' For example, JSON [1,2,3] for an Int32 field gives
                                                                                ' an Int32 array of length 3. An empty JSON array,
                                                                                ' or a first value of Nothing, gives an Object
                                                                                ' array.
                                                                                Dim SimpleTypeArray As Array = Array.CreateInstance(If(listOfSimpleValues.Count > 0 AndAlso listOfSimpleValues(0) IsNot Nothing, listOfSimpleValues(0).GetType(), GetType(Object)), listOfSimpleValues.Count)
                                                                                listOfSimpleValues.ToArray.CopyTo(SimpleTypeArray, 0)
                                                                                ' The array is wrapped together with the field's
                                                                                ' original array TypeInfo, so the server sees the
                                                                                ' declared element type.
                                                                                genericValue(i) = New [Variant](SimpleTypeArray, genericValue(i).TypeInfo)
                                                                            End If

                                                                        End If

                                                                    Else


                                                                        ' Single nested structure: filled field by field
                                                                        ' from the JSON object with the same name, and left
                                                                        ' at its defaults if that property is missing.
                                                                        If structureDataType(i).TypeDescription.TypeClass = GenericDataTypeClass.Structured Then
                                                                            ' Is a Structured type
                                                                            ' get structure and parse
                                                                            Dim j_jobject As JObject = m_JObject.Item(structureDataType.Fields.Item(i))
                                                                            If Not j_jobject Is Nothing Then
                                                                                Dim structuredDataType As GenericStructureDataType = structureDataType(i).TypeDescription
                                                                                Dim genericValue2 As New GenericEncodeableObject(structureDataType(i).TypeDescription)
                                                                                For j = 0 To structuredDataType.Fields.Count - 1
                                                                                    Dim subjToken As JToken = j_jobject.Item(structuredDataType.Fields.Item(j))
                                                                                    If Not subjToken Is Nothing Then
                                                                                        Dim k_value As [Variant] = genericValue2(j)
                                                                                        Select Case k_value.TypeInfo
                                                                                            Case TypeInfo.Scalars.Double
                                                                                                Dim j_value_k As New [Variant](Convert.ToDouble(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.Float
                                                                                                Dim j_value_k As New [Variant](Convert.ToSingle(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.Int16
                                                                                                Dim j_value_k As New [Variant](Convert.ToInt16(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.Int32
                                                                                                Dim j_value_k As New [Variant](Convert.ToInt32(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.Int64
                                                                                                Dim j_value_k As New [Variant](Convert.ToInt64(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.Boolean
                                                                                                Dim j_value_k As New [Variant](Convert.ToBoolean(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.Byte
                                                                                                Dim j_value_k As New [Variant](Convert.ToByte(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.SByte
                                                                                                Dim j_value_k As New [Variant](Convert.ToSByte(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.DateTime
                                                                                                Dim j_value_k As New [Variant](Convert.ToDateTime(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.UInt16
                                                                                                Dim j_value_k As New [Variant](Convert.ToUInt16(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.UInt32
                                                                                                Dim j_value_k As New [Variant](Convert.ToUInt32(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.UInt64
                                                                                                Dim j_value_k As New [Variant](Convert.ToUInt64(subjToken.ToString))
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.LocalizedText
                                                                                                Dim j_value_k As New LocalizedText(subjToken.ToString)
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case TypeInfo.Scalars.Guid
                                                                                                Dim j_value_k As New Guid(subjToken.ToString)
                                                                                                genericValue2(j) = j_value_k
                                                                                            Case Else
                                                                                                Dim j_value_k As New [Variant](subjToken.ToString)
                                                                                                genericValue2(j) = j_value_k
                                                                                        End Select
                                                                                    End If
                                                                                Next
                                                                                genericValue(i) = genericValue2
                                                                            End If
                                                                        Else
                                                                            ' is in "value = X" format data type will have to be retreived
                                                                            Dim subjToken As JToken = m_JObject.Item(structureDataType.Fields.Item(i))
                                                                            If Not subjToken Is Nothing Then
                                                                                Dim k_value As [Variant] = genericValue(i)
                                                                                Select Case k_value.TypeInfo
                                                                                    Case TypeInfo.Scalars.Double
                                                                                        Dim j_value_k As New [Variant](Convert.ToDouble(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.Float
                                                                                        Dim j_value_k As New [Variant](Convert.ToSingle(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.Int16
                                                                                        Dim j_value_k As New [Variant](Convert.ToInt16(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.Int32
                                                                                        Dim j_value_k As New [Variant](Convert.ToInt32(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.Int64
                                                                                        Dim j_value_k As New [Variant](Convert.ToInt64(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.Boolean
                                                                                        Dim j_value_k As New [Variant](Convert.ToBoolean(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.Byte
                                                                                        Dim j_value_k As New [Variant](Convert.ToByte(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.SByte
                                                                                        Dim j_value_k As New [Variant](Convert.ToSByte(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.DateTime
                                                                                        Dim j_value_k As New [Variant](Convert.ToDateTime(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.UInt16
                                                                                        Dim j_value_k As New [Variant](Convert.ToUInt16(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.UInt32
                                                                                        Dim j_value_k As New [Variant](Convert.ToUInt32(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.UInt64
                                                                                        Dim j_value_k As New [Variant](Convert.ToUInt64(subjToken.ToString))
                                                                                        genericValue(i) = j_value_k
                                                                                    Case TypeInfo.Scalars.Guid
                                                                                        Dim j_value_k As New Guid(subjToken.ToString)
                                                                                        genericValue(i) = j_value_k
                                                                                    Case Else
                                                                                        Dim j_value_k As New [Variant](subjToken.ToString)
                                                                                        genericValue(i) = j_value_k
                                                                                End Select
                                                                            End If
                                                                        End If
                                                                    End If
                                                                Catch ex As Exception
                                                                    ' Field errors are rethrown so the write-side Catch,
                                                                    ' at step 10 or later, drops the whole write. A
                                                                    ' half-built structure is never sent.
                                                                    Throw
                                                                End Try


                                                            Next

                                                            'replace objectArray(5) with genericValue

                                                            step1 = 13
                                                            ' Marks the entry as a structure for WriteValues,
                                                            ' through listOfDriverReadTypes, and replaces the
                                                            ' JSON text with the built object.
                                                            isDriverRead = True
                                                            objectArray(5) = genericValue
                                                            step1 = 14

                                                        Catch ex As Exception

                                                            Throw
                                                        End Try
                                                    End If
                                                Catch ex As Exception
                                                    ' Failures before step 10 come from parsing or
                                                    ' reading the JSON and are ignored, so the value is
                                                    ' written as the original text. Failures from step
                                                    ' 10 onward happen while building a known structure
                                                    ' and are rethrown to fail this write.
                                                    If step1 >= 10 Then Throw

                                                End Try
                                            End If
                                        End If

                                    ' Other write types skip JSON handling and fall through with
                                    ' their value unchanged.
                                    Case Else
                                        Exit Select
                                End Select

                                step1 = 15
                                listOfValues.Add(objectArray(5))
                                step1 = 16
                                ' Element 11 fills listOfUseWriteTagsResults and also decides
                                ' whether the ClassOPCUAWriteData carrying the write-complete
                                ' callback comes from element 12 or is a new empty one.
                                Dim localObjectUseWriteTagsResult As Boolean = objectArray(11)
                                step1 = 17
                                listOfUseWriteTagsResults.Add(localObjectUseWriteTagsResult)
                                Dim localClassOPCUAWriteData As ClassOPCUAWriteData
                                If localObjectUseWriteTagsResult Then
                                    step1 = 18
                                    localClassOPCUAWriteData = objectArray(12)
                                Else
                                    ' A new, empty ClassOPCUAWriteData keeps the arrays aligned
                                    ' when there is no callback to complete.
                                    localClassOPCUAWriteData = New ClassOPCUAWriteData
                                End If

                                step1 = 19
                                Dim localUseWriteTagsResult As Boolean = objectArray(14)
                                ' listOfPulseTypes receives element 14, the write-tags result
                                ' flag, and the index and guid that follow it are carried only
                                ' when that flag is set.
                                listOfPulseTypes.Add(localUseWriteTagsResult)
                                Dim localWriteTagsIndex As Integer
                                Dim localWriteTagsGuid As String
                                If localUseWriteTagsResult Then
                                    step1 = 20
                                    localWriteTagsIndex = objectArray(15)
                                    step1 = 21
                                    localWriteTagsGuid = objectArray(16)
                                    ' The write-tags details are also copied onto the write data
                                    ' object, so whatever handles completion has them at hand.
                                    localClassOPCUAWriteData.UseWriteTagsResult = localUseWriteTagsResult
                                    localClassOPCUAWriteData.writeTagsIndex = localWriteTagsIndex
                                    localClassOPCUAWriteData.writeTagsGuid = localWriteTagsGuid
                                Else
                                    localWriteTagsIndex = 0
                                    localWriteTagsGuid = ""
                                End If

                                step1 = 22
                                listOfOpcUaWriteData.Add(localClassOPCUAWriteData)

                                step1 = 23
                                listOfWriteTagsIndexes.Add(localWriteTagsIndex)
                                step1 = 24
                                listOfWriteTagsGuids.Add(localWriteTagsGuid)
                                step1 = 25
                                listOfDelegateQualityUpdates.Add(objectArray(13))

                                step1 = 26
                                ' This is the last list filled for each write. Its length is the
                                ' count the Catch uses to trim partial entries.
                                listOfDriverReadTypes.Add(isDriverRead)


                                If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                                    LogTrans.AppendLine("Driver Interface: " & m_Name & " " & "Write to OPCUA NodeID: " & objectArray(2))
                                End If
                                If m_SystemErrorOPCUAWrite_01 Then
                                    m_SystemErrorOPCUAWrite_01 = False
                                    OASLogs.LogSystemError(0, False, "OPCUA", m_Name, "Create Write List", 1, "Create List OK", False, False)
                                End If
                            Catch ex As Exception
                                ' Raised here and cleared by the next write that is added cleanly,
                                ' with one OK entry.
                                m_SystemErrorOPCUAWrite_01 = True

                                ' The most recently added node ID names the failed write. When the
                                ' failure came from building a structure, a JSON parsing note is
                                ' appended.
                                Dim fieldName As String = opcNodeIds(opcNodeIds.Count - 1)
                                If step1 >= 10 AndAlso step1 < 15 Then
                                    fieldName = fieldName + " Error parsing JSON value"
                                End If
                                OASLogs.LogSystemErrorWithStack(0, True, "OPCUA", m_Name, "Create Write List", 1, "NodeID: " & fieldName & " Create List Step: " & step1.ToString() & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                ' Removes the partial entry from every list that got ahead of
                                ' listOfDriverReadTypes. For example, a failure at step 17 has
                                ' already added the node ID, namespace, IdType and value, so those
                                ' four lists are one entry longer and are trimmed back.
                                If opcNodeIds.Count > listOfDriverReadTypes.Count Then opcNodeIds.RemoveAt(opcNodeIds.Count - 1)
                                If opcNodeNamespaces.Count > listOfDriverReadTypes.Count Then opcNodeNamespaces.RemoveAt(opcNodeNamespaces.Count - 1)
                                If opcNodeIdTypes.Count > listOfDriverReadTypes.Count Then opcNodeIdTypes.RemoveAt(opcNodeIdTypes.Count - 1)
                                If listOfValues.Count > listOfDriverReadTypes.Count Then listOfValues.RemoveAt(listOfValues.Count - 1)
                                If listOfUseWriteTagsResults.Count > listOfDriverReadTypes.Count Then listOfUseWriteTagsResults.RemoveAt(listOfUseWriteTagsResults.Count - 1)
                                If listOfOpcUaWriteData.Count > listOfDriverReadTypes.Count Then listOfOpcUaWriteData.RemoveAt(listOfOpcUaWriteData.Count - 1)
                                If listOfDelegateQualityUpdates.Count > listOfDriverReadTypes.Count Then listOfDelegateQualityUpdates.RemoveAt(listOfDelegateQualityUpdates.Count - 1)
                                If listOfPulseTypes.Count > listOfDriverReadTypes.Count Then listOfPulseTypes.RemoveAt(listOfPulseTypes.Count - 1)
                                If listOfWriteTagsIndexes.Count > listOfDriverReadTypes.Count Then listOfWriteTagsIndexes.RemoveAt(listOfWriteTagsIndexes.Count - 1)
                                If listOfWriteTagsGuids.Count > listOfDriverReadTypes.Count Then listOfWriteTagsGuids.RemoveAt(listOfWriteTagsGuids.Count - 1)


                                ' Generate Write complete with an error if enabled
                                If objectArray(11) Then
                                    ' A write that could not be prepared is completed with
                                    ' BadInternalError when element 11 is set, gets write-tags
                                    ' result 10 when element 14 is set, and a quality update of
                                    ' False.
                                    Try
                                        Dim localClassOPCUAWriteData As ClassOPCUAWriteData = objectArray(12)
                                        If localClassOPCUAWriteData.okToUse Then
                                            CType(CType(localClassOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(localClassOPCUAWriteData.operationHandle, CType(localClassOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, StatusCodes.BadInternalError, False)
                                        End If
                                    Catch
                                    End Try
                                End If

                                ' Update the write results if necessary
                                Dim localuseWriteTagsResult As Boolean = objectArray(14)
                                ' Result code 10 distinguishes a failure while preparing the write
                                ' from the code 5 used when communication is disabled.
                                If localuseWriteTagsResult Then
                                    Dim localWriteTagsIndex As Integer = objectArray(15)
                                    Dim localWriteTagsGuid As String = objectArray(16)
                                    ModuleCommon_Utils.SetWriteTagsResult(localuseWriteTagsResult, localWriteTagsGuid, localWriteTagsIndex, 10)
                                End If
                                ' Call the quality update delegate to update quality on failure
                                Try
                                    CType(objectArray(13), ModuleCommon.DelegateQualityUpdate).Invoke(False)
                                Catch
                                End Try
                            End Try
                        Next

                        ' All writes gathered in this tick go in one call as matched arrays. The
                        ' call is made even when every entry failed and the arrays are empty.
                        m_OPCUAClient.WriteValues(opcNodeIds.ToArray, opcNodeNamespaces.ToArray, opcNodeIdTypes.ToArray, listOfValues.ToArray, listOfDriverReadTypes.ToArray, listOfUseWriteTagsResults.ToArray, listOfOpcUaWriteData.ToArray, listOfDelegateQualityUpdates.ToArray, listOfPulseTypes.ToArray, listOfWriteTagsIndexes.ToArray, listOfWriteTagsGuids.ToArray)
                    End If
                End If


                ' Queue for returned values from OPCUA
                ' array returned contains

                ' Put into array and then post into queue
                ' (0) UpdateRate
                ' (1) Array of Address
                ' (2) Array of Values
                ' (3) Array of Qualities
                Dim localOPCUADataValuesArray() As ClassOPCUADataValues = Array.Empty(Of ClassOPCUADataValues)()
                ' The ValuesChanged handler enqueues under this same lock, so no batch arrives
                ' between the copy and the clear and gets lost.
                SyncLock m_OPCUADataQueue
                    If m_OPCUADataQueue.Count > 0 Then
                        ReDim localOPCUADataValuesArray(m_OPCUADataQueue.Count - 1)
                        m_OPCUADataQueue.CopyTo(localOPCUADataValuesArray, 0)
                        m_OPCUADataQueue.Clear()
                    End If
                End SyncLock
                If localOPCUADataValuesArray.GetLength(0) > 0 Then
                    For Each objectarray In localOPCUADataValuesArray
                        localClassOPCUADataValues = objectarray
                        ' Together with the reported node string, this rate must produce a key
                        ' built in SetupTagDelegatesInGroup, such as "..._|_500". Otherwise the
                        ' values are logged but reach no delegate.
                        Dim UpdateRateInMS As Integer = localClassOPCUADataValues.UpdateRateInMS
                        Dim arrayLength As Integer = localClassOPCUADataValues.NodeIDsandNamespaces.GetLength(0) - 1
                        For itemAttributeIndex As Integer = 0 To arrayLength
                            Dim previousValue As Boolean = False
                            ' Starts as the raw value. For a good-quality ExtensionObject it is
                            ' replaced by JSON text, and delegates receive both the raw value and
                            ' this text.
                            Dim localValueString As Object = localClassOPCUADataValues.Values(itemAttributeIndex)
                            Dim localQuality = localClassOPCUADataValues.Qualities(itemAttributeIndex)
                            Try
                                ' ExtensionObjects are detected by the full type name. Only
                                ' good-quality values are parsed, so bad-quality structure values
                                ' pass through unchanged.
                                If localClassOPCUADataValues.Qualities(itemAttributeIndex) AndAlso localClassOPCUADataValues.Values(itemAttributeIndex) IsNot Nothing AndAlso localClassOPCUADataValues.Values(itemAttributeIndex).GetType().FullName = "NormeTra.UaBase.ExtensionObject" Then
                                    Dim localStepInfo As String = ""

                                    Try
                                        localStepInfo = "DataTypeManager constructor from session"
                                        ' Created lazily from the client's session on the first
                                        ' structured value and kept on the client, so later values
                                        ' reuse it.
                                        If m_OPCUAClient.m_dataTypeManager Is Nothing Then
                                            m_OPCUAClient.m_dataTypeManager = New NormeTra.UaClient.DataTypeManager(m_OPCUAClient.m_session)
                                        End If
                                        localStepInfo = "Obtaining ExtensionObject from value"
                                        ' Way to convert the ExtensionObject to JSON
                                        Dim testExtensionObject As NormeTra.UaBase.ExtensionObject = localClassOPCUADataValues.Values(itemAttributeIndex)
                                        Dim localGenericEncodeableObject As GenericEncodeableObject = Nothing
                                        localStepInfo = "Obtaining GenericEncodeableObject from DataTypeManager"

                                        Try
                                            ' A successful parse of a node that previously failed
                                            ' logs one OK entry against that node and removes it
                                            ' from the parse-error set.
                                            localGenericEncodeableObject = m_OPCUAClient.m_dataTypeManager.ParseValue(testExtensionObject)
                                            If m_SystemErrorItem02List.Count > 0 AndAlso m_SystemErrorItem02List.ContainsKey(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex)) = True Then
                                                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "ParseValue", 1, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex) & " value is parsed successfullly.", False, True, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex))
                                                m_SystemErrorItem02List.Remove(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex))
                                            End If
                                        Catch ex As Exception
                                            ' try to parse the DT reference GenericObject that represents the value
                                            localStepInfo = "Exception occured in GenericEncodeableObject from DataTypeManager Exception: " & ex.Message
                                            ' A ParseValue failure is logged once per node until a
                                            ' later parse of that node succeeds. The result stays
                                            ' Nothing, so the node is then treated as unparsable
                                            ' below.
                                            If m_SystemErrorItem02List.ContainsKey(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex)) = False Then
                                                If localGenericEncodeableObject Is Nothing Then
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "ParseValue", 1, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex) & " " & "Exception occured with parsing structure: " & "value returned is null: Exception: " & ex.Message, False, True, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), New System.Diagnostics.StackFrame(0, True))
                                                Else
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "ParseValue", 1, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex) & " " & "Exception occured with parsing structure: " & "value is returned - trying parse to JSON: Exception: " & ex.Message, False, True, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), New System.Diagnostics.StackFrame(0, True))
                                                End If
                                                m_SystemErrorItem02List.Add(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex))
                                            End If
                                        End Try

                                        ' The "StructureName" property is the same marker the
                                        ' write path looks for. A structure read here and written
                                        ' back as this JSON is therefore rebuilt as a structure
                                        ' rather than sent as text.
                                        If localGenericEncodeableObject IsNot Nothing Then
                                            ' convert it to JSON
                                            Dim m_JObject As New JObject
                                            Dim structuredDataType As GenericStructureDataType = localGenericEncodeableObject.TypeDefinition
                                            localStepInfo = "Obtaining Name"
                                            m_JObject.Add("StructureName", structuredDataType.Name.Name)

                                            ' The fields are filled recursively, and localStepInfo
                                            ' is passed ByRef so a failure message shows the last
                                            ' step UpdateJSON reached.
                                            UpdateJSON(localGenericEncodeableObject, 1, m_JObject, localStepInfo)
                                            localStepInfo = "Converting JSON to string"
                                            localValueString = m_JObject.ToString

                                        Else
                                            ' could not be parsed to a GenericEncodeableObject
                                            localQuality = False
                                            ' The value is passed on with its original quality but
                                            ' with an effective quality of False. previousValue
                                            ' stops the good and bad quality logging below, since
                                            ' a parse error was already logged for this node.
                                            previousValue = True
                                            ' Log an error
                                            If m_SystemErrorItem01List.ContainsKey(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex)) = False Then
                                                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Item - 001", 1, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex) & " " & localStepInfo & ": ExtensionObject could not be parsed to JSON.", False, True, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), New System.Diagnostics.StackFrame(0, True))
                                                m_SystemErrorItem01List.Add(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex))
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' Any other failure while turning the structure into JSON
                                        ' is handled the same way as an unparsable value, and the
                                        ' last recorded step is included in the log.
                                        localQuality = False
                                        previousValue = True
                                        ' Log an error
                                        If m_SystemErrorItem01List.ContainsKey(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex)) = False Then
                                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Item - 001", 1, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex) & " " & localStepInfo & ": ExtensionObject could not be parsed to JSON. Exception: " & ex.Message, False, True, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), New System.Diagnostics.StackFrame(0, True))
                                            m_SystemErrorItem01List.Add(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex))
                                        End If
                                    End Try
                                End If
                            Catch
                            End Try

                            ' A good value that was not downgraded clears a logged error for its
                            ' node with one "Good Quality" entry. A bad value is logged once as
                            ' "Bad Quality" until a good value clears it.
                            If Not previousValue AndAlso localClassOPCUADataValues.Qualities(itemAttributeIndex) Then
                                If m_SystemErrorItem01List.Count > 0 AndAlso m_SystemErrorItem01List.ContainsKey(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex)) Then
                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), 1, "Good Quality", False, False)
                                    m_SystemErrorItem01List.Remove(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex))
                                End If
                            Else
                                If Not previousValue Then
                                    If Not m_SystemErrorItem01List.ContainsKey(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex)) Then
                                        OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), 1, "Bad Quality", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                        m_SystemErrorItem01List.Add(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex), localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex))
                                    End If
                                End If
                            End If

                            ' The raw value's ToString is used in the log rather than the JSON
                            ' text, and a value that cannot be turned into text is logged with a
                            ' fixed note.
                            If OASLogs.m_LogTransactionsOPCUA Or OASLogs.OPCUATracking Then
                                LogTrans.Append("Driver Interface: " & m_Name & " " & "NodeID and Namespace: " & localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex) & " Quality: " & localClassOPCUADataValues.Qualities(itemAttributeIndex).ToString)
                                If localClassOPCUADataValues.Qualities(itemAttributeIndex) Then
                                    Try
                                        LogTrans.Append(" Value : " & localClassOPCUADataValues.Values(itemAttributeIndex).ToString)
                                    Catch
                                        LogTrans.Append(" Value : " & "Cannot convert to string")
                                    End Try
                                Else
                                    LogTrans.Append(" Value : " & "Bad Quality")
                                End If
                                ' The format uses seven fractional-second digits, so
                                ' sub-millisecond timestamps from the server are kept in the log.
                                LogTrans.AppendLine(" Timestamp : " & localClassOPCUADataValues.TimeStamps(itemAttributeIndex).ToString("MM/dd/yyyy HH:mm:ss.fffffff"))
                            End If
                            ' UpdateValue receives the raw value, the value or JSON text, the
                            ' timestamp, the server's quality and the effective quality. Every tag
                            ' sharing this node key and rate receives the same values.
                            If m_AddressesAndDelegates.ContainsKey(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex) & "_|_" & UpdateRateInMS.ToString) Then
                                listForAddressesAndDelegates = m_AddressesAndDelegates(localClassOPCUADataValues.NodeIDsandNamespaces(itemAttributeIndex) & "_|_" & UpdateRateInMS.ToString)
                                For Each localClassDriverInterfaceOPCUAUpdate In listForAddressesAndDelegates
                                    ' need to pass the value, quality, timestamp, driverinterfacedeviceattribute
                                    localClassDriverInterfaceOPCUAUpdate.UpdateValue(localClassOPCUADataValues.Values(itemAttributeIndex), localValueString, localClassOPCUADataValues.TimeStamps(itemAttributeIndex), localClassOPCUADataValues.Qualities(itemAttributeIndex), localQuality)
                                Next
                            End If
                        Next
                    Next
                End If


                ' Runs after this tick's values are dispatched, so a connection loss overrides any
                ' values that arrived in the same tick. Timestamps follow the program's UTC
                ' setting.
                If m_SetAllAsBadQuality Then
                    Dim localDateTime As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        localDateTime = DateTime.UtcNow
                    Else
                        localDateTime = DateTime.Now
                    End If
                    m_SetAllAsBadQuality = False
                    For Each listForAddressesAndDelegates In m_AddressesAndDelegates.Values
                        For Each localClassDriverInterfaceOPCUAUpdate In listForAddressesAndDelegates
                            localClassDriverInterfaceOPCUAUpdate.UpdateValue(Nothing, Nothing, localDateTime, False, False)
                        Next
                    Next
                End If

                ' Device reads are checked on every tick, even when no tags are subscribed. For
                ' the OPC UA driver a connect is attempted even when the queued list turns out to
                ' be empty.
                If m_DeviceReadItemsAvailable Then
                    m_DeviceReadItemsAvailable = False
                    Dim localItemsToReadCount As Integer = 0
                    Dim localDeviceReadItemArray() As ClassDriverInterfaceTagAndDelegate
                    localDeviceReadItemArray = Array.Empty(Of ClassDriverInterfaceTagAndDelegate)()

                    SyncLock m_DeviceReadItems
                        localItemsToReadCount = m_DeviceReadItems.Count
                        If localItemsToReadCount > 0 Then
                            ReDim localDeviceReadItemArray(localItemsToReadCount - 1)
                            m_DeviceReadItems.CopyTo(localDeviceReadItemArray, 0)
                            m_DeviceReadItems.Clear()
                        End If
                    End SyncLock

                    ' For OPCUA read items are requested - different from modbus and this should just read the requested item
                    If m_Driver = DriverTypes.OPCUA Then
                        ' Uses the reason "DeviceRead" and consumes a pending m_ForceConnect, like
                        ' the other connect calls.
                        m_OPCUAClient.Connect(m_OPCUAServer, m_OPCUAUseSecurity, m_OPCUADomainNameSecurityOverride, m_OPCUAAuthenticationType, m_OPCUAUsername, m_OPCUAPassword, m_OPCUAPFXCertificateFilePath, m_OPCUAPFXCertificatePassword, m_OPCUAEndPoint, m_AllowInvalidCertificate, m_OPCUAWatchdogTimeout, m_OPCUASessionTimeout, m_OPCUAWatchdogCycleTime, m_OPCUAReconnectDelay, m_OPCUAReconnectTimeout, m_EnableFailover, m_Failover_OPCUAServer, m_Failover_OPCUAUseSecurity, m_Failover_OPCUAAuthenticationType, m_Failover_OPCUAUsername, m_Failover_OPCUAPassword, m_Failover_OPCUAPFXCertificateFilePath, m_Failover_OPCUAPFXCertificatePassword, m_Failover_OPCUAEndPoint, m_CheckToReturnToOnlineRate, m_OPCUADefaultNamespaceIndex, m_OPCUAOperationTimeout, m_OPCUAPublishTimeout, m_OPCUASecureChannelTimeout, m_OPCUAMaxKeepAliveTime, m_OPCUALifetime, m_OPCUAMaxNotificationsPerPublish, m_OPCUAPriority, "DeviceRead", m_ForceConnect, m_OPCUADisableEndpointValidation)
                        m_ForceConnect = False
                    End If

                    If localItemsToReadCount > 0 Then
                        ' Determine which items need to be read
                        listForAddressesAndDelegates = New List(Of Object)

                        If m_Driver = DriverTypes.OPCUA Then
                            Dim itemAttribute As ClassDriverInterfaceTagAndDelegate
                            Dim NodeIDsAndNamespaces As New List(Of String)
                            Dim NodeIDsAndNamespaces2 As New List(Of String)
                            Dim localListOfIdTypes As New List(Of ClassParameterOPCUATag.IdTypes)
                            Dim localDeviceReadKeys As New List(Of String)
                            For Each itemAttribute In localDeviceReadItemArray
                                ' Two different enums are compared by name, so an item matches
                                ' when its source type's name equals the driver type's name, for
                                ' example both "OPCUA".
                                Dim localItemDataSource As ClassParameter.ParameterSourceType = itemAttribute.DriverInterfaceData(0)
                                Dim localNodeID As String = itemAttribute.DriverInterfaceData(1)
                                Dim localTheNamespace As String = itemAttribute.DriverInterfaceData(2)
                                Dim localIdType As ClassParameterOPCUATag.IdTypes = itemAttribute.DriverInterfaceData(3)
                                If localItemDataSource.ToString = m_Driver.ToString Then
                                    ' Each read gets its own update object with fixed settings: no
                                    ' node registration, queue size 1, discard oldest, sampling
                                    ' -1, status-and-value trigger and no deadband. The item's own
                                    ' monitored-item settings are not used.
                                    localClassDriverInterfaceOPCUAUpdate = New ClassDriverInterfaceOPCUAUpdate(m_Name, localNodeID, localTheNamespace, localIdType, False, 1, True, -1, ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0)
                                    localClassDriverInterfaceOPCUAUpdate.UpdateDelegate = itemAttribute.DelegateForValueUpdate
                                    ' Read entries use a rate of 0, so the key is the node ID,
                                    ' namespace and IdType joined by "_|_" and followed by "_|_0".
                                    ' Values for them are matched when the client reports that
                                    ' node string with UpdateRateInMS 0.
                                    If m_AddressesAndDelegates.ContainsKey(localNodeID & "_|_" & localTheNamespace & "_|_" & localIdType.ToString & "_|_0") = True Then
                                        listForAddressesAndDelegates = m_AddressesAndDelegates(localNodeID & "_|_" & localTheNamespace & "_|_" & localIdType.ToString() & "_|_0")
                                        ' The first time a key appears in this batch, delegates
                                        ' left from an earlier read are dropped; later duplicates
                                        ' in the same batch are added next to it. For example, two
                                        ' tags reading one node in one batch both receive the
                                        ' value.
                                        If localDeviceReadKeys.Contains(localNodeID & "_|_" & localTheNamespace & "_|_" & localIdType.ToString() & "_|_0") = False Then
                                            listForAddressesAndDelegates.Clear()
                                        End If
                                        listForAddressesAndDelegates.Add(localClassDriverInterfaceOPCUAUpdate)
                                    Else
                                        listForAddressesAndDelegates = New List(Of Object)
                                        listForAddressesAndDelegates.Add(localClassDriverInterfaceOPCUAUpdate)
                                        m_AddressesAndDelegates.Add(localNodeID & "_|_" & localTheNamespace & "_|_" & localIdType.ToString() & "_|_0", listForAddressesAndDelegates)
                                    End If
                                    localDeviceReadKeys.Add(localNodeID & "_|_" & localTheNamespace & "_|_" & localIdType.ToString() & "_|_0")
                                    NodeIDsAndNamespaces.Add(localNodeID)
                                    NodeIDsAndNamespaces2.Add(localTheNamespace)
                                    localListOfIdTypes.Add(localIdType)
                                End If
                            Next
                            ' Items for other drivers are skipped, and no read is sent when none
                            ' match. Their delegates are then left without a value from this
                            ' request.
                            If NodeIDsAndNamespaces.Count > 0 Then
                                m_OPCUAClient.ReadNodeIDsandNamespaces(NodeIDsAndNamespaces.ToArray, NodeIDsAndNamespaces2.ToArray, localListOfIdTypes.ToArray)
                            End If
                        End If

                    End If

                End If

                ' Values, writes and read entries from the tick are written as one log entry.
                If OASLogs.m_LogTransactionsOPCUA AndAlso LogTrans.Length > 0 Then OASLogs.LogTransaction(LogTrans.ToString)
                If OASLogs.OPCUATracking AndAlso LogTrans.Length > 0 Then OASLogs.LogCustomString("OPCUATracking", LogTrans.ToString)

                'Make sure the error log for config is cleared
                If m_SystemErrorComm01 = True Then
                    m_SystemErrorComm01 = False
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Channel: TimerRoutine: OK", False, False)
                End If

            Catch ex As Exception
                ' An exception in the tick is logged once under Communications - 001 and cleared
                ' by the next clean tick. The rest of that tick's work is skipped.
                If m_SystemErrorComm01 = False Then
                    m_SystemErrorComm01 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "Channel: TimerRoutine: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                End If

                If OASLogs.m_LogTransactionsOPCUA Then OASLogs.LogTransaction("*** Driver Interface: " & m_Name & " " & "TimerRoutine: Exception: " & ex.Message())
                If OASLogs.OPCUATracking Then OASLogs.LogCustomString("OPCUATracking", "*** Driver Interface: " & m_Name & " " & "TimerRoutine: Exception: " & ex.Message)
            End Try

            ' Released after the Try, so a caught exception still lets the next tick run.
            m_InTimerRoutine = False
        End If
    End Sub

#Region "Import Routines"
    ''' <summary>
    ''' Turns one field Variant into a JSON value. Smaller integer types, including UInt32, are
    ''' widened to Long; for example, a UInt32 of 4294967295 becomes a Long JSON value without
    ''' overflow. Int64 and UInt64 keep their own types, a Null returns Nothing, and types without a
    ''' case become their text.
    ''' </summary>
    Private Function GetVarVal(fieldValue As [Variant]) As Object
        Try
            ' Extract a value from a UA server.
            Select Case fieldValue.DataType

                Case BuiltInType.Double
                    Return New JValue(fieldValue.ToDouble)
                Case BuiltInType.Float
                    Return New JValue(fieldValue.ToFloat)
                Case BuiltInType.Int16
                    Return New JValue(CLng(fieldValue.ToInt16))
                Case BuiltInType.Int32
                    Return New JValue(CLng(fieldValue.ToInt32))
                Case BuiltInType.Int64
                    Return New JValue(fieldValue.ToInt64)
                Case BuiltInType.Boolean
                    Return New JValue(fieldValue.ToBoolean)
                Case BuiltInType.Byte
                    Return New JValue(CLng(fieldValue.ToByte))
                Case BuiltInType.SByte
                    Return New JValue(CLng(fieldValue.ToSByte))
                Case BuiltInType.DateTime
                    Return New JValue(fieldValue.ToDateTime)
                Case BuiltInType.Integer
                    Return New JValue(CLng(fieldValue.ToInt32))
                Case BuiltInType.UInt16
                    Return New JValue(CLng(fieldValue.ToUInt16))
                Case BuiltInType.UInt32
                    Return New JValue(CLng(fieldValue.ToUInt32))
                Case BuiltInType.UInt64
                    Return New JValue(fieldValue.ToUInt64)
                Case BuiltInType.Null
                    Return Nothing
                Case Else
                    Return New JValue(fieldValue.ToString)
            End Select
        Catch ex As Exception
            ' If the typed conversion throws, the value's text is tried. If that also throws,
            ' Nothing is returned and the caller writes a JSON null.
            Try
                Return New JValue(fieldValue.ToString)
            Catch ex2 As Exception
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Adds one JSON property per structure field to m_JObject, in the field order of the type
    ''' definition. Nested structures become nested objects, filled recursively. errorInfo is
    ''' updated ByRef before each step, so the caller's error message shows how far conversion got.
    ''' </summary>
    Private Sub UpdateJSON(ByVal genericValue As GenericEncodeableObject, ByVal depth As Integer, ByRef m_JObject As JObject, ByRef errorInfo As String)
        errorInfo = "Obtaining GenericStructureDataType from Generic Value TypeDefinition"
        Dim structureDataType As GenericStructureDataType = genericValue.TypeDefinition
        Dim spacer As String = ""
        For i = 0 To depth - 1
            spacer = spacer + "  "
        Next
        For i = 0 To structureDataType.Count - 1
            ' Find name
            errorInfo = "Obtaining Field Description from structuredDataType"
            Dim fieldDescription As GenericStructureDataTypeField = structureDataType.Item(i)
            ' Get value
            errorInfo = "Obtaining Field Value from genericValue"
            Dim fieldValue As [Variant] = genericValue.Item(i)
            ' do conversion
            errorInfo = "Obtaining Field Name from fieldDescription"
            Dim propName As String = fieldDescription.Name
            errorInfo = "Obtaining ValueRank Name from fieldDescription  FieldName " & propName
            ' A ValueRank of -1 is a single value and 1 is a one-dimensional array. Fields with
            ' any other rank add no property, and single fields whose type class is neither Simple
            ' nor Structured are also left out.
            If fieldDescription.ValueRank = -1 Then
                errorInfo = "Not an array, checking TypeClass is Simple  FieldName " & propName
                If fieldDescription.TypeDescription.TypeClass = GenericDataTypeClass.Simple Then
                    ' Simple Type
                    If fieldValue.Value Is Nothing Then
                        errorInfo = "Not an array, TypeClass is Simple, Value is null  FieldName " & propName
                        m_JObject.Add(propName, Nothing)

                    Else

                        errorInfo = "Not an array, TypeClass is Simple, Getting value  FieldName " & propName
                        ' A Null value gives a JSON null. Otherwise the converted JValue becomes
                        ' the property value.
                        m_JObject.Add(propName, If(GetVarVal(fieldValue) IsNot Nothing, JToken.FromObject(GetVarVal(fieldValue)), Nothing))
                    End If

                ElseIf fieldDescription.TypeDescription.TypeClass = GenericDataTypeClass.Structured Then
                    ' Not an array but a Structure
                    errorInfo = "Not an array, TypeClass is Structured  FieldName " & propName
                    Dim m_jsonObject1 As New JObject

                    ' The child object is attached before it is filled. If the recursion throws,
                    ' the partly filled object is already in place, and the exception reaches the
                    ' caller's Catch, which marks the value bad anyway.
                    m_JObject.Add(propName, m_jsonObject1)
                    UpdateJSON(fieldValue.GetValue(Of GenericEncodeableObject)(Nothing), depth + 1, m_jsonObject1, errorInfo)
                End If
            ElseIf fieldDescription.ValueRank = 1 Then
                'array
                Dim jsonArray As New JArray
                errorInfo = "Array, Obtaining Name from fieldDescription  FieldName " & propName
                Dim jProp = New JProperty(propName, jsonArray)
                m_JObject.Add(jProp)

                errorInfo = "Array, checking TypeClass is Simple TypeDescription" & fieldDescription.TypeDescription.Name.Name & " FieldName " & propName
                If fieldDescription.TypeDescription.TypeClass = GenericDataTypeClass.Simple Then
                    ' Simple is only dealt with as a one dimensional array

                    errorInfo = "Array, TypeClass is Simple, trying cast field value to array TypeDescription " & fieldDescription.TypeDescription.Name.Name & " FieldName " & propName
                    ' TryCast gives Nothing for a value that is not an array, and the For Each
                    ' over Nothing then throws. The caller treats that as a structure that could
                    ' not be parsed.
                    Dim arrayObject As Array = TryCast(fieldValue.Value, Array)
                    For Each element In arrayObject
                        errorInfo = "Array, TypeClass is Simple, adding element to JArray TypeDescription " & fieldDescription.TypeDescription.Name.Name & " FieldName " & propName
                        jsonArray.Add(element)
                    Next

                ElseIf fieldDescription.TypeDescription.TypeClass = GenericDataTypeClass.Structured Then
                    ' Find array of structures
                    errorInfo = "Array, TypeClass is Structured, Obtaining ExtensionObjectCollection from fieldValue TypeDescription " & fieldDescription.TypeDescription.Name.Name & " FieldName " & propName
                    ' Each element's Body is treated as a GenericEncodeableObject and turned into
                    ' its own JSON object inside the array.
                    Dim arrayStructures As ExtensionObjectCollection = fieldValue.ToExtensionObjectArray
                    For Each element In arrayStructures
                        Dim m_jsonObject1 As New JObject
                        jsonArray.Add(m_jsonObject1)
                        ' depth only affects the spacer text, so the larger step for array
                        ' elements does not change the JSON that is produced.
                        UpdateJSON(element.Body, depth + 2, m_jsonObject1, errorInfo)
                    Next

                End If
            End If
        Next


    End Sub
#End Region

    ''' <summary>
    ''' Raising both connection flags ensures the instance reconnects from scratch when it is
    ''' re-enabled. While m_Disabled is set, the timer fails queued writes and discards incoming
    ''' data.
    ''' </summary>
    Friend Sub Shutdown()
        m_Disabled = True
        m_ForceConnect = True
        m_DriverInterfaceParameterHasChanged = True
        Try
            ' Errors from the client's own shutdown are ignored so the logged error states below
            ' are still cleared.
            m_OPCUAClient.Shutdown()
        Catch ex As Exception

        End Try

        If OASLogs.m_LogTransactionsOPCUA Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " " & "Shutdown")
        If OASLogs.OPCUATracking Then OASLogs.LogCustomString("OPCUATracking", "Driver Interface: " & m_Name & " " & "Shutdown")
        ' Every error flag still set is cleared with a "Shutdown" entry under its own category, so
        ' no error stays open in the error log after the interface stops.
        Try
            ' Make sure the error log for config is cleared
            If m_SystemErrorConfig01 = True Then
                m_SystemErrorConfig01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Shutdown", False, False)
            End If

            'Make sure the error log for config is cleared
            If m_SystemErrorConfig02 = True Then
                m_SystemErrorConfig02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "Shutdown", False, False)
            End If

            'Make sure the error log for config is cleared
            If m_SystemErrorConfig03 = True Then
                m_SystemErrorConfig03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Shutdown", False, False)
            End If

            'Make sure the error log for config is cleared
            If m_SystemErrorConfig04 = True Then
                m_SystemErrorConfig04 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Shutdown", False, False)
            End If

            'Make sure the error log for config is cleared
            If m_SystemErrorConfig05 = True Then
                m_SystemErrorConfig05 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Shutdown", False, False)
            End If

            'Make sure the error log for config is cleared
            If m_SystemErrorComm01 = True Then
                m_SystemErrorComm01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown", False, False)
            End If

            'Make sure the error log for config is cleared
            If m_SystemErrorComm02 = True Then
                m_SystemErrorComm02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Shutdown", False, False)
            End If

            'Make sure the error log for channel is cleared
            If m_SystemErrorChannel01 = True Then
                m_SystemErrorChannel01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Shutdown", False, False)
            End If

            'Make sure the error log for Device is cleared
            If m_SystemErrorDevice01 = True Then
                m_SystemErrorDevice01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Device - 001", 1, "Shutdown", False, False)
            End If

            'Make sure the error log for item is cleared
            If m_SystemErrorItem01List.Count > 0 Then
                ' Per-item entries are cleared one node at a time, with the node string as the
                ' item key, and the sets are then emptied so a restart logs fresh errors.
                Dim localKey As String
                For Each localKey In m_SystemErrorItem01List.Keys
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Item - 001", 1, localKey & ": Shutdown", False, True, localKey)
                Next
                m_SystemErrorItem01List.Clear()
            End If

            'Make sure the error log for item is cleared
            If m_SystemErrorItem02List.Count > 0 Then
                Dim localKey As String
                For Each localKey In m_SystemErrorItem02List.Keys
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "ParseValue", 1, localKey & ": Shutdown", False, True, localKey)
                Next
                m_SystemErrorItem02List.Clear()
            End If

        Catch
        End Try
        ' Set last, so the next TagConfigChange sees a completed shutdown and can request a forced
        ' reconnect.
        m_HasBeenShutdown = True
    End Sub

    ''' <summary>
    ''' Runs on the client's thread and only sets the flag. The bad-quality push itself happens on
    ''' the timer's next tick.
    ''' </summary>
    Private Sub m_OPCUAClient_ConnectionLost()
        m_SetAllAsBadQuality = True
    End Sub

    ''' <summary>
    ''' Wraps one notification batch and queues it for the timer. The SyncLock pairs with the
    ''' timer's copy-and-clear so the batch is never dropped between those two steps.
    ''' </summary>
    Private Sub m_OPCUAClient_ValuesChanged1(UserData As String, NodeIDsAndNamespaces() As String, Values() As Object, Qualities() As Boolean, TimeStamps() As Date)
        Dim localClassOPCUADataValues As New ClassOPCUADataValues(UserData, NodeIDsAndNamespaces, Values, Qualities, TimeStamps)
        SyncLock m_OPCUADataQueue
            m_OPCUADataQueue.Enqueue(localClassOPCUADataValues)
        End SyncLock
    End Sub
End Class
