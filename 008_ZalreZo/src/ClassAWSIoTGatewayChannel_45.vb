' Publishes tag values to an AWS IoT MQTT endpoint over TLS with a client certificate, turns
' messages on subscribed topics into tag values, and holds failed publishes in an in-memory queue
' or in disk files so they can be replayed in order once the connection is back. A 30 ms
' Threading.Timer drives TimerRoutine, which does all connecting, primary/failover switching,
' publishing, buffer replay and delivery of received values. The other entry points
' (UpdateDriverInterfaceInfo, TagConfigChange, WriteValue, the Force properties and the MQTT event
' handlers) only store settings, raise flags or fill queues that the next tick consumes.
' TagConfigChange fills PollingList, SetupTagDelegatesInGroup turns it into the topic lookup and
' the subscriptions, and incoming messages are matched against that lookup. Shutdown stops the
' timer and disconnects, and either configuration call restarts it.
Imports uPLibrary.Networking.M2Mqtt
Imports uPLibrary.Networking.M2Mqtt.Messages
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Each IDriverChannel member is implemented by a private IDriverChannel_ wrapper that forwards to
''' the Friend method of the same name, so calls made inside the assembly and calls made through the
''' interface take the same path.
''' </summary>
Public Class ClassAWSIoTGatewayChannel_45
    Implements IDriverChannel

    ''' <summary>
    ''' Every m_SystemError flag makes a repeating fault log once. The failure path writes an error
    ''' entry only while its flag is False and then sets it, and the success path writes a recovery
    ''' entry only while the flag is True and then clears it. A fault that recurs on each 30 ms tick
    ''' therefore yields one error entry and one recovery entry, and Shutdown closes any flag still
    ''' set with a "Shutdown" entry.
    ''' </summary>
    Private m_SystemErrorAWSIoTGatewayConfig01 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayConfig02 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayConfig03 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayConfig04 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayConfig05 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayConfig06 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayConfig07 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayConfig08 As Boolean = False

    Private m_SystemErrorConfig03 As Boolean = False
    Private m_SystemErrorConfig04 As Boolean = False
    Private m_SystemErrorConfig05 As Boolean = False
    Private m_SystemErrorConfig06 As Boolean = False

    Private m_SystemErrorChannel01 As Boolean = False

    Private m_SystemErrorItem01List As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Topics whose publish has failed, keyed by topic name. A topic is added with an error entry
    ''' on its first failure and removed with a success entry on its next good publish, so each
    ''' topic is reported once per outage, whichever publish path (direct, memory queue or disk
    ''' replay) hit it. Shutdown closes the ones still listed.
    ''' </summary>
    Private m_SystemErrorItem02List As New Dictionary(Of String, Object)

    Private m_SystemErrorTimerStuck As Boolean = False

    Private m_SystemErrorAWSIoTGatewayComm01 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayComm02 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayComm03 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayComm04 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayComm05 As Boolean = False
    Private m_SystemErrorAWSIoTGatewayComm06 As Boolean = False

    Private m_SystemErrorAWSIoTGatewayLicense01 As Boolean = False

    Private m_Name As String
    ''' <summary>
    ''' Primary endpoint settings. Each has an m_Failover_ twin, and m_UseFailoverSettings decides
    ''' which set Connect and CreateOrLoadCertificate read. The 8883 default is overwritten by
    ''' UpdateDriverInterfaceInfo.
    ''' </summary>
    Private m_Port As Integer = 8883
    Private m_Simulate As Boolean = False
    Private m_ReconnectTime As Double = 1
    ''' <summary>
    ''' True builds the client certificate from a certificate file and an optional private-key file.
    ''' False loads a PFX file instead, with m_PFXCertificatePassword applied only when it is not
    ''' empty.
    ''' </summary>
    Private m_CreateCertificate As Boolean = True
    Private m_CertificateFilePath As String = ""
    Private m_PrivateKeyFilePath As String = ""
    Private m_PFXCertificateFilePath As String = ""
    Private m_PFXCertificatePassword As String = ""
    Private m_ServerCertificateFilePath As String = ""
    Private m_ServerPFXCertificateFilePath As String = ""
    Private m_ServerPFXCertificatePassword As String = ""
    Private m_IoTEndPoint As String = ""
    Private m_ClientID As String = ""
    ''' <summary>
    ''' When store-and-forward is off, failed publishes are discarded and this channel's leftover
    ''' buffer files are deleted. m_LastInFirstOut makes disk replay start from the newest buffer
    ''' file instead of the oldest.
    ''' </summary>
    Private m_EnableStoreAndForward As Boolean = False
    Private m_LastInFirstOut As Boolean = False
    Private m_EnableFailover As Boolean = False
    Private m_Failover_Port As Integer = 8883
    Private m_Failover_CreateCertificate As Boolean = True
    Private m_Failover_CertificateFilePath As String = ""
    Private m_Failover_PrivateKeyFilePath As String = ""
    Private m_Failover_PFXCertificateFilePath As String = ""
    Private m_Failover_PFXCertificatePassword As String = ""
    Private m_Failover_ServerCertificateFilePath As String = ""
    Private m_Failover_ServerPFXCertificateFilePath As String = ""
    Private m_Failover_ServerPFXCertificatePassword As String = ""
    Private m_Failover_IoTEndPoint As String = ""
    Private m_RetainMessages As Boolean = False

    ''' <summary>
    ''' True while the channel is pointed at the failover endpoint. Only TimerRoutine changes it,
    ''' the next Connect picks it up, and callers can read it through IsUsingFailoverParameters.
    ''' </summary>
    Private m_UseFailoverSettings As Boolean = False
    Friend ReadOnly Property IsUsingFailoverParameters As Boolean
        Get
            Return m_UseFailoverSettings
        End Get
    End Property
    Private m_ForceFailover As Boolean = False
    ''' <summary>
    ''' A new value records a change only when failover is enabled. The change flag makes the next
    ''' tick disconnect and reconnect, and TimerRoutine then moves to the failover settings.
    ''' Clearing the force resets the mode to FirstConnect so the reconnect starts again from the
    ''' primary settings. Assigning the value it already has does nothing.
    ''' </summary>
    Friend Property ForceFailover As Boolean
        Get
            Return m_ForceFailover
        End Get
        Set(value As Boolean)
            If value <> m_ForceFailover Then
                m_ForceFailover = value
                If m_EnableFailover Then
                    If value = False Then
                        m_LastFailoverMode = FailOverState.FirstConnect
                    End If
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
    End Property
    Private m_ForcePrimary As Boolean = False
    ''' <summary>
    ''' Setting it to True while failover is enabled and the failover settings are in use resets the
    ''' mode to FirstConnect and forces a reconnect, which lands on the primary settings. While it
    ''' stays True, FailoverAllowed is False, so the Primary case in TimerRoutine keeps retrying the
    ''' primary endpoint instead of switching. Setting it back to False does not move the channel by
    ''' itself.
    ''' </summary>
    Friend Property ForcePrimary As Boolean
        Get
            Return m_ForcePrimary
        End Get
        Set(value As Boolean)
            If value <> m_ForcePrimary Then
                m_ForcePrimary = value
                If value = True Then
                    If m_EnableFailover AndAlso m_UseFailoverSettings Then
                        m_LastFailoverMode = FailOverState.FirstConnect
                        m_DriverInterfaceParameterHasChanged = True
                    End If
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Failover is tried only when it is enabled and not blocked by ForcePrimary. ForceFailover is
    ''' checked separately in TimerRoutine and does not consult this property.
    ''' </summary>
    Private ReadOnly Property FailoverAllowed As Boolean
        Get
            Return (m_EnableFailover AndAlso m_ForcePrimary = False)
        End Get
    End Property


    ''' <summary>
    ''' Both last-attempt times start a century in the past so that the first retry-window test in
    ''' TimerRoutine finds the window already elapsed and acts on the first tick.
    ''' UpdateDriverInterfaceInfo moves them back there on every call.
    ''' </summary>
    Private m_LastReconnectTime As Date = Date.UtcNow.AddYears(-100)
    Private m_LastFailoverReconnectTime As Date = Date.UtcNow.AddYears(-100)
    ''' <summary>
    ''' Seconds between reconnect attempts on the same settings, read from configuration index 24.
    ''' With 60, a failed endpoint is not retried sooner than 60 s after its previous attempt.
    ''' </summary>
    Private m_CheckToReturnToOnlineRate As Double = 60
    ''' <summary>
    ''' Tracks which settings the last reconnect attempt used. FirstConnect means the next attempt
    ''' begins on the primary settings.
    ''' </summary>
    Private m_LastFailoverMode As FailOverState = FailOverState.FirstConnect
    ''' <summary>
    ''' Starts as Modbus so Connect, the publish path and the receive path do nothing until
    ''' UpdateDriverInterfaceInfo supplies AWSIoTGateway.
    ''' </summary>
    Private m_Driver As DriverTypes = DriverTypes.Modbus
    Private m_ClientConnected As Boolean = False

    ''' <summary>
    ''' Fires 30 ms after construction and every 30 ms after that, on a thread-pool thread. Shutdown
    ''' stops it with Change(-1, -1), and UpdateDriverInterfaceInfo or TagConfigChange restart it
    ''' with Change(30, 30).
    ''' </summary>
    Private localTimer As New Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' TimerRoutineCount rises once per tick that does work and is compared by CheckIfStuck.
    ''' TimerRoutineStep records the last step reached so error entries and stuck-thread entries can
    ''' say where the routine was.
    ''' </summary>
    Private TimerRoutineCount As Integer = 0
    Private TimerRoutineStep As Integer = 0
    Private m_LastRoutineCount As Integer = 0
    Private m_TimerStuckCount As Integer = 0
    ''' <summary>
    ''' Guards against overlapping ticks: a tick that arrives while the previous one is still inside
    ''' TimerRoutine returns without doing anything. A single tick can last far longer than 30 ms,
    ''' for example up to 60 s of disk replay or up to the connect watchdog limit.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    ''' <summary>
    ''' Raised by the connection failure paths and by the close and unsubscribe handlers.
    ''' TimerRoutine keeps it set until the failover logic has chosen which settings the next
    ''' attempt uses and a reconnect has been started.
    ''' </summary>
    Private m_NeedsReconnect As Boolean = False
    ''' <summary>
    ''' Absolute wall-clock cutoff applied to every MQTT connect call so a stalled broker/network
    ''' cannot leave the channel hung without a Connect return to drive recovery.
    ''' </summary>
    Private m_ConnectWatchdogMs As Integer = 15000
    ''' <summary>
    ''' Raised when a connection-relevant setting changes; the next tick clears it, disconnects and
    ''' connects again. HaveBeenSetOnce records that UpdateDriverInterfaceInfo has run at least
    ''' once, which gates the store-and-forward cleanup and the reconnect that TagConfigChange
    ''' requests after a shutdown.
    ''' </summary>
    Private m_DriverInterfaceParameterHasChanged As Boolean
    Private m_DriverInterfaceParameterHaveBeenSetOnce As Boolean
    Private m_HasBeenShutdown As Boolean = False
    ''' <summary>
    ''' m_TagsHaveChanged makes the next tick rebuild the topic lookup and the subscriptions.
    ''' m_SetAllAsBadQuality makes it mark every tag bad. m_ResetStoreAndForward forces the buffer
    ''' file list to be rescanned and re-sorted.
    ''' </summary>
    Private m_TagsHaveChanged As Boolean = False
    Private m_SetAllAsBadQuality As Boolean = False
    Private m_ResetStoreAndForward As Boolean = False

    ''' <summary>
    ''' Maps polling time to a dictionary of topic to list of runtime topic objects. The Double
    ''' polling time is turned into its string form when it is used as the key.
    ''' </summary>
    Private PollingList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps topic to its list of runtime topic objects and is rebuilt by SetupTagDelegatesInGroup.
    ''' Incoming values are delivered only to topics found here.
    ''' </summary>
    Private m_AddressesAndDelegates As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Holds incoming values from the MQTT handler, the simulation and the timeout scan.
    ''' TimerRoutine drains it by copying the contents and replacing the queue with a new one inside
    ''' a SyncLock.
    ''' </summary>
    Private m_DataQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Holds values waiting to be published. Each item is an Object array in which index 2 is the
    ''' topic, indices 4 and 5 say whether the timestamp and the quality are published too, 6 is the
    ''' value, 7 the timestamp and 8 the quality.
    ''' </summary>
    Private m_WriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object)

    ''' <summary>
    ''' Holds failed publishes in memory in arrival order, with the same item layout as
    ''' m_WriteValuesQueue. Entries leave it only after a successful publish or when they are moved
    ''' into a buffer file.
    ''' </summary>
    Private m_StoreAndForwardQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Reset to now on every tick while the memory queue is empty, so a buffer file is written only
    ''' after items have waited in memory for more than 60 s.
    ''' </summary>
    Private m_LastWriteToBufferTime As Date = Date.UtcNow
    ''' <summary>
    ''' Full paths of the buffer files still to be replayed, sorted by name so the oldest comes
    ''' first, or the newest first when m_LastInFirstOut is set. Element 0 is the next file sent.
    ''' </summary>
    Private BufferredFileNames As New List(Of Object)
    ''' <summary>
    ''' While True, direct publishes are diverted into the memory queue and the memory queue itself
    ''' is not replayed, so data on disk reaches the broker before anything newer. It becomes False
    ''' only after a rescan finds no buffer files.
    ''' </summary>
    Private m_checkForBufferFiles As Boolean = True

    Private m_DeviceReadTags As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Keys are the driver name and the topic joined without a separator. No code here removes
    ''' entries, so each combination is marked bad quality only the first time TagConfigChange sees
    ''' it.
    ''' </summary>
    Private m_TagsAndAddressesThatHaveBeenAddedBefore As New Dictionary(Of String, Object)
    Private m_DeviceReadItems As New List(Of Object)
    Private m_DeviceReadItemsAvailable As Boolean = False

    ''' <summary>
    ''' Topics that receive a generated value on each tick while m_Simulate is set; filled by
    ''' SetupTagDelegatesInGroup.
    ''' </summary>
    Private m_SimulationTags As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps topic to the UTC deadline by which a new good value must arrive. Only topics with a
    ''' positive timeout get an entry.
    ''' </summary>
    Private m_LastTopicUpdateTime As New Dictionary(Of String, Object)

    Private m_clientCert As X509Certificate2

    Private m_client As MqttClient
    ''' <summary>
    ''' Set by CreateOrLoadCertificate. Connect stops before building a client while it is False.
    ''' </summary>
    Private m_CertificateReady As Boolean = False

    ''' <summary>
    ''' Once Connect has run, publish paths that find no client set m_NeedsReconnect instead of
    ''' connecting inline, which leaves the attempt to the failover logic and its retry timing.
    ''' </summary>
    Private m_ConnectedCalledAtLeastOnce As Boolean = False

    ''' <summary>
    ''' Lets GetAllBufferedFileNames skip the directory scan after a scan found nothing. It is set
    ''' again whenever a new buffer file is written.
    ''' </summary>
    Private m_CheckBufferedState As Boolean = True

    Public Sub New(ByVal NewName As String)
        m_Name = NewName
    End Sub

    ''' <summary>
    ''' Adds the items under the list lock and raises the flag the timer checks only after they are
    ''' in the list.
    ''' </summary>
    Friend Sub UpateDeviceReadItems(ByVal localArrayOfItems() As ClassDriverInterfaceTagAndDelegate_45)
        SyncLock m_DeviceReadItems
            m_DeviceReadItems.AddRange(localArrayOfItems)
        End SyncLock
        m_DeviceReadItemsAvailable = True
    End Sub

    ''' <summary>
    ''' Fills m_clientCert for whichever settings m_UseFailoverSettings selects and reports the
    ''' outcome in m_CertificateReady. Connect calls it before every new client. Any exception
    ''' leaves m_CertificateReady False and raises m_NeedsReconnect, and the log entry names the
    ''' step that was reached.
    ''' </summary>
    Private Sub CreateOrLoadCertificate()
        '=====================================================================
        'Purpose:   Create a client certificate Or laod an existing certificate based on PFX
        '=====================================================================

        Dim localCertBytes() As Byte

        ' Cleared first so that an exception part way through cannot leave the previous load's
        ' True in place.
        m_CertificateReady = False

        ' The failover create flag replaces the primary one only while the failover settings are
        ' in use.
        Dim localCreateCertificate = m_CreateCertificate
        If m_UseFailoverSettings Then localCreateCertificate = m_Failover_CreateCertificate


        If localCreateCertificate Then

            Dim loadProgress As Integer = 0

            Try

                Dim localGoodCertificate As Boolean = False

                ' With a key file, the PEM pair is read into a certificate with its private key;
                ' with only a certificate file, the certificate is read without a key. Either
                ' result is exported to PFX bytes and rebuilt below. With an empty certificate
                ' path nothing is loaded, localGoodCertificate stays False and m_clientCert keeps
                ' whatever it held before.
                If m_UseFailoverSettings Then
                    If m_Failover_CertificateFilePath <> "" Then
                        If m_Failover_PrivateKeyFilePath <> "" Then
                            '.crt and .key file found
                            localCertBytes = X509Certificate2.CreateFromPemFile(m_Failover_CertificateFilePath, m_Failover_PrivateKeyFilePath).Export(X509ContentType.Pfx)
                            localGoodCertificate = True
                        Else
                            'certificate file found
                            localCertBytes = X509Certificate.CreateFromCertFile(m_Failover_CertificateFilePath).Export(X509ContentType.Pfx)
                            localGoodCertificate = True
                        End If
                    End If
                Else
                    If m_CertificateFilePath <> "" Then
                        If m_PrivateKeyFilePath <> "" Then
                            '.crt and .key file found
                            localCertBytes = X509Certificate2.CreateFromPemFile(m_CertificateFilePath, m_PrivateKeyFilePath).Export(X509ContentType.Pfx)
                            localGoodCertificate = True
                        Else
                            'certificate file found
                            localCertBytes = X509Certificate.CreateFromCertFile(m_CertificateFilePath).Export(X509ContentType.Pfx)
                            localGoodCertificate = True
                        End If
                    End If
                End If

                ' The step number in the error entry is 0 when reading the certificate files
                ' failed and 2 when rebuilding the certificate from the PFX bytes failed.
                loadProgress = 1

                loadProgress = 2
                If localGoodCertificate Then m_clientCert = New X509Certificate2(localCertBytes)


                loadProgress = 3
                If m_SystemErrorAWSIoTGatewayConfig08 Then
                    m_SystemErrorAWSIoTGatewayConfig08 = False
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 008", 8, "AWSIoTGatewayChannel: CreateCertificate: Success")
                End If
                m_CertificateReady = True

            Catch ex As Exception
                ' A failed certificate load asks for a reconnect, so TimerRoutine retries through
                ' the failover logic instead of waiting for a setting to change. The text from
                ' CertInspector.DecodeException is appended only when it is not empty.
                m_NeedsReconnect = True
                If m_SystemErrorAWSIoTGatewayConfig08 = False Then
                    m_SystemErrorAWSIoTGatewayConfig08 = True

                    Dim certificateDetail As String = CertInspector.DecodeException(ex)
                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 008", 8, "AWSIoTGatewayChannel: CreateCertificate: Error Step: " & loadProgress.ToString & " Exception: " & ex.Message & If(certificateDetail <> "", "  —  " & certificateDetail, ""))

                End If
                m_CertificateReady = False
            End Try

        Else

            Dim loadProgress As Integer = 0

            Try

                Dim localPfxBytes() As Byte
                Dim localPfxRes As Boolean = False

                ' Step 1 or 2 in the error entry tells whether the failover or the primary PFX
                ' file could not be read; the inner Catch rethrows so the outer handler logs it.
                If m_UseFailoverSettings Then
                    loadProgress = 1
                    Try
                        localPfxBytes = System.IO.File.ReadAllBytes(m_Failover_PFXCertificateFilePath)
                        localPfxRes = True
                    Catch ex As Exception
                        Throw
                    End Try
                Else
                    loadProgress = 2
                    Try
                        localPfxBytes = System.IO.File.ReadAllBytes(m_PFXCertificateFilePath)
                        localPfxRes = True
                    Catch ex As Exception
                        Throw
                    End Try
                End If


                ' The password is copied into a SecureString only when it is not empty; an empty
                ' password loads the PFX without one.
                Dim localHasPassword As Boolean = False
                Dim localPasswrd As New System.Security.SecureString

                If m_UseFailoverSettings Then
                    If m_Failover_PFXCertificatePassword <> "" Then
                        localHasPassword = True
                        For Each chr As Char In m_Failover_PFXCertificatePassword.ToCharArray
                            localPasswrd.AppendChar(chr)
                        Next
                    End If
                Else
                    If m_PFXCertificatePassword <> "" Then
                        localHasPassword = True
                        For Each chr As Char In m_PFXCertificatePassword.ToCharArray
                            localPasswrd.AppendChar(chr)
                        Next
                    End If
                End If

                ' Step 3 covers the PFX import itself, so a wrong password or an unreadable PFX
                ' file is reported as step 3.
                loadProgress = 3
                If localPfxRes Then
                    If localHasPassword Then
                        m_clientCert = New X509Certificate2(localPfxBytes, localPasswrd)
                    Else
                        m_clientCert = New X509Certificate2(localPfxBytes)
                    End If
                End If

                loadProgress = 4
                If m_SystemErrorAWSIoTGatewayConfig08 Then
                    m_SystemErrorAWSIoTGatewayConfig08 = False
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 008", 8, "AWSIoTGatewayChannel: LoadCertificate: Success")
                End If
                m_CertificateReady = True

            Catch ex As Exception
                ' Same recovery as the create path: a reconnect is requested, the error is logged
                ' once, and the certificate is reported as not ready.
                m_NeedsReconnect = True
                If m_SystemErrorAWSIoTGatewayConfig08 = False Then
                    m_SystemErrorAWSIoTGatewayConfig08 = True

                    Dim certificateDetail As String = CertInspector.DecodeException(ex)
                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 008", 8, "AWSIoTGatewayChannel: LoadCertificate: Error Step: " & loadProgress.ToString & " Exception: " & ex.Message & If(certificateDetail <> "", "  —  " & certificateDetail, ""))

                End If
                m_CertificateReady = False
            End Try

        End If


    End Sub

    ''' <summary>
    ''' Applies a positional configuration array and decides whether the connection has to be
    ''' rebuilt. The previous values are kept so each setting can be compared after assignment; any
    ''' difference raises m_DriverInterfaceParameterHasChanged, which the next tick turns into
    ''' Disconnect and Connect. It also restarts a channel that was shut down and rewinds the
    ''' failover state so the next attempt starts on the primary settings.
    ''' </summary>
    Friend Sub UpdateDriverInterfaceInfo(ByVal DriverInterfaceInfo() As Object)

        Try

            'Save old values
            Dim localOldDriver As DriverTypes = m_Driver
            Dim localOldPort As Integer = m_Port
            Dim localOldSimulate As Boolean = m_Simulate
            Dim localOldReconnectTime As Double = m_ReconnectTime
            Dim localOldCreateCertificate As Boolean = m_CreateCertificate
            Dim localOldCertificateFilePath As String = m_CertificateFilePath
            Dim localOldPrivateKeyFilePath As String = m_PrivateKeyFilePath
            Dim localOldPFXCertificateFilePath As String = m_PFXCertificateFilePath
            Dim localOldPFXCertificatePassword As String = m_PFXCertificatePassword
            Dim localOldServerCertificateFilePath As String = m_ServerCertificateFilePath
            Dim localOldServerPFXCertificateFilePath As String = m_ServerPFXCertificateFilePath
            Dim localOldServerPFXCertificatePassword As String = m_ServerPFXCertificatePassword
            Dim localOldIoTEndPoint As String = m_IoTEndPoint
            Dim localOldEnableFailover As Boolean = m_EnableFailover
            Dim localOldFailover_Port As Integer = m_Failover_Port
            Dim localOldFailover_CreateCertificate As Boolean = m_Failover_CreateCertificate
            Dim localOldFailover_CertificateFilePath As String = m_Failover_CertificateFilePath
            Dim localOldFailover_PrivateKeyFilePath As String = m_Failover_PrivateKeyFilePath
            Dim localOldFailover_PFXCertificateFilePath As String = m_Failover_PFXCertificateFilePath
            Dim localOldFailover_PFXCertificatePassword As String = m_Failover_PFXCertificatePassword
            Dim localOldFailover_ServerCertificateFilePath As String = m_Failover_ServerCertificateFilePath
            Dim localOldFailover_ServerPFXCertificateFilePath As String = m_Failover_ServerPFXCertificateFilePath
            Dim localOldFailover_ServerPFXCertificatePassword As String = m_Failover_ServerPFXCertificatePassword
            Dim localOldFailover_IoTEndPoint As String = m_Failover_IoTEndPoint
            Dim localOldRetainMessages As Boolean = m_RetainMessages
            Dim localOldClientID As String = m_ClientID
            Dim localOldLastInFirstOut As Boolean = m_LastInFirstOut
            If OASLogs.m_LogTransactionsAWS Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo")

            ' Each Object element is converted to the field's type on assignment; an element that
            ' cannot be converted, or an array too short for the indices read here, throws into
            ' the Catch below.
            m_Driver = DriverInterfaceInfo(2)
            m_Port = DriverInterfaceInfo(4)
            m_Simulate = DriverInterfaceInfo(9)
            m_ReconnectTime = DriverInterfaceInfo(11)

            m_CertificateFilePath = DriverInterfaceInfo(12)
            m_PrivateKeyFilePath = DriverInterfaceInfo(13)

            m_IoTEndPoint = DriverInterfaceInfo(14)
            m_ClientID = DriverInterfaceInfo(15)

            m_EnableFailover = DriverInterfaceInfo(16)
            m_Failover_Port = DriverInterfaceInfo(18)
            m_Failover_CertificateFilePath = DriverInterfaceInfo(21)
            m_Failover_PrivateKeyFilePath = DriverInterfaceInfo(22)
            m_Failover_IoTEndPoint = DriverInterfaceInfo(23)
            m_CheckToReturnToOnlineRate = DriverInterfaceInfo(24)
            m_CreateCertificate = DriverInterfaceInfo(25)
            m_PFXCertificateFilePath = DriverInterfaceInfo(26)
            m_Failover_CreateCertificate = DriverInterfaceInfo(27)
            m_Failover_PFXCertificateFilePath = DriverInterfaceInfo(28)
            m_EnableStoreAndForward = DriverInterfaceInfo(29)
            m_PFXCertificatePassword = DriverInterfaceInfo(30)
            m_Failover_PFXCertificatePassword = DriverInterfaceInfo(31)
            m_RetainMessages = DriverInterfaceInfo(32)
            m_ServerCertificateFilePath = DriverInterfaceInfo(33)
            m_ServerPFXCertificateFilePath = DriverInterfaceInfo(34)
            m_ServerPFXCertificatePassword = DriverInterfaceInfo(35)
            m_Failover_ServerCertificateFilePath = DriverInterfaceInfo(36)
            m_Failover_ServerPFXCertificateFilePath = DriverInterfaceInfo(37)
            m_Failover_ServerPFXCertificatePassword = DriverInterfaceInfo(38)
            m_LastInFirstOut = DriverInterfaceInfo(39)

            ' A blank client ID is replaced by a new GUID followed by "_" and the channel name.
            ' That ID differs from the one kept from the previous call, so every call with a blank
            ' ID counts as a change and leads to a reconnect.
            If m_ClientID = "" Then
                Dim localGuid As String = Guid.NewGuid.ToString
                m_ClientID = localGuid & "_" & m_Name
            End If

            ' Only settings that affect the connection raise the change flag; a new
            ' m_CheckToReturnToOnlineRate or m_EnableStoreAndForward takes effect without
            ' reconnecting.
            If localOldDriver <> m_Driver Then m_DriverInterfaceParameterHasChanged = True
            If localOldPort <> m_Port Then m_DriverInterfaceParameterHasChanged = True
            If localOldSimulate <> m_Simulate Then m_DriverInterfaceParameterHasChanged = True
            If localOldReconnectTime <> m_ReconnectTime Then m_DriverInterfaceParameterHasChanged = True
            If localOldCreateCertificate <> m_CreateCertificate Then m_DriverInterfaceParameterHasChanged = True
            If localOldCertificateFilePath <> m_CertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldPrivateKeyFilePath <> m_PrivateKeyFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldPFXCertificateFilePath <> m_PFXCertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldPFXCertificatePassword <> m_PFXCertificatePassword Then m_DriverInterfaceParameterHasChanged = True
            If localOldServerCertificateFilePath <> m_ServerCertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldServerPFXCertificateFilePath <> m_ServerPFXCertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldServerPFXCertificatePassword <> m_ServerPFXCertificatePassword Then m_DriverInterfaceParameterHasChanged = True
            If localOldRetainMessages <> m_RetainMessages Then m_DriverInterfaceParameterHasChanged = True

            If localOldFailover_CreateCertificate <> m_Failover_CreateCertificate Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_CertificateFilePath <> m_Failover_CertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_PrivateKeyFilePath <> m_Failover_PrivateKeyFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_CreateCertificate <> m_Failover_CreateCertificate Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_PFXCertificateFilePath <> m_Failover_PFXCertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_PFXCertificatePassword <> m_Failover_PFXCertificatePassword Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_ServerCertificateFilePath <> m_Failover_ServerCertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_ServerPFXCertificateFilePath <> m_Failover_ServerPFXCertificateFilePath Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_ServerPFXCertificatePassword <> m_Failover_ServerPFXCertificatePassword Then m_DriverInterfaceParameterHasChanged = True
            If localOldIoTEndPoint <> m_IoTEndPoint Then m_DriverInterfaceParameterHasChanged = True
            If localOldEnableFailover <> m_EnableFailover Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_Port <> m_Failover_Port Then m_DriverInterfaceParameterHasChanged = True
            If localOldFailover_IoTEndPoint <> m_Failover_IoTEndPoint Then m_DriverInterfaceParameterHasChanged = True
            If localOldClientID <> m_ClientID Then m_DriverInterfaceParameterHasChanged = True
            ' Switching between first-in-first-out and last-in-first-out only needs the buffer
            ' file list to be rescanned and re-sorted, not a new connection.
            If localOldLastInFirstOut <> m_LastInFirstOut Then m_ResetStoreAndForward = True

            m_DriverInterfaceParameterHaveBeenSetOnce = True

            If m_SystemErrorAWSIoTGatewayConfig01 Then
                m_SystemErrorAWSIoTGatewayConfig01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "AWSIoTGatewayChannel: UpdateDriverInterfaceInfo: OK")
            End If

            ' A channel that was shut down resumes ticking as soon as it is reconfigured.
            If m_HasBeenShutdown Then
                m_HasBeenShutdown = False
                localTimer.Change(30, 30)
            End If

            ' Rewinding both attempt times and the mode means the next reconnect is attempted at
            ' once and on the primary settings.
            m_LastReconnectTime = Date.UtcNow.AddYears(-100)
            m_LastFailoverReconnectTime = m_LastReconnectTime
            m_LastFailoverMode = FailOverState.FirstConnect

        Catch ex As Exception

            ' On failure the change flag is still raised, so the next tick reconnects with
            ' whichever settings were assigned before the exception.
            m_DriverInterfaceParameterHasChanged = True
            If m_SystemErrorAWSIoTGatewayConfig01 = False Then
                m_SystemErrorAWSIoTGatewayConfig01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 001", 1, "AWSIoTGatewayChannel: UpdateDriverInterfaceInfo: Exception: " & ex.Message)
            End If

        End Try

    End Sub

    Private Sub IDriverChannel_UpdateDriverInterfaceInfo(ByVal DriverInterfaceInfo() As Object) Implements IDriverChannel.UpdateDriverInterfaceInfo
        UpdateDriverInterfaceInfo(DriverInterfaceInfo)
    End Sub

    ''' <summary>
    ''' Rebuilds PollingList from the tag configuration and raises m_TagsHaveChanged so the next
    ''' tick rebuilds the topic lookup and the subscriptions. Each element of DevicesForTagsValues
    ''' is itself an array: index 2 is the source type, index 3 the polling time and index 4 the
    ''' topic. If the channel had been shut down, the timer is restarted and, when configuration has
    ''' already been received, a reconnect is requested.
    ''' </summary>
    Friend Sub TagConfigChange(ByVal DevicesForTagsValues() As Object)

        Try

            If m_HasBeenShutdown Then
                m_HasBeenShutdown = False
                localTimer.Change(30, 30)

                'Sends the values to the channel
                If m_DriverInterfaceParameterHaveBeenSetOnce Then
                    m_DriverInterfaceParameterHasChanged = True
                End If

            End If

            Dim localTransactionFileInfo As New StringBuilder
            If OASLogs.m_LogTransactionsAWS Then localTransactionFileInfo.AppendLine("Driver Interface: " & m_Name & " TagConfigChange")

            Dim localStartTime As Date
            ' The bad-quality timestamp given to newly seen topics follows the global
            ' TimeStampIsUTC setting.
            If TimeStampIsUTC Then
                localStartTime = Date.UtcNow
            Else
                localStartTime = Date.Now
            End If


            ' PollingList is cleared and refilled inside its lock, so SetupTagDelegatesInGroup,
            ' which takes the same lock, never sees a half-built list.
            SyncLock PollingList
                PollingList.Clear()
                For TagLoopCounter As Integer = 0 To DevicesForTagsValues.GetLength(0) - 1
                    Dim DriverSpecificInfo() As Object = DevicesForTagsValues(TagLoopCounter)
                    Dim localDriver As String = DriverSpecificInfo(0)
                    ' Entries for any other source type are skipped.
                    If CStr(DriverSpecificInfo(2)) = ClassParameter.ParameterSourceType.AWSIoTGateway.ToString Then
                        Dim TopicName As String = DriverSpecificInfo(4)
                        Dim ThisTagsPollingTime As Double = DriverSpecificInfo(3)

                        Dim localLastPollingGroupTagsList As Dictionary(Of String, Object)

                        ' Tags are grouped first by polling time and then by topic, and several
                        ' tags on the same topic and rate share one list. Example: tags A and B on
                        ' topic "line/temp" at 1 s and tag C on the same topic at 5 s give two
                        ' polling groups, the first holding a two-item list and the second a
                        ' one-item list.
                        If PollingList.ContainsKey(ThisTagsPollingTime) Then
                            localLastPollingGroupTagsList = PollingList(ThisTagsPollingTime)
                        Else
                            localLastPollingGroupTagsList = New Dictionary(Of String, Object)
                            PollingList.Add(ThisTagsPollingTime, localLastPollingGroupTagsList)
                        End If

                        Dim localAddressGroup As List(Of Object)

                        If localLastPollingGroupTagsList.ContainsKey(TopicName) Then
                            localAddressGroup = localLastPollingGroupTagsList(TopicName)
                        Else
                            localAddressGroup = New List(Of Object)
                            localLastPollingGroupTagsList.Add(TopicName, localAddressGroup)
                        End If
                        ' Each tag entry becomes one runtime topic object; the remaining elements
                        ' of the entry are passed through as given.
                        Dim localMQTTTopic As New ClassDriverInterfaceMQTTRuntimeTopicUpdate_45(localDriver, DriverSpecificInfo(1), TopicName, DriverSpecificInfo(5), CBool(DriverSpecificInfo(6)), DriverSpecificInfo(7), DriverSpecificInfo(8), DriverSpecificInfo(9), DriverSpecificInfo(10), "")

                        localAddressGroup.Add(localMQTTTopic)

                        ' A new driver and topic combination starts at bad quality, so its tag
                        ' shows no value until the first message for it arrives.
                        If Not m_TagsAndAddressesThatHaveBeenAddedBefore.ContainsKey(localDriver & TopicName) Then
                            m_TagsAndAddressesThatHaveBeenAddedBefore.Add(localDriver & TopicName, TopicName)
                            localMQTTTopic.UpdateValue(Nothing, localStartTime, False)
                        End If

                    End If
                Next
            End SyncLock

            If OASLogs.m_LogTransactionsAWS Then
                If localTransactionFileInfo.Length > 0 Then
                    OASLogs.LogTransaction(localTransactionFileInfo.ToString)
                End If
            End If

            ' Raised only after the whole list is built, so the next tick rebuilds the lookup from
            ' the complete configuration.
            m_TagsHaveChanged = True

            If m_SystemErrorAWSIoTGatewayConfig02 Then
                m_SystemErrorAWSIoTGatewayConfig02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "AWSIoTGatewayChannel: TagConfigChange: OK")
            End If

        Catch ex As Exception

            If m_SystemErrorAWSIoTGatewayConfig02 = False Then
                m_SystemErrorAWSIoTGatewayConfig02 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 002", 2, "AWSIoTGatewayChannel: TagConfigChange: Exception: " & ex.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds m_AddressesAndDelegates, m_SimulationTags and m_LastTopicUpdateTime from
    ''' PollingList and then subscribes to every readable topic. It runs on the timer thread after a
    ''' configuration change or after a successful connect, because a successful Connect raises
    ''' m_TagsHaveChanged again. Errors are caught and logged per tag, per polling group and for the
    ''' whole method, so one bad entry does not stop the others.
    ''' </summary>
    Private Sub SetupTagDelegatesInGroup()
        '=====================================================================
        'Purpose:   Setup Tags In Driver and Prepare Driver to be Polled
        '
        '           The PollingRate and the Tags to read have changed so make the necessary
        '           changes to the Driver...
        '
        '           Remove the previous tags from the Driver and add the new tags if they
        '           exist and setup the new polling rate.
        '=====================================================================

        Dim LoopStep As Integer = 0
        Try
            LoopStep = 1

            Dim localTransactionFileInfo As New StringBuilder
            If OASLogs.m_LogTransactionsAWS Then localTransactionFileInfo.AppendLine("Driver Interface: " & m_Name & " SetupTagDelegatesInGroup")

            'Step 1
            LoopStep = 2
            LoopStep = 5

            Dim localRefDate As Date = Date.UtcNow

            LoopStep = 6
            Dim localTopicsThatNeedsSubscribe As New Dictionary(Of String, Object)

            ' In this method the locks are taken in the order PollingList, m_SimulationTags,
            ' m_LastTopicUpdateTime, m_AddressesAndDelegates. TimerRoutine takes m_SimulationTags
            ' or m_LastTopicUpdateTime before m_DataQueue, so code that holds more than one of
            ' these locks has to keep the same order.
            SyncLock PollingList
                SyncLock m_SimulationTags
                    SyncLock m_LastTopicUpdateTime
                        SyncLock m_AddressesAndDelegates
                            m_SimulationTags.Clear()
                            m_LastTopicUpdateTime.Clear()

                            'Step 3
                            LoopStep = 8

                            'Step 7
                            LoopStep = 9
                            m_AddressesAndDelegates.Clear()

                            'Step 8
                            LoopStep = 10

                            'Loops through the multiple polling rates Sub-Groups
                            For Each m_PollingTimerKeyValuePair As KeyValuePair(Of String, Object) In PollingList
                                Try
                                    'Step 9Step
                                    LoopStep = 11
                                    Dim PollingRateMs As Integer = m_PollingTimerKeyValuePair.Key * 1000

                                    'This is the Tags to be polledby this polling timer/rate
                                    Dim m_PollingRateSubGroup As Dictionary(Of String, Object) = m_PollingTimerKeyValuePair.Value

                                    Dim localDriverTagName As String
                                    Dim localAddressGroup As List(Of Object)

                                    'Step 10
                                    LoopStep = 12
                                    For Each m_DriverTagKeyValuePair As KeyValuePair(Of String, Object) In m_PollingRateSubGroup
                                        Try
                                            'Step 11
                                            LoopStep = 13
                                            localDriverTagName = m_DriverTagKeyValuePair.Key

                                            'Gets the array with address and delegates for a given tag
                                            localAddressGroup = m_DriverTagKeyValuePair.Value

                                            'Step 12
                                            LoopStep = 14

                                            ' Only the first object in a topic's list supplies the
                                            ' per-topic flags. When several tags share a topic,
                                            ' the first one decides whether the topic is read,
                                            ' subscribed and timed out.
                                            If m_Driver = DriverTypes.AWSIoTGateway Then
                                                Dim localMQTTTopic As ClassDriverInterfaceMQTTRuntimeTopicUpdate_45 = CType(localAddressGroup(0), ClassDriverInterfaceMQTTRuntimeTopicUpdate_45)
                                                Dim localReadOnly As Boolean = localMQTTTopic.m_ReadOnly
                                                Dim localWriteOnly As Boolean = localMQTTTopic.m_WriteOnly
                                                Dim localTopicTimeout As Double = localMQTTTopic.m_TopicTimeout
                                                Dim localIncludeTimeStamp As Boolean = localMQTTTopic.m_IncludeTimeStamp
                                                Dim localIncludeQuality As Boolean = localMQTTTopic.m_IncludeQuality

                                                ' Write-only topics are neither simulated,
                                                ' subscribed nor timed out. In simulation the topic
                                                ' is only added to m_SimulationTags and nothing is
                                                ' subscribed. Otherwise a positive timeout sets the
                                                ' first deadline to now plus the timeout, and each
                                                ' non-empty topic is collected once for
                                                ' subscription.
                                                If Not localWriteOnly Then
                                                    If m_Simulate Then
                                                        If Not m_SimulationTags.ContainsKey(localDriverTagName) Then m_SimulationTags.Add(localDriverTagName, 0)
                                                    Else
                                                        'Adds the Timeout if necessary
                                                        If localTopicTimeout > 0 Then
                                                            If Not m_LastTopicUpdateTime.ContainsKey(localDriverTagName) Then
                                                                m_LastTopicUpdateTime.Add(localDriverTagName, localRefDate.AddSeconds(localTopicTimeout))
                                                            End If
                                                        End If
                                                        If localDriverTagName <> "" Then
                                                            If Not localTopicsThatNeedsSubscribe.ContainsKey(localDriverTagName) Then
                                                                localTopicsThatNeedsSubscribe.Add(localDriverTagName, localDriverTagName)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                If OASLogs.m_LogTransactionsAWS Then localTransactionFileInfo.AppendLine(" AWSIoTGatewayItem added: Topic: " & localDriverTagName)

                                            End If

                                            'Step 20
                                            LoopStep = 25
                                            ' A topic already registered by another polling group
                                            ' is reported as a duplicate and not added again, so
                                            ' incoming values reach only the objects of the group
                                            ' that was seen first.
                                            If m_AddressesAndDelegates.ContainsKey(localDriverTagName) Then
                                                m_SystemErrorConfig06 = True
                                                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 006", 6, "The " & m_Driver.ToString & " Topic " & localDriverTagName & " is duplicated")
                                            Else
                                                ' Add the tag address if it wasn't added before
                                                'Step 22
                                                LoopStep = 27
                                                m_AddressesAndDelegates.Add(localDriverTagName, m_DriverTagKeyValuePair.Value)
                                                If m_SystemErrorConfig06 Then
                                                    m_SystemErrorConfig06 = False
                                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 006", 6, "The " & m_Driver.ToString & " Topic " & localDriverTagName & " was added")
                                                End If
                                            End If

                                            If m_SystemErrorConfig04 Then
                                                m_SystemErrorConfig04 = False
                                                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: OK")
                                            End If

                                        Catch ex As Exception
                                            If m_SystemErrorConfig04 = False Then
                                                m_SystemErrorConfig04 = True
                                                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: Step: " & LoopStep.ToString & " Exception: " & ex.Message)
                                            End If
                                        End Try

                                    Next
                                    ' Loops through all tags and addresses within this polling rate.

                                    'Step 28
                                    LoopStep = 28
                                    'Step 24
                                    LoopStep = 29
                                    If m_SystemErrorConfig05 Then
                                        m_SystemErrorConfig05 = False
                                        OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: OK")
                                    End If

                                Catch ex As Exception
                                    If m_SystemErrorConfig05 = False Then
                                        m_SystemErrorConfig05 = True
                                        OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: Step: " & LoopStep.ToString & " Exception: " & ex.Message)
                                    End If
                                End Try

                            Next
                            ' Loops through all polling rates sub-groups
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock

            ' Subscribing needs a connected client, so Connect is tried here when there is none.
            ' If the client still is not connected, nothing is subscribed; the reconnect path
            ' later calls Connect, which raises m_TagsHaveChanged and brings this method back.
            If localTopicsThatNeedsSubscribe.Count > 0 Then
                Dim localKeysAsStrings(localTopicsThatNeedsSubscribe.Count - 1) As String
                localTopicsThatNeedsSubscribe.Keys.CopyTo(localKeysAsStrings, 0)

                ' Each topic is subscribed separately at QoS 1 (at least once), so a message on a
                ' topic can be delivered more than once.
                Dim localQosLevel As Byte = MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE ' 0x01

                If m_client Is Nothing Then
                    Connect()
                Else
                    If Not m_client.IsConnected Then
                        Connect()
                    End If
                End If
                If Not m_client Is Nothing Then
                    If m_client.IsConnected Then
                        For Each Topic As String In localKeysAsStrings
                            m_client.Subscribe(
                                {Topic},
                                {localQosLevel}
                            )
                        Next
                    End If
                End If

                If OASLogs.m_LogTransactionsAWS Then
                    If localTransactionFileInfo.Length > 0 Then
                        OASLogs.LogTransaction(localTransactionFileInfo.ToString)
                    End If
                End If
            End If

            'Step 25
            LoopStep = 30
            If m_SystemErrorConfig03 Then
                m_SystemErrorConfig03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: OK")
            End If

        Catch ex As Exception
            If m_SystemErrorConfig03 = False Then
                m_SystemErrorConfig03 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: Step: " & LoopStep.ToString & " Exception: " & ex.Message)
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Only queues the value; it is published on a later timer tick. The lock pairs with the
    ''' copy-and-replace in TimerRoutine, so a value cannot be enqueued into a queue that has
    ''' already been copied and is about to be replaced.
    ''' </summary>
    Friend Sub WriteValue(ByVal DriverSpecificInfo As Object())
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
        End SyncLock
    End Sub
    Private Sub IDriverChannel_WriteValue(ByVal DriverSpecificInfo() As Object) Implements IDriverChannel.WriteValue
        WriteValue(DriverSpecificInfo)
    End Sub

    ''' <summary>
    ''' One tick of the channel, run every 30 ms. The order matters: reconnect and failover
    ''' decisions, then reconnect and rebuilding of subscriptions, then a snapshot of pending
    ''' writes, then store-and-forward replay or cleanup, then publishing of the snapshot, then
    ''' delivery of received values and the timeout scan, and finally bad-quality marking. Each step
    ''' sets TimerRoutineStep so a logged exception or a stuck thread can be traced to it.
    ''' </summary>
    Private Sub TimerRoutine(ByVal State As Object)
        'This routine is doing the following:
        'Handles reconnecting, including switching between the primary and failover settings.
        'Publishes the queued write values to the AWSIoTGateway, using the store-and-forward buffer when the client is not connected.
        'Sends buffered data from disk or memory once the client is connected again.
        'Passes the received topic values to the tags and sets timed out topics to bad quality.
        'Sets all tags to quality bad status when requested.


        If m_InTimerRoutine = False Then

            TimerRoutineStep = 2

            m_InTimerRoutine = True
            ' The counter wraps before it can overflow: once it exceeds 2147483645 it is reset to
            ' 0 and then incremented to 1.
            If TimerRoutineCount > 2147483645 Then
                TimerRoutineCount = 0
            End If
            TimerRoutineCount += 1

            ' In simulation each simulated topic receives the local time of day in milliseconds as
            ' its value; at 00:00:01.500 the value is 1500. The values go through m_DataQueue like
            ' real messages and are delivered later in this same tick.
            If m_Simulate Then
                Dim timeinfo As DateTime = Date.Now
                SyncLock m_SimulationTags
                    SyncLock m_DataQueue
                        For Each keyValue As KeyValuePair(Of String, Object) In m_SimulationTags
                            Dim localMiliSeconds As Double = CType(timeinfo.TimeOfDay.TotalMilliseconds, Double)
                            m_DataQueue.Enqueue(New ClassMQTTValue_45(keyValue.Key, localMiliSeconds, timeinfo, True))
                        Next
                    End SyncLock
                End SyncLock
            End If

            Dim localTransactionFileInfo As New StringBuilder

            Try

                ' Handles initial startup including after parameters have changed
                '=================================================================================================================
                '=================================================================================================================
                If m_NeedsReconnect Then

                    TimerRoutineStep = 3

                    ' A shut-down channel makes no reconnect decisions; m_NeedsReconnect stays set
                    ' until the channel is restarted.
                    If m_HasBeenShutdown = False Then

                        Dim localCurrentDateLocalTime As Date = Date.UtcNow

                        ' Forced failover retries only the failover settings, at most once per
                        ' m_CheckToReturnToOnlineRate seconds. If the previous attempt already
                        ' used the failover settings and a reconnect is needed again, that attempt
                        ' is reported as a forced failover failure before the retry.
                        If m_ForceFailover AndAlso m_EnableFailover Then
                            'Forces the Failover Only without affecting the dependent drivers 
                            If m_LastFailoverMode <> FailOverState.Failover OrElse
                                localCurrentDateLocalTime < m_LastFailoverReconnectTime OrElse
                                    localCurrentDateLocalTime > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then

                                'Try to reconnect to which ever settings is used.
                                If m_LastFailoverMode = FailOverState.Failover Then
                                    ForcedFailoverLog.LogForcedFailoverFailure("AWSIoTGateway", m_Name, "not connected to the failover endpoint")
                                End If
                                m_UseFailoverSettings = True
                                m_DriverInterfaceParameterHasChanged = True
                                m_LastFailoverReconnectTime = localCurrentDateLocalTime
                                m_LastFailoverMode = FailOverState.Failover

                            End If
                        Else
                            ' Without a force, attempts alternate between the two endpoints.
                            ' Example with a rate of 60 s: the primary fails at t = 0 while the
                            ' last failover attempt lies a century back, so the next tick switches
                            ' to failover; if that fails too, the Failover case waits until more
                            ' than 60 s after the primary attempt, then the Primary case waits
                            ' until 60 s after the failover attempt. Each endpoint is retried
                            ' about once a minute. The "earlier than the last attempt" test lets a
                            ' clock set backwards trigger a retry instead of stalling it.
                            Select Case m_LastFailoverMode
                                Case FailOverState.FirstConnect
                                    'The Driver will always start with the primary settings
                                    m_UseFailoverSettings = False
                                    m_DriverInterfaceParameterHasChanged = True
                                    m_LastReconnectTime = localCurrentDateLocalTime
                                    m_LastFailoverMode = FailOverState.Primary

                                Case FailOverState.Primary
                                    ' With failover disabled or blocked by ForcePrimary, the
                                    ' primary settings are retried on their own window instead.
                                    If FailoverAllowed Then
                                        'Checks for valid times to go retry the failover 
                                        If localCurrentDateLocalTime < m_LastFailoverReconnectTime Or
                                        localCurrentDateLocalTime > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                            'Tries to reconnect to the failover settinggs
                                            m_UseFailoverSettings = True
                                            m_DriverInterfaceParameterHasChanged = True
                                            m_LastFailoverReconnectTime = localCurrentDateLocalTime
                                            m_LastFailoverMode = FailOverState.Failover
                                        End If
                                    Else
                                        'Checks for valid times to go retry the Primary 
                                        If localCurrentDateLocalTime < m_LastReconnectTime Or
                                        localCurrentDateLocalTime > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                            'Try to reconnect to the Primary settings
                                            m_UseFailoverSettings = False
                                            m_DriverInterfaceParameterHasChanged = True
                                            m_LastReconnectTime = localCurrentDateLocalTime
                                            m_LastFailoverMode = FailOverState.Primary
                                        End If
                                    End If

                                Case FailOverState.Failover
                                    'Checks for valid times to go retry the primary setting 
                                    If localCurrentDateLocalTime < m_LastReconnectTime Or
                                    localCurrentDateLocalTime > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then

                                        'Tries to reconnect to the Primary settings
                                        m_UseFailoverSettings = False
                                        m_DriverInterfaceParameterHasChanged = True
                                        m_LastReconnectTime = localCurrentDateLocalTime
                                        m_LastFailoverMode = FailOverState.Primary
                                    End If

                            End Select
                        End If
                    End If
                End If

                'Checks if any parameters have changed
                If m_DriverInterfaceParameterHasChanged Then
                    TimerRoutineStep = 4

                    ' When the mode's numeric value is 0 the channel is put on the primary
                    ' settings before connecting, and an active ForceFailover then overrides that,
                    ' so a parameter change honours the force immediately.
                    If CInt(m_LastFailoverMode) = 0 Then
                        m_UseFailoverSettings = False
                        m_LastReconnectTime = Date.UtcNow
                        m_LastFailoverMode = FailOverState.Primary
                    End If
                    If m_ForceFailover AndAlso m_EnableFailover AndAlso m_UseFailoverSettings = False Then
                        m_UseFailoverSettings = True
                        m_LastFailoverReconnectTime = Date.UtcNow
                        m_LastFailoverMode = FailOverState.Failover
                    End If

                    If OASLogs.m_LogTransactionsAWS Then localTransactionFileInfo.AppendLine("Driver Interface: " & m_Name & " Parameters have changed")

                    ' Both flags are cleared before reconnecting, so a failure inside Connect,
                    ' which raises m_NeedsReconnect again, is handled on a later tick rather than
                    ' lost. Disconnect drops a connected client before Connect creates its
                    ' replacement.
                    m_NeedsReconnect = False
                    m_DriverInterfaceParameterHasChanged = False

                    TimerRoutineStep = 5

                    Disconnect()

                    TimerRoutineStep = 6

                    Connect()

                    TimerRoutineStep = 7

                    ' A new connection has no subscriptions, so the tag setup runs after every
                    ' reconnect.
                    m_TagsHaveChanged = True
                End If

                If m_TagsHaveChanged Then

                    TimerRoutineStep = 8
                    m_TagsHaveChanged = False
                    SetupTagDelegatesInGroup()
                End If
                TimerRoutineStep = 9


                ' Processes Tags to be written
                '=================================================================================================================
                '=================================================================================================================

                ' copy all items from the concurrent queue to a normal array

                Dim localTagValuesToWrite() As Object = {}

                ' Pending writes are copied out and the queue replaced in one locked step; values
                ' written after this point wait for the next tick.
                SyncLock m_WriteValuesQueue
                    If m_WriteValuesQueue.Count > 0 Then
                        TimerRoutineStep = 10

                        'Copy all the items from the concurrent queue to an array
                        ReDim localTagValuesToWrite(m_WriteValuesQueue.Count - 1)
                        m_WriteValuesQueue.CopyTo(localTagValuesToWrite, 0)
                        'Clears the Concurrent Queue
                        m_WriteValuesQueue = New Concurrent.ConcurrentQueue(Of Object)
                    End If
                End SyncLock


                'Processes Store and Forward buffered Data
                'Reads from the StoreAndForward Folder first
                If m_EnableStoreAndForward Then

                    ' Store-and-forward replay runs before this tick's writes are published, so
                    ' older data reaches the broker first.
                    TimerRoutineStep = 11
                    If m_checkForBufferFiles Then

                        TimerRoutineStep = 12

                        ' The buffer directory is rescanned when no file is listed or when the
                        ' replay order has changed. Finding none ends the disk phase and lets
                        ' memory replay and direct publishing resume.
                        If BufferredFileNames.Count < 1 Or m_ResetStoreAndForward Then

                            TimerRoutineStep = 13
                            GetAllBufferedFileNames(m_Name)

                            If BufferredFileNames.Count < 1 Then
                                m_checkForBufferFiles = False
                            End If
                        End If

                        ' Sends Disk-Buffered Files in a timed loop
                        '=========================================
                        ' If we have buffered files, send data from them
                        TimerRoutineStep = 14
                        ' Replay needs a connected client. Before the first Connect a client is
                        ' created here; after that a missing client only requests a reconnect.
                        If BufferredFileNames.Count > 0 Then
                            TimerRoutineStep = 15

                            If m_client Is Nothing Then
                                TimerRoutineStep = 16
                                If Not m_ConnectedCalledAtLeastOnce Then
                                    TimerRoutineStep = 17
                                    Connect()
                                Else
                                    m_NeedsReconnect = True
                                End If
                            End If
                            If Not m_client Is Nothing Then
                                If m_client.IsConnected Then

                                    ' to prevent bogging this thread down too much, we won't let it run for more than 1 minute
                                    ' in each timer cycle
                                    Dim localStartedAt As Date = Date.UtcNow

                                    TimerRoutineStep = 18
                                    ' Files are sent one at a time from the head of the list. A
                                    ' file is deleted and removed from the list only after every
                                    ' item in it was published; if a publish fails, the loop ends
                                    ' and the file stays at the head, so the next attempt starts
                                    ' again from its first item. A listed file that no longer
                                    ' exists, or that cannot be read or deserialized, is dropped
                                    ' without being sent.
                                    Do While BufferredFileNames.Count > 0

                                        TimerRoutineStep = 19

                                        ' get the first buffer file
                                        Dim localBufferFileName As String = BufferredFileNames(0)
                                        Dim sendingData As Boolean = False
                                        Try

                                            ' must check whether the file exists before we read it
                                            If IO.File.Exists(localBufferFileName) Then
                                                TimerRoutineStep = 20

                                                Try

                                                    ' get serialized data from the file
                                                    ' try to deserialize it
                                                    Dim localHoldingZone() As Object = ClassByteConvert.FromByte(IO.File.ReadAllBytes(localBufferFileName))
                                                    Dim localHoldingValue() As Object
                                                    Dim succeededWithData As Boolean = False
                                                    Dim hasErrored As Boolean = False
                                                    ' Each item uses the same publish layout as direct
                                                    ' writes: the value on the topic, then the quality
                                                    ' on topic/Quality and the timestamp on
                                                    ' topic/Timestamp when the item asks for them.
                                                    ' Example: topic "line/temp" with both flags set
                                                    ' produces three publishes, to "line/temp",
                                                    ' "line/temp/Quality" and "line/temp/Timestamp".
                                                    For Each localHoldingValue In localHoldingZone
                                                        Try
                                                            Dim localTopic As String = localHoldingValue(2)
                                                            Dim localQos As ClassParameterMQTTTag.QoSTypes = ClassParameterMQTTTag.QoSTypes.AtLeastOnce
                                                            Dim localIncludeTimeStamp As Boolean = localHoldingValue(4)
                                                            Dim localIncludeQuality As Boolean = localHoldingValue(5)
                                                            Dim localValue As Object = localHoldingValue(6)
                                                            Dim localTimeStamp As Date = localHoldingValue(7)
                                                            Dim localQuality As Boolean = localHoldingValue(8)
                                                            TimerRoutineStep = 21
                                                            ' hasErrored stops the rest of the file once one
                                                            ' item fails, and the Exit Do leaves the whole file
                                                            ' loop before the delete, so the file is kept.
                                                            If (m_client IsNot Nothing AndAlso m_client.IsConnected) And Not hasErrored Then
                                                                TimerRoutineStep = 22
                                                                ' With retain on, the QoS 1 overload carries the
                                                                ' retain flag; otherwise the library's
                                                                ' topic-and-payload overload is used.
                                                                If m_RetainMessages Then
                                                                    m_client.Publish(localTopic, Encoding.UTF8.GetBytes(localValue.ToString), localQos, m_RetainMessages)
                                                                Else
                                                                    m_client.Publish(localTopic, Encoding.UTF8.GetBytes(localValue.ToString))
                                                                End If
                                                                If localIncludeQuality Then
                                                                    TimerRoutineStep = 23
                                                                    If m_RetainMessages Then
                                                                        m_client.Publish(localTopic & "/Quality", Encoding.UTF8.GetBytes(localQuality.ToString), localQos, m_RetainMessages)
                                                                    Else
                                                                        m_client.Publish(localTopic & "/Quality", Encoding.UTF8.GetBytes(localQuality.ToString))
                                                                    End If
                                                                End If
                                                                If localIncludeTimeStamp Then
                                                                    TimerRoutineStep = 24
                                                                    If m_RetainMessages Then
                                                                        m_client.Publish(localTopic & "/Timestamp", Encoding.UTF8.GetBytes(localTimeStamp.ToString), localQos, m_RetainMessages)
                                                                    Else
                                                                        m_client.Publish(localTopic & "/Timestamp", Encoding.UTF8.GetBytes(localTimeStamp.ToString))
                                                                    End If
                                                                End If

                                                                If OASLogs.m_LogTransactionsAWS Then localTransactionFileInfo.AppendLine("Driver Interface: " & m_Name & " Write to AWSIoTGateway Topic: " & localTopic)
                                                                If m_SystemErrorItem02List.ContainsKey(localHoldingValue(2)) = True Then
                                                                    m_SystemErrorItem02List.Remove(localHoldingValue(2))
                                                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Publishing Topic " & localHoldingValue(2), 1, "Success Publishing Topic " & localHoldingValue(2))
                                                                End If

                                                                TimerRoutineStep = 25
                                                                succeededWithData = True
                                                            Else
                                                                TimerRoutineStep = 26
                                                                'Marked as errored so that more data is not sent.
                                                                hasErrored = True
                                                                If m_SystemErrorItem02List.ContainsKey(localHoldingValue(2)) = False Then
                                                                    m_SystemErrorItem02List.Add(localHoldingValue(2), CType(localHoldingValue(2), String))
                                                                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Publishing Topic " & localHoldingValue(2), 1, "Error Publishing Topic " & localHoldingValue(2) & ", Client is Not Conencted")
                                                                End If
                                                                Exit Do
                                                            End If
                                                        Catch ex As Exception
                                                            'Marked as errored so that more data is not sent.
                                                            TimerRoutineStep = 27
                                                            hasErrored = True
                                                            If m_SystemErrorItem02List.ContainsKey(localHoldingValue(2)) = False Then
                                                                m_SystemErrorItem02List.Add(localHoldingValue(2), CType(localHoldingValue(2), String))
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Publishing Topic " & localHoldingValue(2), 1, "Error Publishing Topic " & localHoldingValue(2))
                                                            End If
                                                            Exit Do
                                                        End Try
                                                        If succeededWithData = False Then
                                                            sendingData = True
                                                        End If
                                                    Next
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        Catch ex As Exception
                                            TimerRoutineStep = 28
                                        End Try
                                        If sendingData = True Then
                                            Exit Do
                                        End If
                                        ' try to delete the file after we've tried to deserialize it
                                        TimerRoutineStep = 29
                                        Try
                                            IO.File.Delete(localBufferFileName)
                                        Catch ex As Exception
                                        End Try


                                        ' remove from the list of buffered files
                                        BufferredFileNames.RemoveAt(0)

                                        ' if we've been trying to dump buffer for more than a minute, switch to writing buffer
                                        ' this is to prevent one full cycle from taking too long and preventing other processing
                                        ' from happening
                                        Dim localTimespan As TimeSpan = Date.UtcNow.Subtract(localStartedAt)
                                        ' The negative bound also ends the loop if the clock is
                                        ' set back by more than 60 s; the remaining files continue
                                        ' on the next tick.
                                        If (localTimespan.TotalSeconds > 60) Or (localTimespan.TotalSeconds < -60) Then
                                            Exit Do
                                        End If

                                    Loop

                                End If
                            End If
                        End If

                        TimerRoutineStep = 30
                        ' Once the listed files are used up, the directory is scanned again, which
                        ' also picks up files written since the last scan; an empty result ends
                        ' the disk phase.
                        If BufferredFileNames.Count < 1 Then

                            TimerRoutineStep = 31
                            GetAllBufferedFileNames(m_Name)

                            If BufferredFileNames.Count < 1 Then
                                m_checkForBufferFiles = False
                            End If
                        End If

                    End If

                    TimerRoutineStep = 31

                    ' The memory queue is replayed only once no buffer files are waiting, keeping
                    ' the oldest data first. When the queue is empty, the Else branch below resets
                    ' m_LastWriteToBufferTime, which restarts the 60 s wait before a buffer file
                    ' is written.
                    If m_StoreAndForwardQueue.Count > 0 Then
                        TimerRoutineStep = 32
                        If Not m_checkForBufferFiles Then
                            ' if we did not write buffer to disk (for storage and/or if send-fail), then send them from our in-memory buffer
                            ' this will only run once, if we have m_checkForBufferFiles being cleared

                            TimerRoutineStep = 33
                            ' Same client rule as for disk replay: connect inline only before the
                            ' first Connect, otherwise request a reconnect.
                            If m_client Is Nothing Then
                                TimerRoutineStep = 34
                                If Not m_ConnectedCalledAtLeastOnce Then
                                    TimerRoutineStep = 35
                                    Connect()
                                Else
                                    m_NeedsReconnect = True
                                End If
                            End If
                            If Not m_client Is Nothing Then
                                If m_client.IsConnected Then
                                    ' send data from our in-memory queue
                                    TimerRoutineStep = 36
                                    ' Progress is kept per item here, unlike disk replay, which
                                    ' keeps it per file. The loop runs until the queue is empty or
                                    ' a publish fails, with no time limit.
                                    Do While m_StoreAndForwardQueue.Count > 0

                                        TimerRoutineStep = 37
                                        ' we don't dequeue until we've determined the send succeeded
                                        Dim localHoldingArray() As Object
                                        SyncLock m_StoreAndForwardQueue
                                            Dim tempObject As Object = Nothing
                                            m_StoreAndForwardQueue.TryPeek(tempObject)
                                            localHoldingArray = tempObject
                                        End SyncLock

                                        Dim sendingData As Boolean = False

                                        Try
                                            Dim localTopic As String = localHoldingArray(2)
                                            Dim localQos As ClassParameterMQTTTag.QoSTypes = ClassParameterMQTTTag.QoSTypes.AtLeastOnce
                                            Dim localIncludeTimeStamp As Boolean = CType(localHoldingArray(4), Boolean)
                                            Dim localIncludeQuality As Boolean = CType(localHoldingArray(5), Boolean)
                                            Dim localValue As Object = CType(localHoldingArray(6), Object)
                                            Dim localTimeStamp As Date = CType(localHoldingArray(7), Date)
                                            Dim localQuality As Boolean = localHoldingArray(8)
                                            TimerRoutineStep = 38
                                            If m_client.IsConnected Then
                                                TimerRoutineStep = 39
                                                If m_RetainMessages Then
                                                    m_client.Publish(localTopic, Encoding.UTF8.GetBytes(localValue.ToString), localQos, m_RetainMessages)
                                                Else
                                                    m_client.Publish(localTopic, Encoding.UTF8.GetBytes(localValue.ToString))
                                                End If
                                                If localIncludeQuality = True Then
                                                    TimerRoutineStep = 40
                                                    If m_RetainMessages Then
                                                        m_client.Publish(localTopic & "/Quality", Encoding.UTF8.GetBytes(localQuality.ToString), localQos, m_RetainMessages)
                                                    Else
                                                        m_client.Publish(localTopic & "/Quality", Encoding.UTF8.GetBytes(localQuality.ToString))
                                                    End If
                                                End If
                                                If localIncludeTimeStamp Then
                                                    TimerRoutineStep = 41
                                                    If m_RetainMessages Then
                                                        m_client.Publish(localTopic & "/Timestamp", Encoding.UTF8.GetBytes(localTimeStamp.ToString), localQos, m_RetainMessages)
                                                    Else
                                                        m_client.Publish(localTopic & "/Timestamp", Encoding.UTF8.GetBytes(localTimeStamp.ToString))
                                                    End If
                                                End If

                                                If OASLogs.m_LogTransactionsAWS Then localTransactionFileInfo.AppendLine("Driver Interface: " & m_Name & " Write to AWSIoTGateway Topic: " & localTopic)
                                                If m_SystemErrorItem02List.ContainsKey(localHoldingArray(2)) = True Then
                                                    m_SystemErrorItem02List.Remove(localHoldingArray(2))
                                                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Publishing Topic " & localHoldingArray(2), 1, "Success Publishing Topic " & localHoldingArray(2))
                                                End If

                                                TimerRoutineStep = 42
                                                sendingData = True
                                            Else
                                                TimerRoutineStep = 43
                                                If m_SystemErrorItem02List.ContainsKey(localHoldingArray(2)) = False Then
                                                    m_SystemErrorItem02List.Add(localHoldingArray(2), CType(localHoldingArray(2), String))
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Publishing Topic " & localHoldingArray(2), 1, "Error Publishing Topic " & localHoldingArray(2) & ", Client is Not Conencted")
                                                End If
                                            End If

                                        Catch ex As Exception
                                            TimerRoutineStep = 44
                                            If m_SystemErrorItem02List.ContainsKey(localHoldingArray(2)) = False Then
                                                m_SystemErrorItem02List.Add(localHoldingArray(2), CType(localHoldingArray(2), String))
                                                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Publishing Topic " & localHoldingArray(2), 1, "Error Publishing Topic " & localHoldingArray(2))
                                            End If
                                        End Try

                                        ' if we failed to send, we try again later. Means we had a connection error; exit this loop
                                        If Not sendingData Then
                                            Exit Do
                                        End If

                                        ' otherwise, we send the next item in the list
                                        TimerRoutineStep = 45
                                        SyncLock m_StoreAndForwardQueue
                                            Dim tempObject As Object = Nothing
                                            m_StoreAndForwardQueue.TryDequeue(tempObject)
                                        End SyncLock

                                    Loop

                                End If
                            End If
                        End If

                        ' Write store-and-forward data
                        TimerRoutineStep = 46
                        ' When disk buffering is enabled and a buffer path is set, items that have
                        ' waited in memory for more than 60 s are moved into a new buffer file.
                        ' Example: a publish fails at t = 0 and the connection stays down; the
                        ' first tick after t = 60 drains the whole queue into one file and raises
                        ' m_checkForBufferFiles, so later writes go in behind that file.
                        If OASStoreAndForward.StoreDataLogBufferToDisk Then
                            If m_StoreAndForwardQueue.Count > 0 Then

                                TimerRoutineStep = 47

                                If OASStoreAndForward.StoreDataLogBufferPathToUse <> "" Then
                                    Dim localTimespan As TimeSpan = Date.UtcNow.Subtract(m_LastWriteToBufferTime)
                                    If (localTimespan.TotalSeconds > 60) Or (localTimespan.TotalSeconds < -60) Then
                                        ' The name is the fixed prefix, the channel name and the
                                        ' UTC time as 14 digits. The digits sort in time order, so
                                        ' sorting by name in GetAllBufferedFileNames gives oldest
                                        ' first, and the name matches the search mask used there.
                                        ' With the 60 s gate a channel writes at most one file per
                                        ' minute.
                                        Dim localBufferFileName As String = "AWSIoT_" & m_Name & "_AWSIoT" & Date.UtcNow.ToString("yyyyMMddHHmmss") & ".awb"


                                        Dim localNewSendDataTagDynamic As New List(Of Object)
                                        SyncLock m_StoreAndForwardQueue
                                            Try
                                                ' m_checkForBufferFiles is raised before the items
                                                ' leave the queue, so new writes are diverted in
                                                ' behind the file rather than sent ahead of it.
                                                m_checkForBufferFiles = True
                                                Do While m_StoreAndForwardQueue.Count > 0
                                                    Dim localHoldingArray() As Object = Nothing
                                                    Dim localData As Object = Nothing
                                                    m_StoreAndForwardQueue.TryDequeue(localData)
                                                    localHoldingArray = CType(localData, Object())
                                                    localNewSendDataTagDynamic.Add(localHoldingArray)
                                                Loop
                                            Catch ex As Exception
                                            End Try
                                        End SyncLock
                                        If localNewSendDataTagDynamic.Count > 0 Then

                                            TimerRoutineStep = 48

                                            Try
                                            ' remove the file name, so we get just the path
                                            ' make sure we first remove any filename
                                            If OASStoreAndForward.StoreDataLogBufferPathToUse.Contains(IO.Path.DirectorySeparatorChar) Then
                                                ' find index of the last slash
                                                Dim localIndexOfLastDirectorySeparatorChar As Integer = OASStoreAndForward.StoreDataLogBufferPathToUse.LastIndexOf(IO.Path.DirectorySeparatorChar)
                                                ' The directory part, up to and including the last
                                                ' separator, is created if it is missing; the file
                                                ' itself is written to the configured path string
                                                ' followed by the file name.
                                                Dim localPath As String = OASStoreAndForward.StoreDataLogBufferPathToUse.Substring(0, localIndexOfLastDirectorySeparatorChar + 1)
                                                ' make sure path exists
                                                Dim localDirectoryInfo As New IO.DirectoryInfo(localPath)
                                                If localDirectoryInfo.Exists = False Then
                                                    localDirectoryInfo.Create()
                                                End If

                                            End If
                                            ' If this write throws, the items already taken out of
                                            ' the queue are put back in order, and the outer handler
                                            ' ends this cycle.
                                            IO.File.WriteAllBytes(OASStoreAndForward.StoreDataLogBufferPathToUse & localBufferFileName, ClassByteConvert.ToByte(localNewSendDataTagDynamic.ToArray))
                                            Catch
                                                SyncLock m_StoreAndForwardQueue
                                                    For Each localRestoredItem As Object In localNewSendDataTagDynamic
                                                        m_StoreAndForwardQueue.Enqueue(localRestoredItem)
                                                    Next
                                                End SyncLock
                                                Throw
                                            End Try

                                            ' A new file re-enables the directory scan. In
                                            ' last-in-first-out order the file goes to the head of
                                            ' the list at once; otherwise the rescan finds it
                                            ' after the older files have been sent.
                                            m_CheckBufferedState = True

                                            If m_LastInFirstOut Then
                                                BufferredFileNames.Insert(0, (OASStoreAndForward.StoreDataLogBufferPathToUse & localBufferFileName))
                                            End If
                                        End If

                                        m_LastWriteToBufferTime = Date.UtcNow

                                    End If
                                End If


                            End If


                        End If

                    Else
                        ' we have no problems and store-and-forward is enabled
                        m_LastWriteToBufferTime = Date.UtcNow
                    End If


                ElseIf m_DriverInterfaceParameterHaveBeenSetOnce Then
                    ' Store and forward is disabled, so we remove all check out left-over buffer
                    ' We also clear the in-memory queue if not already empty, since we do not want to send stale
                    ' buffer values when S&F is re-enabled
                    If (BufferredFileNames.Count <= 0) AndAlso (m_checkForBufferFiles = True) Then
                        ' With store-and-forward off, the directory is scanned for this channel's
                        ' leftover buffer files; finding none stops further scans.
                        TimerRoutineStep = 49
                        GetAllBufferedFileNames(m_Name)
                        If (BufferredFileNames.Count < 1) Then
                            m_checkForBufferFiles = False
                        End If
                    End If

                    ' Leftover buffer files are deleted rather than sent, and the directory is
                    ' scanned again to confirm nothing of this channel remains.
                    If BufferredFileNames.Count > 0 Then
                        TimerRoutineStep = 50
                        m_checkForBufferFiles = True
                        For Each localBufferFileName As String In BufferredFileNames
                            Try
                                IO.File.Delete(localBufferFileName)
                            Catch ex As Exception
                            End Try
                        Next
                        BufferredFileNames.Clear()

                        If BufferredFileNames.Count < 1 Then
                            TimerRoutineStep = 51
                            GetAllBufferedFileNames(m_Name)
                            If BufferredFileNames.Count < 1 Then
                                m_checkForBufferFiles = False
                            End If
                        End If
                    End If
                    If m_StoreAndForwardQueue.Count > 0 Then
                        TimerRoutineStep = 52
                        SyncLock m_StoreAndForwardQueue
                            ' The memory queue is dropped by replacing it with a new, empty queue.
                            m_StoreAndForwardQueue = New Concurrent.ConcurrentQueue(Of Object)
                        End SyncLock
                    End If

                End If

                TimerRoutineStep = 53


                ' Sends to the Gateway Values that are queued up in the local m_WriteValuesQueue variable
                '=================================================================================================================
                '=================================================================================================================

                If localTagValuesToWrite.GetLength(0) > 0 Then
                    ' Publishes this tick's writes. With no client, one is created here only
                    ' before the first Connect; afterwards a reconnect is requested and the values
                    ' fall through to the failed list.
                    TimerRoutineStep = 54

                    If m_client Is Nothing Then
                        TimerRoutineStep = 55
                        If Not m_ConnectedCalledAtLeastOnce Then
                            TimerRoutineStep = 56
                            Connect()
                        Else
                            m_NeedsReconnect = True
                        End If
                    End If

                    If m_Driver = DriverTypes.AWSIoTGateway Then

                        ' Without the license, the snapshot taken above is neither published nor
                        ' buffered, so its values are discarded.
                        If OASLicense.AWSIoTGateway_License Then


                            Dim localFailedTransactions As New List(Of Object)

                            For Each localHoldingArray() As Object In localTagValuesToWrite

                                Dim sendingData As Boolean = False

                                TimerRoutineStep = 57

                                ' if we have buffered files, we put data there instead of sending directly
                                ' this is to prevent out-of-order data being sent to the server
                                ' we write to disk so that we are compatible with other services that use the same buffer location
                                If (m_checkForBufferFiles = False) And (m_StoreAndForwardQueue.Count <= 0) And (sendingData = False) Then
                                    ' The condition is tested per value, but nothing in this loop
                                    ' changes the memory queue or m_checkForBufferFiles, so either
                                    ' the whole snapshot is tried directly or all of it goes to
                                    ' the failed list.
                                    Try
                                        TimerRoutineStep = 58

                                        Dim localTopic As String = localHoldingArray(2)
                                        Dim localQos As ClassParameterMQTTTag.QoSTypes = ClassParameterMQTTTag.QoSTypes.AtLeastOnce
                                        Dim localIncludeTimeStamp As Boolean = CType(localHoldingArray(4), Boolean)
                                        Dim localIncludeQuality As Boolean = CType(localHoldingArray(5), Boolean)
                                        Dim localValue As Object = CType(localHoldingArray(6), Object)
                                        Dim localTimeStamp As Date = CType(localHoldingArray(7), Date)
                                        Dim localQuality As Boolean = localHoldingArray(8)

                                        ' A missing or disconnected client marks the value for
                                        ' buffering instead of throwing, and any publish exception
                                        ' does the same. A value whose topic publish succeeded but
                                        ' whose quality or timestamp publish throws is still
                                        ' buffered whole, so its value topic is sent again on
                                        ' replay.
                                        If (m_client IsNot Nothing AndAlso m_client.IsConnected) Then
                                            TimerRoutineStep = 59
                                            If m_RetainMessages Then
                                                m_client.Publish(localTopic, Encoding.UTF8.GetBytes(localValue.ToString), localQos, m_RetainMessages)
                                            Else
                                                m_client.Publish(localTopic, Encoding.UTF8.GetBytes(localValue.ToString))
                                            End If

                                            If localIncludeQuality Then
                                                TimerRoutineStep = 60
                                                If m_RetainMessages Then
                                                    m_client.Publish(localTopic & "/Quality", Encoding.UTF8.GetBytes(localQuality.ToString), localQos, m_RetainMessages)
                                                Else
                                                    m_client.Publish(localTopic & "/Quality", Encoding.UTF8.GetBytes(localQuality.ToString))
                                                End If
                                            End If
                                            If localIncludeTimeStamp Then
                                                TimerRoutineStep = 61
                                                If m_RetainMessages Then
                                                    m_client.Publish(localTopic & "/Timestamp", Encoding.UTF8.GetBytes(localTimeStamp.ToString), localQos, m_RetainMessages)
                                                Else
                                                    m_client.Publish(localTopic & "/Timestamp", Encoding.UTF8.GetBytes(localTimeStamp.ToString))
                                                End If
                                            End If

                                            If OASLogs.m_LogTransactionsAWS Then localTransactionFileInfo.AppendLine("Driver Interface: " & m_Name & " Write to AWSIoTGateway Topic: " & localTopic)
                                            If m_SystemErrorItem02List.ContainsKey(localHoldingArray(2)) = True Then
                                                m_SystemErrorItem02List.Remove(localHoldingArray(2))
                                                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Publishing Topic " & localHoldingArray(2), 1, "Success Publishing Topic " & localHoldingArray(2))
                                            End If
                                        Else
                                            TimerRoutineStep = 62
                                            'Marks the data to be stored.
                                            sendingData = True
                                            If m_SystemErrorItem02List.ContainsKey(localHoldingArray(2)) = False Then
                                                m_SystemErrorItem02List.Add(localHoldingArray(2), CType(localHoldingArray(2), String))
                                                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Publishing Topic " & localHoldingArray(2), 1, "Error Publishing Topic " & localHoldingArray(2) & ", Client is Not Conencted")
                                            End If
                                        End If

                                    Catch ex As Exception
                                        'Marks the data to be stored.
                                        TimerRoutineStep = 63
                                        sendingData = True
                                        If m_SystemErrorItem02List.ContainsKey(localHoldingArray(2)) = False Then
                                            m_SystemErrorItem02List.Add(localHoldingArray(2), CType(localHoldingArray(2), String))
                                            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Publishing Topic " & localHoldingArray(2), 1, "Error Publishing Topic " & localHoldingArray(2))
                                        End If
                                    End Try

                                Else
                                    sendingData = True
                                End If

                                ' Failed values keep their original order in
                                ' localFailedTransactions.
                                If sendingData Then
                                    localFailedTransactions.Add(localHoldingArray)
                                End If
                            Next

                            ' if we failed to send at least 1 item, we try to dump them into the store-and-forward buffer 
                            ' (either to disk or our memory buffer)
                            If m_EnableStoreAndForward AndAlso localFailedTransactions.Count > 0 Then

                                ' Failed values join the memory queue only when store-and-forward
                                ' is on; otherwise they are discarded after being logged.
                                TimerRoutineStep = 64
                                'Enqueues and log them later if needed
                                SyncLock m_StoreAndForwardQueue
                                    For Each localHoldingArray As Object() In localFailedTransactions
                                        m_StoreAndForwardQueue.Enqueue(localHoldingArray)
                                    Next
                                End SyncLock

                            End If

                            If m_SystemErrorAWSIoTGatewayLicense01 Then
                                m_SystemErrorAWSIoTGatewayLicense01 = False
                                OASLogs.LogSystemError(0, False, "AWSIoTGateway", m_Name, "License - 001", 1, "AWSIoTGateway Licensed")
                            End If
                        Else
                            If m_SystemErrorAWSIoTGatewayLicense01 = False Then
                                m_SystemErrorAWSIoTGatewayLicense01 = True
                                OASLogs.LogSystemErrorWithStack(0, True, "AWSIoTGateway", m_Name, "License - 001", 1, "AWSIoTGateway Not Licensed")
                            End If
                        End If
                    End If

                End If


                'Processes the values received from the AWSIoTGateway and passes them to the tags.

                TimerRoutineStep = 65

                'Step 14
                If m_Driver = DriverTypes.AWSIoTGateway Then

                    ' Received values are copied out and the queue replaced in one locked step,
                    ' like pending writes. The copy is taken even when the license is missing, so
                    ' unlicensed values are dropped.
                    Dim localDataRequestArray() As Object = {}

                    'Step 15
                    SyncLock m_DataQueue
                        If m_DataQueue.Count > 0 Then

                            'Step 16
                            'Copy all the items from the concurrent queue to an array
                            ReDim localDataRequestArray(m_DataQueue.Count - 1)
                            m_DataQueue.CopyTo(localDataRequestArray, 0)

                            'Clears the Concurrent Queue
                            m_DataQueue = New Concurrent.ConcurrentQueue(Of Object)
                        End If
                    End SyncLock

                    If OASLicense.AWSIoTGateway_License Then

                        'Step 17
                        'Step 18
                        If localDataRequestArray.GetLength(0) > 0 Then

                            'Step 19
                            TimerRoutineStep = 66

                            'Step 20
                            SyncLock m_AddressesAndDelegates
                                Dim localCurrentDateLocalTime As Date = Date.UtcNow

                                'Step 21
                                Dim localQueueOfValuesAndDelegates As List(Of Object)
                                Dim localMQTTTopic As ClassDriverInterfaceMQTTRuntimeTopicUpdate_45
                                Dim localMQTTValue As ClassMQTTValue_45
                                For Each localMQTTValue In localDataRequestArray

                                    ' A good value on a topic listed in m_SystemErrorItem01List
                                    ' writes a "Good Quality" entry for that topic.
                                    If localMQTTValue.Quality = True AndAlso m_SystemErrorItem01List.Count > 0 AndAlso m_SystemErrorItem01List.ContainsKey(localMQTTValue.Topic) Then
                                        OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Item - 001", 1, localMQTTValue.Topic & ": Good Quality", False, True, localMQTTValue.Topic)
                                    End If

                                    If OASLogs.m_LogTransactionsAWS Then
                                        localTransactionFileInfo.Append("Driver Interface: " & m_Name & " AWSIoTGateway.Topic: " & localMQTTValue.Topic & " AWSIoTGateway.Quality: " & localMQTTValue.Quality.ToString)
                                        If localMQTTValue.Quality = True Then
                                            Try
                                                localTransactionFileInfo.AppendLine(" AWSIoTGateway.Value : " & localMQTTValue.Value.ToString)
                                            Catch
                                                localTransactionFileInfo.AppendLine(" AWSIoTGateway.Value : Cannot convert to string")
                                            End Try
                                        Else
                                            localTransactionFileInfo.AppendLine(" AWSIoTGateway.Value : Bad Quality")
                                        End If
                                    End If

                                    ' Values on topics missing from the lookup, such as topics
                                    ' removed by the last configuration change, are ignored.
                                    If m_AddressesAndDelegates.ContainsKey(localMQTTValue.Topic) Then

                                        TimerRoutineStep = 67

                                        localQueueOfValuesAndDelegates = m_AddressesAndDelegates(localMQTTValue.Topic)

                                        For Each localMQTTTopic In localQueueOfValuesAndDelegates
                                            ' Values from the MQTT handler carry local receipt
                                            ' times; with TimeStampIsUTC they are converted to UTC
                                            ' before the first tag of the topic is updated, and
                                            ' later tags of the same topic see the converted
                                            ' value.
                                            If TimeStampIsUTC Then
                                                If localMQTTValue.Timestamp.Kind = DateTimeKind.Local Then
                                                    localMQTTValue.Timestamp = localMQTTValue.Timestamp.ToUniversalTime
                                                End If
                                            End If


                                            ' A good value is passed to every tag on the topic and
                                            ' pushes the topic's deadline to now plus its timeout.
                                            ' Example: with a 5 s timeout, a message at t = 2
                                            ' moves the deadline to t = 7. A bad-quality value,
                                            ' such as one from the timeout scan, is passed on as
                                            ' Nothing with bad quality.
                                            If localMQTTValue.Quality Then
                                                Dim localValue As Object = localMQTTValue.Value
                                                localMQTTTopic.UpdateValue(localValue, localMQTTValue.Timestamp, True)
                                                If localMQTTTopic.m_TopicTimeout > 0 Then
                                                    SyncLock m_LastTopicUpdateTime
                                                        If m_LastTopicUpdateTime.ContainsKey(localMQTTValue.Topic) Then
                                                            m_LastTopicUpdateTime(localMQTTValue.Topic) = localCurrentDateLocalTime.AddSeconds(localMQTTTopic.m_TopicTimeout)
                                                        End If
                                                    End SyncLock
                                                End If
                                            Else
                                                localMQTTTopic.UpdateValue(Nothing, localMQTTValue.Timestamp, False)
                                            End If
                                        Next

                                    End If

                                Next

                            End SyncLock
                        End If

                        ' The timeout scan compares UTC deadlines with UTC now; only the timestamp
                        ' given to the bad value follows TimeStampIsUTC. It is skipped in
                        ' simulation.
                        If m_Simulate = False Then
                            Dim timeinfo As DateTime
                            If TimeStampIsUTC Then
                                timeinfo = Date.UtcNow
                            Else
                                timeinfo = Date.Now
                            End If

                            'Scans for any lastupdatetime settings that has expired the timeout settings
                            TimerRoutineStep = 68
                            SyncLock m_LastTopicUpdateTime
                                If m_LastTopicUpdateTime.Count > 0 Then
                                    Dim LocalTimeNow As Date = Date.UtcNow
                                    Dim localTagsToReset As New List(Of Object)
                                    For Each keyvalue As KeyValuePair(Of String, Object) In m_LastTopicUpdateTime
                                        Dim locallastPollingTime As Date = CType(keyvalue.Value, Date)
                                        ' An expired topic gets a bad-quality value queued for the
                                        ' next tick, and its deadline is pushed 1000 years ahead
                                        ' so it is reported once; the next good value brings the
                                        ' deadline back to a normal time. Continuing the example,
                                        ' with no message after t = 2 the first tick after t = 7
                                        ' queues the bad value.
                                        If LocalTimeNow > locallastPollingTime Then
                                            localTagsToReset.Add(keyvalue.Key)
                                        End If
                                    Next
                                    If localTagsToReset.Count > 0 Then

                                        SyncLock m_DataQueue
                                            'Step 23
                                            For Each localTopicEntry As String In localTagsToReset
                                                If m_LastTopicUpdateTime.ContainsKey(localTopicEntry) Then
                                                    m_LastTopicUpdateTime(localTopicEntry) = LocalTimeNow.AddYears(1000)

                                                    m_DataQueue.Enqueue(New ClassMQTTValue_45(localTopicEntry, Nothing, timeinfo, False))
                                                End If
                                            Next
                                        End SyncLock
                                    End If
                                End If
                            End SyncLock

                        End If

                        If m_SystemErrorAWSIoTGatewayLicense01 Then
                            m_SystemErrorAWSIoTGatewayLicense01 = False
                            OASLogs.LogSystemError(0, False, "AWSIoTGateway", m_Name, "License - 001", 1, "AWSIoTGateway Licensed")
                        End If
                    Else
                        If m_SystemErrorAWSIoTGatewayLicense01 = False Then
                            m_SystemErrorAWSIoTGatewayLicense01 = True
                            OASLogs.LogSystemErrorWithStack(0, True, "AWSIoTGateway", m_Name, "License - 001", 1, "AWSIoTGateway Not Licensed")
                        End If
                    End If
                End If
                'Sets all as bad quality
                'Step 27
                If m_SetAllAsBadQuality Then
                    ' Runs after delivery, so bad quality raised by a connection loss or a failed
                    ' connect replaces any value delivered earlier in this tick.
                    TimerRoutineStep = 69
                    m_SetAllAsBadQuality = False
                    SetAllAsBadQuality()
                End If

                'Processes any device interface tags that are read by the driver channel
                '=========================================================================================
                If m_DeviceReadItemsAvailable Then
                    ' The list is copied and emptied under its lock; items added by
                    ' UpateDeviceReadItems after this point raise the flag again and wait for the
                    ' next tick.
                    TimerRoutineStep = 70
                    m_DeviceReadItemsAvailable = False
                    Dim ArrayOfTagsAndDelegates() As ClassDriverInterfaceTagAndDelegate_45
                    Dim localDriverInterfaceTagSize As Integer = 0

                    SyncLock m_DeviceReadItems
                        'Step 59

                        localDriverInterfaceTagSize = m_DeviceReadItems.Count
                        If localDriverInterfaceTagSize > 0 Then

                            'Step 60
                            'Sub Step 1
                            ReDim ArrayOfTagsAndDelegates(localDriverInterfaceTagSize - 1)
                            'Sub Step 2
                            'Copies the content of the dynamic Tag and Delegate List to a array
                            m_DeviceReadItems.CopyTo(ArrayOfTagsAndDelegates, 0)

                            'Sub Step 3
                            m_DeviceReadItems.Clear() 'Empty listing for the next time this flag is set

                        End If
                    End SyncLock

                End If

                ' Transaction lines gathered during the tick are written as one entry.
                TimerRoutineStep = 71
                If OASLogs.m_LogTransactionsAWS Then
                    If localTransactionFileInfo.Length > 0 Then
                        OASLogs.LogTransaction(localTransactionFileInfo.ToString)
                    End If
                End If


                ' Reaching this point means the tick ran without an unhandled exception, which
                ' closes an open Communications - 001 error.
                If m_SystemErrorAWSIoTGatewayComm01 Then
                    m_SystemErrorAWSIoTGatewayComm01 = False
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "AWSIoTGatewayChannel: TimerRoutine: OK")
                End If

            Catch ex As Exception
                If m_SystemErrorAWSIoTGatewayComm01 = False Then
                    m_SystemErrorAWSIoTGatewayComm01 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "AWSIoTGatewayChannel: TimerRoutine: Step Number: " & TimerRoutineStep.ToString & " Exception: " & ex.Message)
                End If
            End Try
            ' The guard is cleared after the Try, so an exception caught inside the tick does not
            ' block later ticks.
            TimerRoutineStep = 73
            m_InTimerRoutine = False

        End If

    End Sub

    ''' <summary>
    ''' Compares TimerRoutineCount with the value seen on the previous call. After more than 30
    ''' consecutive calls without a change, one error entry names the step the routine stopped at;
    ''' the first call that sees progress logs recovery and resets the count. A shut-down channel is
    ''' not checked, since its timer is stopped on purpose.
    ''' </summary>
    Friend Sub CheckIfStuck()
        'Called from scan timer. Logs an error if the timer routine has stopped advancing.

        If Not m_HasBeenShutdown Then
            If m_LastRoutineCount = TimerRoutineCount Then

                m_TimerStuckCount += 1

                'Checks for stuck thread
                If m_TimerStuckCount > 30 Then
                    If m_SystemErrorTimerStuck = False Then
                        m_SystemErrorTimerStuck = True
                        OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Processing", 1, "Thread stopped at step " & TimerRoutineStep.ToString)
                    End If
                End If
            Else
                If m_SystemErrorTimerStuck Then
                    m_SystemErrorTimerStuck = False
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Processing", 1, "Thread running")
                End If
                'Thread is running
                m_TimerStuckCount = 0
                m_LastRoutineCount = TimerRoutineCount

            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks each runtime topic object in the lookup bad with a current timestamp that follows
    ''' TimeStampIsUTC. TimerRoutine calls it through m_SetAllAsBadQuality after a connection loss
    ''' or a failed connect.
    ''' </summary>
    Private Sub SetAllAsBadQuality()

        '=====================================================================
        'Purpose:  Set all Tags as Bad Quality (False) w/o time stamp
        '=====================================================================
        ' Sets all tags to quality bad status. This routine is called when the parameters change so that the concurrent
        ' queue won't be filled up with bad values from previous runs.
        ' The Quality, Value and TimeStamp flags are reset

        'Setup TimeStamp

        Dim localStartTime As Date
        If TimeStampIsUTC Then
            localStartTime = Date.UtcNow
        Else
            localStartTime = Date.Now
        End If

        SyncLock m_AddressesAndDelegates

            ' Every list in the lookup is walked, so each tag on each topic is covered, including
            ' all tags that share a topic.
            For Each ListOfMQTTTopic As List(Of Object) In m_AddressesAndDelegates.Values

                'Sets the Quality, Value and Timestamp as bad so that the delegate will not keep old data
                For Each m_MQTTTopic As ClassDriverInterfaceMQTTRuntimeTopicUpdate_45 In ListOfMQTTTopic
                    m_MQTTTopic.UpdateValue(Nothing, localStartTime, False)
                Next
            Next

        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs the blocking MQTT Connect on a background thread and waits at most m_ConnectWatchdogMs,
    ''' so a broker or network that never answers cannot hold the timer thread. A connect exception
    ''' is rethrown to the caller. With no client it does nothing.
    ''' </summary>
    Private Sub ConnectWithWatchdog(ByVal clientId As String)
        ' The client is captured locally so the connect thread and the cleanup below keep working
        ' on this instance even after m_client is replaced.
        Dim localClient As MqttClient = m_client

        If Not localClient Is Nothing Then
            Dim localException As Exception = Nothing
            Dim localThread As New Threading.Thread(
                Sub()
                    Try
                        localClient.Connect(clientId)
                    Catch ex As Exception
                        localException = ex
                    End Try
                End Sub)
            localThread.IsBackground = True
            localThread.Start()

            ' Join returning True means Connect finished within the limit; an exception it
            ' captured is rethrown so Connect's handler logs it and disconnects the client.
            If localThread.Join(m_ConnectWatchdogMs) Then
                If Not localException Is Nothing Then
                    Throw localException
                End If
            Else
                ' On timeout the client is detached: m_client is cleared so Connect sees no client
                ' and requests a reconnect, and its close handler is removed so a late close
                ' cannot disturb the next client.
                m_client = Nothing
                RemoveHandler localClient.ConnectionClosed, AddressOf m_client_ConnectionClosed
                ' Once the blocked connect returns, the abandoned client is disconnected in the
                ' background.
                Dim localCleanupThread As New Threading.Thread(
                    Sub()
                        ' Joins without a limit, so this thread lives as long as the abandoned
                        ' connect blocks; as a background thread it does not keep the process
                        ' alive, and disconnect errors are ignored.
                        localThread.Join()
                        Try
                            localClient.Disconnect()
                        Catch
                        End Try
                    End Sub)
                localCleanupThread.IsBackground = True
                localCleanupThread.Start()
                ' With the default 15000 ms the message reports 15 s, from integer division by
                ' 1000.
                Throw New TimeoutException("AWSIoTGateway: Connect exceeded watchdog (" & (m_ConnectWatchdogMs \ 1000) & "s) — half-open connection abandoned")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds and connects a new MQTT client for the selected settings. In simulation, or for any
    ''' driver other than AWSIoTGateway, it only clears and logs status and opens no connection.
    ''' Each failure (certificate not ready, connect exception or watchdog timeout, or a client left
    ''' unconnected) raises m_NeedsReconnect, and the certificate and exception paths also mark all
    ''' tags bad, leaving recovery to the failover logic in TimerRoutine. Success raises
    ''' m_TagsHaveChanged so the new client is subscribed on the next tick.
    ''' </summary>
    Private Sub Connect()
        If m_HasBeenShutdown Then
            TimerRoutineStep = 74
            Return
        End If
        ' Recorded before any work, so from now on the publish paths request reconnects instead of
        ' connecting inline, even if this attempt fails.
        m_ConnectedCalledAtLeastOnce = True
        Try

            TimerRoutineStep = 75
            If m_SystemErrorChannel01 Then
                m_SystemErrorChannel01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Channel: Trying New Connection")
            End If

            ' Per-topic item errors are closed with a "Trying New Connection" entry and forgotten
            ' whenever a new connection is attempted.
            If m_SystemErrorItem01List.Count > 0 Then
                For Each keyValue As String In m_SystemErrorItem01List.Keys
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Item - 001", 1, keyValue & ": Trying New Connection", False, True, keyValue)
                Next
                m_SystemErrorItem01List.Clear()
            End If

            If OASLogs.m_LogTransactionsAWS Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Connect")

            If m_Driver = DriverTypes.AWSIoTGateway And Not m_Simulate Then
                'Start New Connection

                TimerRoutineStep = 76
                ' The certificate is rebuilt on every connect, so new certificate files or a
                ' switch to the failover settings take effect.
                CreateOrLoadCertificate()

                TimerRoutineStep = 77
                If m_CertificateReady Then
                    TimerRoutineStep = 78
                    If OASLogs.m_LogTransactionsAWS Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Connect Certificate is ready")
                    If m_SystemErrorAWSIoTGatewayComm04 Then
                        m_SystemErrorAWSIoTGatewayComm04 = False
                        OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 004", 4, "AWSIoTGateway: Connect: Certificate is ready")
                    End If
                Else
                    TimerRoutineStep = 79
                    If OASLogs.m_LogTransactionsAWS Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Connect Certificate is not ready")
                    ' A missing certificate is handled like a lost connection: tags go bad and the
                    ' failover logic schedules the next attempt.
                    m_ClientConnected = False
                    m_NeedsReconnect = True
                    m_SetAllAsBadQuality = True
                    If m_SystemErrorAWSIoTGatewayComm04 = False Then
                        m_SystemErrorAWSIoTGatewayComm04 = True
                        OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 004", 4, "AWSIoTGateway: Connect: Certificate is not ready")
                    End If
                    Exit Sub
                End If

                Try

                    'clean up if we're re-running
                    If m_client IsNot Nothing Then
                        ' The old client's close handler is removed before the client is replaced,
                        ' so a late close event from it cannot flag the new client as lost.
                        RemoveHandler m_client.ConnectionClosed, AddressOf m_client_ConnectionClosed
                    End If

                    ' create client instance 
                    If m_UseFailoverSettings Then
                        ' Endpoint, port and certificate come from the failover or the primary
                        ' settings; the connection uses TLS 1.2 with the client certificate, and
                        ' no CA certificate is passed.
                        m_client = New MqttClient(
                            m_Failover_IoTEndPoint,
                            m_Failover_Port,
                            True,
                            Nothing,
                            m_clientCert,
                            MqttSslProtocols.TLSv1_2
                        )
                    Else
                        m_client = New MqttClient(
                            m_IoTEndPoint,
                            m_Port,
                            True,
                            Nothing,
                            m_clientCert,
                            MqttSslProtocols.TLSv1_2
                        )
                    End If
                    ' The close handler is attached before connecting, so a drop during or right
                    ' after the connect is noticed.
                    AddHandler m_client.ConnectionClosed, AddressOf m_client_ConnectionClosed

                    Dim localClientID As String = m_ClientID
                    If OASLogs.m_LogTransactionsAWS Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Connect before client connect")

                    TimerRoutineStep = 80
                    ConnectWithWatchdog(localClientID)

                    TimerRoutineStep = 81
                    If OASLogs.m_LogTransactionsAWS Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Connect after client connect")

                    If m_SystemErrorAWSIoTGatewayComm06 Then
                        m_SystemErrorAWSIoTGatewayComm06 = False
                        OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 006", 6, "AWSIoTGateway: Connect: Success")
                    End If

                    ' The message and unsubscribe handlers are attached only after a successful
                    ' connect.
                    AddHandler m_client.MqttMsgUnsubscribed, AddressOf ClientUnSubscribed
                    AddHandler m_client.MqttMsgPublishReceived, AddressOf ClientMqttMsgPublishReceived

                    TimerRoutineStep = 82
                    m_TagsHaveChanged = True

                Catch ex As Exception
                    TimerRoutineStep = 83

                    If OASLogs.m_LogTransactionsAWS Then
                        Dim localAdditionalInfo As String = "Driver Interface: " & m_Name & " Connect Exception: " & ex.Message
                        If ex.InnerException IsNot Nothing Then
                            If ex.InnerException.Message <> "" Then
                                localAdditionalInfo &= " Inner Exception: " & ex.InnerException.Message
                            End If
                        End If

                        OASLogs.LogTransaction(localAdditionalInfo)
                    End If

                    Try
                        If OASLogs.m_LogTransactionsAWS Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Connect before client disconnect on exception")
                        ' A client that threw during connect is disconnected, ignoring further
                        ' errors; after a watchdog timeout m_client is already Nothing and this is
                        ' skipped.
                        If m_client IsNot Nothing Then
                            TimerRoutineStep = 84
                            m_client.Disconnect()
                            TimerRoutineStep = 85
                        End If
                        If OASLogs.m_LogTransactionsAWS Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Connect after client disconnect on exception")
                    Catch ex1 As Exception
                    End Try
                    m_NeedsReconnect = True
                    m_ClientConnected = False
                    m_SetAllAsBadQuality = True
                    If m_SystemErrorAWSIoTGatewayComm06 = False Then
                        m_SystemErrorAWSIoTGatewayComm06 = True
                        OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 006", 6, "AWSIoTGateway: Connect:" & ex.Message)
                    End If

                End Try

                ' The connection state is read from the client itself, so a connect that returned
                ' without error but left the client disconnected is still treated as a failure.
                If m_client IsNot Nothing AndAlso m_client.IsConnected Then
                    If m_SystemErrorAWSIoTGatewayComm05 Then
                        m_SystemErrorAWSIoTGatewayComm05 = False
                        OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 005", 5, "AWSIoTGateway: Client Connected")
                    End If
                    m_ClientConnected = True

                    If m_SystemErrorAWSIoTGatewayComm03 Then
                        m_SystemErrorAWSIoTGatewayComm03 = False
                        OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "AWSIoTGateway Client Connected")
                    End If
                Else
                    m_NeedsReconnect = True
                    If m_SystemErrorAWSIoTGatewayComm05 = False Then
                        m_SystemErrorAWSIoTGatewayComm05 = True
                        OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 005", 5, "AWSIoTGateway: Client is not Connected")
                    End If
                    Exit Sub
                End If
            End If

            ' Closed only when the method gets this far: after a successful connect, or with no
            ' connection attempted in simulation or for another driver.
            If m_SystemErrorAWSIoTGatewayComm02 Then
                m_SystemErrorAWSIoTGatewayComm02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "AWSIoTGatewayChannel: Connect: OK")
            End If

        Catch ex As Exception
            If m_SystemErrorAWSIoTGatewayComm02 = False Then
                m_SystemErrorAWSIoTGatewayComm02 = True
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 002", 2, "AWSIoTGatewayChannel: Connect: Exception: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Lists this channel's buffer files in the store-and-forward directory, sorted by name and
    ''' reversed for last-in-first-out. It clears m_ResetStoreAndForward on every call but scans
    ''' only while m_CheckBufferedState is True; a scan that finds nothing leaves it False, so later
    ''' calls leave the list untouched until a new buffer file is written. A directory that cannot
    ''' be read leaves the list empty.
    ''' </summary>
    Private Sub GetAllBufferedFileNames(ByVal localGroupName As String)

        m_ResetStoreAndForward = False
        If m_CheckBufferedState = True Then
            m_CheckBufferedState = False
            Dim localBufferPath As String = OASStoreAndForward.StoreDataLogBufferPathToUse
            ' Example: channel "Line1" matches files named "AWSIoT_Line1_AWSIoT" followed by the
            ' 14 timestamp digits and ".awb".
            Dim localBufferSearchMask As String = "AWSIoT_" & localGroupName & "_AWSIoT*.awb"
            BufferredFileNames.Clear()
            Try
                Dim di As New IO.DirectoryInfo(localBufferPath)
                For Each fi As IO.FileInfo In di.GetFiles(localBufferSearchMask)
                    Dim localfilename As String = fi.FullName
                    BufferredFileNames.Add(localfilename)
                Next
                If BufferredFileNames.Count > 0 Then
                    m_CheckBufferedState = True
                    BufferredFileNames.Sort()
                    If m_LastInFirstOut Then BufferredFileNames.Reverse()
                End If
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Stops the timer first so no further tick starts, then disconnects, clears the simulated
    ''' topics and closes each open error with a "Shutdown" entry. UpdateDriverInterfaceInfo or
    ''' TagConfigChange bring the channel back.
    ''' </summary>
    Friend Sub Shutdown()
        m_HasBeenShutdown = True
        localTimer.Change(-1, -1)
        Disconnect()
        SyncLock m_SimulationTags
            m_SimulationTags.Clear()
        End SyncLock
        If OASLogs.m_LogTransactionsAWS Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Shutdown")

        Try
            If m_SystemErrorAWSIoTGatewayLicense01 Then
                m_SystemErrorAWSIoTGatewayLicense01 = False
                OASLogs.LogSystemError(0, False, "AWSIoTGateway", m_Name, "License - 001", 1, "Shutdown")
            End If

            If m_SystemErrorTimerStuck Then
                m_SystemErrorTimerStuck = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Processing", 1, "Shutdown")
            End If

            If m_SystemErrorAWSIoTGatewayConfig01 Then
                m_SystemErrorAWSIoTGatewayConfig01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayConfig02 Then
                m_SystemErrorAWSIoTGatewayConfig02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayConfig03 Then
                m_SystemErrorAWSIoTGatewayConfig03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayConfig04 Then
                m_SystemErrorAWSIoTGatewayConfig04 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayConfig05 Then
                m_SystemErrorAWSIoTGatewayConfig05 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayConfig06 Then
                m_SystemErrorAWSIoTGatewayConfig06 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 006", 6, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayConfig07 Then
                m_SystemErrorAWSIoTGatewayConfig07 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 007", 7, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayConfig08 Then
                m_SystemErrorAWSIoTGatewayConfig08 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 008", 8, "Shutdown")
            End If

            If m_SystemErrorConfig03 Then
                m_SystemErrorConfig03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Shutdown")
            End If
            If m_SystemErrorConfig04 Then
                m_SystemErrorConfig04 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Shutdown")
            End If
            If m_SystemErrorConfig05 Then
                m_SystemErrorConfig05 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Shutdown")
            End If
            If m_SystemErrorConfig06 Then
                m_SystemErrorConfig06 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 006", 6, "Shutdown")
            End If

            If m_SystemErrorAWSIoTGatewayComm01 Then
                m_SystemErrorAWSIoTGatewayComm01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayComm02 Then
                m_SystemErrorAWSIoTGatewayComm02 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayComm03 Then
                m_SystemErrorAWSIoTGatewayComm03 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayComm04 Then
                m_SystemErrorAWSIoTGatewayComm04 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 004", 4, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayComm05 Then
                m_SystemErrorAWSIoTGatewayComm05 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 005", 5, "Shutdown")
            End If
            If m_SystemErrorAWSIoTGatewayComm06 Then
                m_SystemErrorAWSIoTGatewayComm06 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 006", 6, "Shutdown")
            End If

            If m_SystemErrorChannel01 Then
                m_SystemErrorChannel01 = False
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Shutdown")
            End If

            If m_SystemErrorItem01List.Count > 0 Then
                For Each keyValue As String In m_SystemErrorItem01List.Keys
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Item - 001", 1, keyValue & ": Shutdown", False, True, keyValue)
                Next
                m_SystemErrorItem01List.Clear()
            End If

            If m_SystemErrorItem02List.Count > 0 Then
                For Each keyValue As String In m_SystemErrorItem02List.Keys
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Publishing Topic " & keyValue, 1, "Shutdown")
                Next
                m_SystemErrorItem02List.Clear()
            End If

        Catch
        End Try
    End Sub
    Private Sub IDriverChannel_Shutdown() Implements IDriverChannel.Shutdown
        Shutdown()
    End Sub

    Public ReadOnly Property ClientConnected As Boolean
        Get
            Return m_ClientConnected
        End Get
    End Property

    ''' <summary>
    ''' True while a connect failure, an unready certificate or a certificate load error is open.
    ''' </summary>
    Public ReadOnly Property HasCommError As Boolean
        Get
            Return m_SystemErrorAWSIoTGatewayComm06 OrElse m_SystemErrorAWSIoTGatewayComm04 OrElse m_SystemErrorAWSIoTGatewayConfig08
        End Get
    End Property

    ''' <summary>
    ''' Acts only while the channel records itself as connected; the handler is removed and m_client
    ''' cleared, so the next Connect starts from a new client.
    ''' </summary>
    Private Sub Disconnect()
        Dim localclientConnected As Boolean = m_ClientConnected
        If localclientConnected Then
            m_client.Disconnect()
            RemoveHandler m_client.ConnectionClosed, AddressOf m_client_ConnectionClosed
            m_client = Nothing
            m_ClientConnected = False
        End If

    End Sub

    Friend Function HasBeenShutdown() As Boolean
        Return m_HasBeenShutdown
    End Function

    ''' <summary>
    ''' An unsubscribe acknowledgement is treated like a lost connection: tags go bad and the next
    ''' tick reconnects through the failover logic.
    ''' </summary>
    Private Sub ClientUnSubscribed(sender As Object, e As MqttMsgUnsubscribedEventArgs)
        If m_SystemErrorAWSIoTGatewayComm03 = False Then
            m_SystemErrorAWSIoTGatewayComm03 = True
            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 003", 3, "AWSIoTGateway Client Connection Lost")
        End If
        m_ClientConnected = False
        m_NeedsReconnect = True
        m_SetAllAsBadQuality = True
    End Sub

    ''' <summary>
    ''' Runs on the MQTT library's thread. The payload is decoded as UTF-8 text and queued with good
    ''' quality and the local receipt time; TimerRoutine delivers it on its next tick.
    ''' </summary>
    Private Sub ClientMqttMsgPublishReceived(ByVal sender As Object, ByVal e As MqttMsgPublishEventArgs)

        Dim ReceivedTimeStamp As Date
        'Setup TimeStamp
        ReceivedTimeStamp = Date.Now

        SyncLock m_DataQueue

            Dim Message As String = New String(Encoding.UTF8.GetChars(e.Message))
            m_DataQueue.Enqueue(New ClassMQTTValue_45(e.Topic, Message, ReceivedTimeStamp, True))

        End SyncLock

    End Sub
    ''' <summary>
    ''' Raises the same flags as a lost connection; the reconnect and the bad-quality marking happen
    ''' on the next tick.
    ''' </summary>
    Private Sub m_client_ConnectionClosed(sender As Object, e As EventArgs)
        If m_SystemErrorAWSIoTGatewayComm03 = False Then
            m_SystemErrorAWSIoTGatewayComm03 = True
            OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 003", 3, "AWSIoTGateway Client Connection Lost")
        End If
        m_ClientConnected = False
        m_NeedsReconnect = True
        m_SetAllAsBadQuality = True
    End Sub


End Class
