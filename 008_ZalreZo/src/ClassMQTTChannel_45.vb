' Holds the state of one MQTT driver channel: primary and failover broker settings, client and
' server certificate settings, Sparkplug B options, error flags, and the queues that carry data,
' writes and store-and-forward messages between threads. Properties turn the failover flags into a
' reconnect request by setting m_DriverInterfaceParameterHasChanged and resetting
' m_LastFailoverMode to FirstConnect. Construction creates a threading timer that calls
' TimerRoutine every 30 ms, starting 30 ms after field initialization, and attaches
' BufferReconnectRoutine to a 10-second buffer timer. UpateDeviceReadItems lets callers on other
' threads append read items under a lock and raise an availability flag.
Imports System.Threading
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Text
Imports MQTTnet.Packets
Imports AutomatedSolutions.ASCommStd
Imports System.Security.Cryptography.X509Certificates
Imports MQTTnet
Imports MQTTnet.Client
Imports MQTTnet.Implementations
Imports System.Runtime.InteropServices
Imports SharpSnmpLib
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports MQTTnet.Protocol
Imports MQTTnet.Formatter
Imports MQTTnet.Extensions.ManagedClient
Imports M2Mqtt.Messages
Imports Confluent.SchemaRegistry
Imports ToolboxVB

Partial Public Class ClassMQTTChannel_45
    Implements IDriverChannel

    Dim spBConvert As New SparkplugBLibrary.convert

    ''' <summary>
    ''' True when any of the six MQTT communication error flags is set; the configuration, license
    ''' and Sparkplug sequence error flags do not count toward it.
    ''' </summary>
    Friend ReadOnly Property HasCommError As Boolean
        Get
            Return Me.m_SystemErrorMQTTComm01 OrElse Me.m_SystemErrorMQTTComm02 OrElse Me.m_SystemErrorMQTTComm03 OrElse Me.m_SystemErrorMQTTComm04 OrElse Me.m_SystemErrorMQTTComm05 OrElse Me.m_SystemErrorMQTTComm06
        End Get
    End Property
    Friend ReadOnly Property IsUsingFailoverParameters As Boolean
        Get
            Return Me.m_UseFailoverSettings
        End Get
    End Property

    ''' <summary>
    ''' The setter acts only when the value changes. If failover is disabled, the new value is
    ''' stored but no reconnect is flagged. When failover is enabled, clearing the flag also resets
    ''' the failover mode to FirstConnect, and either direction marks the parameters as changed.
    ''' </summary>
    Friend Property ForceFailover As Boolean
        Get
            Return Me.m_ForceFailover
        End Get
        Set(value As Boolean)
            If value <> Me.m_ForceFailover Then
                Me.m_ForceFailover = value
                If Me.m_EnableFailover Then
                    If Not value Then
                        Me.m_LastFailoverMode = FailOverState.FirstConnect
                    End If
                    Me.m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only a change to True has an effect: the parameters are marked as changed and the mode is
    ''' reset only when failover is enabled and the failover settings are currently in use. If the
    ''' primary broker is already active, forcing primary just stores the flag. Setting it back to
    ''' False never flags a change.
    ''' </summary>
    Friend Property ForcePrimary As Boolean
        Get
            Return Me.m_ForcePrimary
        End Get
        Set(value As Boolean)
            If value <> Me.m_ForcePrimary Then
                Me.m_ForcePrimary = value
                If value AndAlso Me.m_EnableFailover AndAlso Me.m_UseFailoverSettings Then
                    Me.m_LastFailoverMode = FailOverState.FirstConnect
                    Me.m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Failover may be used only while it is enabled and primary has not been forced; ForcePrimary
    ''' therefore overrides EnableFailover.
    ''' </summary>
    Private ReadOnly Property FailoverAllowed As Boolean
        Get
            Return Me.m_EnableFailover AndAlso Not Me.m_ForcePrimary
        End Get
    End Property

    Dim m_LogDetails As Boolean = True
    Dim m_SystemErrorMQTTConfig01 As Boolean = False
    Dim m_SystemErrorMQTTConfig02 As Boolean = False
    Dim m_SystemErrorABConfig03 As Boolean = False
    Dim m_SystemErrorConfig04 As Boolean = False
    Dim m_SystemErrorConfig05 As Boolean = False
    Dim m_SystemErrorConfig06 As Boolean = False
    Dim m_SystemErrorChannel01 As Boolean = False
    Dim m_SystemErrorItem01List As New Dictionary(Of String, Object)
    Dim m_SystemErrorClientConnectedList As New Dictionary(Of String, Object)
    Dim m_SystemErrorMQTTComm01 As Boolean = False
    Dim m_SystemErrorMQTTComm02 As Boolean = False
    Dim m_SystemErrorMQTTComm03 As Boolean = False
    Dim m_SystemErrorMQTTComm04 As Boolean = False
    Dim m_SystemErrorMQTTComm05 As Boolean = False
    Dim m_SystemErrorMQTTComm06 As Boolean = False
    Dim m_SystemErrorMQTTLicense01 As Boolean = False
    Dim m_SystemErrorMQTTConfig04 As Boolean = False
    Dim m_SystemErrorMQTTConfig05 As Boolean = False
    Dim m_SystemErrorMQTTConfig06 As Boolean = False
    Dim m_SystemErrorMQTTConfig07 As Boolean = False
    Dim m_SystemErrorMQTTConfig08 As Boolean = False
    Dim m_SystemErrorMQTTConfig09 As Boolean = False
    Dim m_SystemErrorSpBInvalidSeq As Boolean = False
    Dim m_SystemErrorClient_PublishArrived_Main As Boolean = False

    ''' <summary>
    ''' Starts 30 seconds after the instance is created, while the last connect time starts 24 hours
    ''' in the past.
    ''' </summary>
    Dim m_FirstConnectTime As Date = Date.UtcNow.AddSeconds(30)
    Dim m_LastConnectTime As Date = Date.UtcNow.AddHours(-24)

    Dim m_Name As String

    ''' <summary>
    ''' Measures elapsed buffering time; it is created stopped and only runs once started.
    ''' </summary>
    Dim m_SWBufferTime As New Stopwatch

    Friend Function Name() As String
        Return Me.m_Name
    End Function

    ''' <summary>
    ''' Left at its default of False until something assigns it.
    ''' </summary>
    Dim RunSetupTagDelegatesInGroupAsync As Boolean

    Dim m_IPAddress As String = "111.111.111.111"
    Dim m_Port As Integer = 502
    Dim m_SSL As Boolean = False
    Dim m_TLSVersion As ClassFENREVELProperties.TLSVersions = ClassFENREVELProperties.TLSVersions.TLS13
    Dim m_UserName As String = ""
    Dim m_Password As String = ""
    Dim m_LastWill As String = ""
    Dim m_Simulate As Boolean = False
    Dim m_KeepAliveTime As Double = 60
    Dim m_SessionExpiryInterval As UInt32 = 0
    Dim m_ReconnectTime As Double = 1
    Dim m_MQTTBufferTimeout As Double = 0
    Dim m_MQTTMaxBufferMessages As Integer = 30000
    Dim m_RetainMessages As Boolean = False

    Dim m_CreateCertificate As Boolean = True
    Dim m_CertificateFilePath As String = ""
    Dim m_PrivateKeyFilePath As String = ""
    Dim m_PFXCertificateFilePath As String = ""
    Dim m_PFXCertificatePassword As String = ""

    Dim m_ServerCertificateFilePath As String = ""
    Dim m_ServerPFXCertificateFilePath As String = ""
    Dim m_ServerPFXCertificatePassword As String = ""

    Dim m_EnableStoreAndForward As Boolean = False
    Dim m_LastInFirstOut As Boolean = False

    Dim m_EnableFailover As Boolean = False
    Dim m_Failover_IPAddress As String = "111.111.111.111"
    Dim m_Failover_Port As Integer = 502
    Dim m_Failover_UserName As String = ""
    Dim m_Failover_Password As String = ""

    Dim m_Failover_CreateCertificate As Boolean = True
    Dim m_Failover_CertificateFilePath As String = ""
    Dim m_Failover_PrivateKeyFilePath As String = ""
    Dim m_Failover_PFXCertificateFilePath As String = ""
    Dim m_Failover_PFXCertificatePassword As String = ""

    Dim m_Failover_ServerCertificateFilePath As String = ""
    Dim m_Failover_ServerPFXCertificateFilePath As String = ""
    Dim m_Failover_ServerPFXCertificatePassword As String = ""

    Dim m_AddTagsAutomatically As Boolean = True

    ''' <summary>
    ''' The Sparkplug B defaults are Host/App mode, a self-hosted SCADA host and version 3.0.
    ''' </summary>
    Dim m_SpBMode As ClassFENREVELProperties.SpBModes = ClassFENREVELProperties.SpBModes.Host_x_App
    Dim m_SpBSCADAHostMode As ClassFENREVELProperties.SpBSCADAHostModes = ClassFENREVELProperties.SpBSCADAHostModes.Self_x_Hosted
    ''' <summary>
    ''' Built from the short product name with spaces replaced by underscores; for example, "Acme
    ''' Link" gives "Acme_Link_Host". m_ClientID below follows the same pattern with "_Client".
    ''' </summary>
    Dim m_SpBSCADAHostID As String = OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Host"
    ''' <summary>
    ''' The MQTT multi-level wildcard "#" subscribes to every topic under the spBv1.0 namespace.
    ''' </summary>
    Dim m_SpBSubscribe As String = "spBv1.0/#"
    Dim m_SpBVersion As ClassFENREVELProperties.SpBVersions = ClassFENREVELProperties.SpBVersions.V3_0
    Dim m_SpBReorderTimeout As Integer = 5000
    Dim m_SpBFilterGroupsList As New Dictionary(Of String, Object)
    Dim m_SpBFilterEdgeNodesList As New Dictionary(Of String, Object)
    Dim m_SpBFilterDevicesList As New Dictionary(Of String, Object)
    Dim m_SpBExcludeMetricsList As New Dictionary(Of String, Object)

    ''' <summary>
    ''' These start as empty arrays rather than Nothing, so looping over them runs zero times
    ''' instead of throwing.
    ''' </summary>
    Dim m_SpBFilterGroups() As String = {}
    Dim m_SpBFilterEdgeNodes() As String = {}
    Dim m_SpBFilterDevices() As String = {}
    Dim m_SpBExcludeMetrics() As String = {}

    Dim m_Comm_Bad As Boolean = False
    Dim m_Comm_BadTag As String = ""
    Dim m_Comm_Good As Boolean = False
    Dim m_Comm_GoodTag As String = ""
    Dim m_Comm_Buffering As Boolean = False
    Dim m_Comm_BufferingTag As String = ""

    Dim m_SpBNTopicsRecieved As New Dictionary(Of String, Object)

    Dim m_UseFailoverSettings As Boolean = False
    Dim m_ForceFailover As Boolean = False
    Dim m_ForcePrimary As Boolean = False

    ''' <summary>
    ''' Set about a century in the past, so any elapsed time measured from these values is very
    ''' large until a real reconnect time replaces them.
    ''' </summary>
    Dim m_LastReconnectTime As Date = Date.UtcNow.AddYears(-100)
    Dim m_LastFailoverReconnectTime As Date = Date.UtcNow.AddYears(-100)

    Dim m_CheckToReturnToOnlineRate As Double = 60

    Dim m_NeedsRestart As Boolean = False
    ''' <summary>
    ''' Both ForceFailover and ForcePrimary reset this to FirstConnect.
    ''' </summary>
    Dim m_LastFailoverMode As FailOverState = FailOverState.FirstConnect
    Dim m_ResetStoreAndForward As Boolean = False

    Dim m_Driver As DriverTypes = DriverTypes.Modbus

    Dim m_MQTTProtcolVersion As ClassFENREVELProperties.MQTTProtcolVersions = ClassFENREVELProperties.MQTTProtcolVersions.V311
    Dim m_ClientID As String = OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Client"
    Dim m_Publish_SpB_Group_ID_Filter As String = "Group"
    Dim m_Publish_SpB_Edge_Node_ID_Filter As String = "Node"
    Dim m_client As IManagedMqttClient
    Friend m_ClientConnected As Boolean = False
    ''' <summary>
    ''' A System.Threading.Timer starts when it is constructed, so TimerRoutine can run before the
    ''' constructor body finishes and before m_Ready is True. m_InTimerRoutine is the flag available
    ''' to guard against overlapping calls.
    ''' </summary>
    Dim localTimer As New System.Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' Interval is 10,000 ms. A System.Timers.Timer is created disabled, and the constructor only
    ''' attaches its Elapsed handler without starting it.
    ''' </summary>
    Dim BufferTimer As New System.Timers.Timer(10000)
    Dim m_InTimerRoutine As Boolean = False

    Dim m_DriverInterfaceParameterHasChanged As Boolean
    Dim m_DriverInterfaceParameterHaveBeenSetOnce As Boolean
    Dim m_HasBeenShutdown As Boolean
    Dim m_TagsHaveChanged As Boolean
    Dim PollingList As New Dictionary(Of String, Object)

    Dim m_AddressesAndDelegates As New Dictionary(Of String, Object)
    Dim m_SetAllAsBad As Boolean = False

    ''' <summary>
    ''' Concurrent queues give thread-safe first-in, first-out handoff without explicit locks,
    ''' unlike the Dictionary and List fields, which need SyncLock when shared.
    ''' </summary>
    Dim m_DataQueue As New Concurrent.ConcurrentQueue(Of Object)

    Dim m_TagsPrevAdded As New Dictionary(Of String, Object)
    Dim m_TagsToAdd As New List(Of Object)
    Dim m_LocalAddTagsConfirmations As New Dictionary(Of String, Object)

    Dim m_SpBTopicsPostedAsGood As New Dictionary(Of String, Object)
    Dim m_SpBNodeSeqs As New Dictionary(Of String, Object)

    Dim m_WriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object)


    Dim m_StoreAndForwardQueue As New Concurrent.ConcurrentQueue(Of Object)
    Dim m_LastWriteToBufferTime As Date = Date.UtcNow
    Dim BufferredFileNames As New List(Of Object)
    Dim m_checkForBufferFiles As Boolean = True

    Dim m_DeviceReadTags As New Dictionary(Of String, Object)
    Dim m_TagsAndAddressesThatHaveBeenAddedBefore As New Dictionary(Of String, Object)
    Dim m_DeviceReadItems As New List(Of Object)
    Dim m_DeviceReadItemsAvailable As Boolean = False

    Dim m_SimulationTags As New Dictionary(Of String, Object)
    Dim m_LastTopicUpdateTime As New Dictionary(Of String, Object)

    Dim m_ConnectedCalledAtLeastOnce As Boolean = False

    Dim m_CertString As String
    Dim m_ServerCertString As String

    Dim m_Key As String

    Dim m_clientCert As X509Certificate2
    Dim m_clientCertReady As Boolean = False
    Dim m_serverCert As X509Certificate2
    Dim m_serverCertReady As Boolean = False
    Dim m_pinnedBrokerCert As X509Certificate2
    Dim m_pinnedBrokerPemCached As String = Nothing
    Dim m_CertificateReady As Boolean
    Dim m_AllowInvalidCertificate As Boolean = False

    ''' <summary>
    ''' Public flags start by requesting a Sparkplug B birth, with no death pending and the host
    ''' marked offline.
    ''' </summary>
    Friend NeedsSpBBirth As Boolean = True
    Friend NeedsSpBDeath As Boolean = False
    Friend SpBHostOnline As Boolean = False
    Friend SpBWillSeq As ULong = 0
    Dim m_OnlineTimestampSet As Boolean
    Dim m_OnlineTimestamp As ULong
    Friend m_SpBConnectTime As ULong

    ''' <summary>
    ''' Set to True only as the final constructor step, after the buffer timer handler is attached.
    ''' </summary>
    Dim m_Ready As Boolean = False

    Dim m_ParentDriverInterfaceRuntime As ClassDriverInterfaceRuntime

    Dim m_SpBNodeSeqReorderActivate As Boolean = False
    Dim m_CheckBufferedState As Boolean = True

    Dim m_spBAliasList As New Dictionary(Of String, Object)
    Dim m_spBNamesWithAlias As New Dictionary(Of String, Object)

    ''' <summary>
    ''' ParentDriverInterfaceRuntime is passed ByRef but is only read and stored, so the caller's
    ''' variable is not reassigned here.
    ''' </summary>
    Public Sub New(NewName As String, ByRef ParentDriverInterfaceRuntime As ClassDriverInterfaceRuntime)

        m_Name = NewName
        m_ParentDriverInterfaceRuntime = ParentDriverInterfaceRuntime

        AddHandler BufferTimer.Elapsed, AddressOf BufferReconnectRoutine

        m_Ready = True

    End Sub

    Private m_LastCertDecision As Integer = 0

    ''' <summary>
    ''' Appends to the pending read list under a lock on the list itself, so concurrent callers
    ''' cannot interleave AddRange calls. The availability flag is set after the lock is released,
    ''' so a reader that sees True will find the items already added. An empty array still sets the
    ''' flag, and a Nothing array makes AddRange throw ArgumentNullException before the flag
    ''' changes.
    ''' </summary>
    Friend Sub UpateDeviceReadItems(localArrayOfItems() As ClassDriverInterfaceTagAndDelegate_45)
        SyncLock m_DeviceReadItems
            m_DeviceReadItems.AddRange(localArrayOfItems)
        End SyncLock
        m_DeviceReadItemsAvailable = True
    End Sub

End Class
