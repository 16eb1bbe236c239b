' Keeps one client subscription to a tag server node. The node is reached in-process when it is
' local, or over a TCP connection otherwise, and a named remote SCADA host can relay it. Callers
' on any thread queue tag adds, removals, keep-lists and writes. A System.Threading.Timer runs
' ProcessValuesMaster every ClientPacketRate milliseconds to send the queued writes, negotiate the
' connection and version when the node version is 0, check the runtime state, apply the queued tag
' changes, send refresh requests and poll values. Polled values become flat five-entry records
' (tag name, value, quality, timestamp, OPC quality) in m_ValuesList, which GetValues drains. Most
' request and reply handlers, on failure, reset the negotiated versions to 0 and flag an all-tags
' refresh, so the next tick reconnects and resubscribes.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports BrilaRel
Imports NormeTra.UaBase

''' <summary>
''' Caller-facing methods such as AddSourceTags, RemoveSourceTags and WriteValues only fill queues
''' or set flags; the timer thread applies them. Every method that holds several locks at once takes
''' m_colSourceTags first and m_SourceTagsToRefresh before the pending lists, and new code that
''' nests these locks needs to keep that order.
''' </summary>
Friend Class ClassClientNetworkNode


    ''' <summary>
    ''' m_OPCWCF is the connection used for every remote request and is Nothing until
    ''' GetZalreZoAsync connects. m_NetworkPathForTags is the prefix put before each tag name handed
    ''' back to callers. For example, node "srv" with no remote host gives "\\srv\", so tag
    ''' "Ramp.Value" is reported as "\\srv\Ramp.Value".
    ''' </summary>
    Private m_OPCWCF As IOPCWCF, m_TryConnectCount As Integer = 0, m_NetworkNode As String, m_RemoteSCADAHostName As String, m_NetworkPathForTags As String = "", m_NeedsNetworkPathForTags As Boolean = False
    ''' <summary>
    ''' The tags currently subscribed, used as a set whose key and value are both the tag name. Only
    ''' the timer-thread process methods change it, apart from SetBadQualityForNetworkNode, which
    ''' only reads it. An empty set makes GetSyncValues skip remote polling.
    ''' </summary>
    Private m_colSourceTags As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Version reported by the directly connected node. A value below 1 means no connection has
    ''' been negotiated, and GetZalreZoAsync then drops m_OPCWCF and opens a new connection.
    ''' </summary>
    Private m_BaseOPCSystemsVersion As Integer = 0
    ''' <summary>
    ''' Version of the side that actually serves the tags: the remote SCADA host's version when one
    ''' is configured, otherwise a copy of m_BaseOPCSystemsVersion. Thresholds on it (1, 17, 113,
    ''' 128, 250, 273, 300, 311) choose the message format of every request. A value below 1 makes
    ''' the next tick call GetZalreZoAsync.
    ''' </summary>
    Private m_NodeOPCSystemsVersion As Integer = 0
    ''' <summary>
    ''' Set from the node's reply only in CheckRuntimeStatus and cleared by the failure handlers.
    ''' Writes, refreshes and success replies for GUID writes all require it.
    ''' </summary>
    Private m_RuntimeStatus As Boolean = False
    ''' <summary>
    ''' Client number from the version reply, or from GetClientIDNumber when local. With
    ''' m_UseClientIDAsNumber and node version 273 or above, polls send this number instead of the
    ''' instance ID, and replies must echo it back.
    ''' </summary>
    Private m_ClientIDNumber As Integer = 0

    ''' <summary>
    ''' ClientPacketRate is the timer period in milliseconds. It starts at 30 and is replaced by the
    ''' rate the node reports, or by a rate forced in the node name. NeedsFullRefresh is set by
    ''' AddSourceTags and consumed by GetZalreZoAsync, which only runs while the node version is
    ''' below 1. m_NeedsAllTagsRefresh is set whenever the version is rechecked and turns the next
    ''' refresh into an all-tags refresh.
    ''' </summary>
    Friend ClientPacketRate As Integer = 30, NeedsRegularRefresh As Boolean = False, NeedsFullRefresh As Boolean = False, m_NeedsAllTagsRefresh As Boolean
    ''' <summary>
    ''' ValuesReceivedOnce is set when a poll yields values. When the runtime is found down, it
    ''' makes ProcessValuesMaster push one batch of bad-quality records and then clears it.
    ''' m_ObjectValuesReceived records that a reply arrived since the last refresh request, so that
    ''' a later empty reply with the runtime up triggers one all-tags refresh.
    ''' </summary>
    Private ValuesReceivedOnce, m_ObjectValuesReceived As Boolean
    Private m_NETRemotingWaitCount As Integer = 200
    ''' <summary>
    ''' Re-entry guard for ProcessValuesMaster. Thread-pool timer callbacks can overlap when one
    ''' tick runs longer than ClientPacketRate, and an overlapping tick returns at once while this
    ''' is True.
    ''' </summary>
    Private m_InProcessValuesMaster As Boolean = False

    ''' <summary>
    ''' Created with due time and period both Timeout.Infinite, so it does not fire until Init sets
    ''' them. The constructor calls Init only after every field is assigned.
    ''' </summary>
    Private ProcessValuesTimer As New Timer(AddressOf ProcessValuesMaster, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    Private m_ListOfSourceTagsToRefresh As New ConcurrentQueue(Of Object)

    ''' <summary>
    ''' m_RefreshClientTagDataNeeded asks the next tick to send a refresh.
    ''' m_RefreshClientTagDataAllTags selects resending every tag in m_colSourceTags instead of only
    ''' m_SourceTagsToRefresh. ProcessValuesMaster copies and clears both flags before calling
    ''' RefreshClientTagData.
    ''' </summary>
    Private m_RefreshClientTagDataNeeded As Boolean = False, m_RefreshClientTagDataAllTags As Boolean = False
    ''' <summary>
    ''' Tags queued by AddSourceTags and moved into m_colSourceTags by AddSourceTagsProcess on the
    ''' timer thread. Duplicates collapse because the name is the key.
    ''' </summary>
    Private m_ClientTagsToAddList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Tags queued by RemoveSourceTags and applied by RemoveSourceTagsProcess.
    ''' </summary>
    Private m_ClientTagsToRemoveList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Keep-list from the latest RemoveAllTagsExcept call. RemoveAllTagsExceptProcess turns it into
    ''' the whole new contents of m_colSourceTags.
    ''' </summary>
    Private m_ClientTagsToRemoveExceptList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Tags that need only a partial refresh. RefreshClientTagData empties it, and while it holds
    ''' entries, ProcessValuesMaster keeps raising m_RefreshClientTagDataNeeded.
    ''' </summary>
    Private m_SourceTagsToRefresh As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Batches of plain writes, each a ClassClientTagWriteValues holding parallel tag and value
    ''' arrays.
    ''' </summary>
    Private m_ClientTagWriteValues As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Single writes that carry OPC UA transaction data and a write-result GUID and index. Each
    ''' must be completed through its callback or SetWriteTagsResult, whatever the outcome.
    ''' </summary>
    Private m_WritesWithGuid As New ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Output buffer of flat records, five entries per tag: name with path prefix, value, quality,
    ''' timestamp and OPC quality. GetSyncValues and SetBadQualityForNetworkNode append to it;
    ''' GetValues drains it.
    ''' </summary>
    Private m_ValuesList As New List(Of Object)
    ''' <summary>
    ''' m_Active False makes GetValues discard buffered values and makes GetSyncValues skip copying
    ''' values. m_ClearSourceTags asks the next tick to empty m_colSourceTags.
    ''' </summary>
    Private m_Active As Boolean = True, m_ClearSourceTags As Boolean = False
    ''' <summary>
    ''' When m_InstanceGUIDToUse is empty, the instance ID is built from the module InstanceGUID,
    ''' the instance name, the user name and the encrypted password. m_IsMQTT adds the
    ''' "OAS_MQTT_OAS" suffix to that ID.
    ''' </summary>
    Private m_InstanceGUIDToUse As String = "", m_localInstanceName As String = "", m_IsMQTT As Boolean = False, m_DisableSetToBadQuality As Boolean
    ''' <summary>
    ''' The m_CheckFor flags choose which license gates apply. Each m_SystemError flag remembers
    ''' that a "disabled" error was already logged, so that each change between missing and present
    ''' logs only once.
    ''' </summary>
    Private m_CheckForWebHMILicense, m_SystemErrorWebHMILicense, m_SystemErrorWebHMILicenseWrite As Boolean
    ''' <summary>
    ''' m_UseClientIDAsNumber switches polling from the text instance ID to m_ClientIDNumber,
    ''' starting at node version 273.
    ''' </summary>
    Private m_CheckForOPCClientLicense, m_CheckForMQTTCliense, m_CheckForKafkaLicense, m_CheckForoBIXLicense, m_UseClientIDAsNumber As Boolean
    ''' <summary>
    ''' Read gates (in GetSyncValues) and write gates (in WriteValues and WriteValueWithGuid) keep
    ''' separate flags, so a read error and a write error each log once on their own.
    ''' </summary>
    Private m_SystemErrorOPCClientLicense, m_SystemErrorOPCClientLicenseWrite As Boolean, m_SystemErrorMQTTLicense, m_SystemErrorMQTTLicenseWrite As Boolean, m_SystemErrorKafkaLicense, m_SystemErrorKafkaLicenseWrite As Boolean, m_SystemErrorObixLicense, m_SystemErrorObixLicenseWrite As Boolean

    ''' <summary>
    ''' m_UseUserName chooses between these credentials and the module's service account for remote
    ''' requests. Local requests send blank credentials instead when it is False.
    ''' </summary>
    Private m_UserName As String = "", m_EncrPassword As String = "", m_UseUserName As Boolean = False

    ''' <summary>
    ''' True only when the node is "localhost" with no remote SCADA host. Every request then goes
    ''' through OASNetwork.SecureLocalOPCSystems in-process, and the timer period is never changed.
    ''' </summary>
    Private m_IsLocal As Boolean = False

    Friend Function NetworkNode() As String
        Return m_NetworkNode
    End Function

    Friend Function RemoteSCADAHostName() As String
        Return m_RemoteSCADAHostName
    End Function

    ''' <summary>
    ''' Storing a different user name flags an all-tags refresh. Assigning the same value again does
    ''' nothing, because the value is compared before it is stored.
    ''' </summary>
    Public Property UserName As String
        Get
            Return m_UserName
        End Get
        Set(value As String)
            Dim NeedsTagRefresh As Boolean = False
            If value <> m_UserName Then
                NeedsTagRefresh = True
            End If
            m_UserName = value
            If NeedsTagRefresh Then
                m_RefreshClientTagDataAllTags = True
                m_RefreshClientTagDataNeeded = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same rule as UserName: only a changed encrypted password flags an all-tags refresh.
    ''' </summary>
    Public Property EncrPassword As String
        Get
            Return m_EncrPassword
        End Get
        Set(value As String)
            Dim NeedsTagRefresh As Boolean = False
            If value <> m_EncrPassword Then
                NeedsTagRefresh = True
            End If
            m_EncrPassword = value
            If NeedsTagRefresh Then
                m_RefreshClientTagDataAllTags = True
                m_RefreshClientTagDataNeeded = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Only resumes delivery. Tags cleared by an earlier StopData are not restored here, so callers
    ''' must add them again through AddSourceTags.
    ''' </summary>
    Friend Sub StartData()
        m_Active = True
    End Sub
    ''' <summary>
    ''' Stops delivery at once, and on the next tick the subscribed tag set is emptied as well.
    ''' </summary>
    Friend Sub StopData()
        m_Active = False
        m_ClearSourceTags = True
    End Sub
    ''' <summary>
    ''' The clearing happens on the timer thread at the start of the next tick, not here.
    ''' </summary>
    Friend Sub ClearSourceTags()
        m_ClearSourceTags = True
    End Sub

    ''' <summary>
    ''' Fixes the node identity, the credentials and the license gates for the object's lifetime,
    ''' derives the tag path prefix, and starts the timer.
    ''' </summary>
    Public Sub New(NetworkNodeName As String, NewRemoteSCADAHostName As String, NewInstanceName As String, NewInstanceGUIDToUse As String, NewUserName As String, NewEncrPassword As String, NewUseUserName As Boolean, NewCheckForWebHMILicense As Boolean, DisableWatchDogSetToBadQuality As Boolean, NewCheckForOPCClientLicense As Boolean, NewCheckForMQTTLicense As Boolean, NewUseClientIDAsNumber As Boolean, NewCheckForKafkaLicense As Boolean, NewCheckForoBIXLicense As Boolean)
        m_InstanceGUIDToUse = NewInstanceGUIDToUse
        m_localInstanceName = NewInstanceName
        ' Only the exact instance name "MQTT" adds the suffix to the instance ID.
        If m_localInstanceName = "MQTT" Then
            m_IsMQTT = True
        End If
        m_NetworkNode = NetworkNodeName
        m_RemoteSCADAHostName = NewRemoteSCADAHostName
        ' An empty node name means the local machine, so the checks below treat it as "localhost".
        If m_NetworkNode = "" Then
            m_NetworkNode = "localhost"
        End If
        ' Both conditions must hold. "localhost" with a remote SCADA host is still served through
        ' the local WCF path in the write and removal code.
        If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
            m_IsLocal = True
        End If
        m_UserName = NewUserName
        m_EncrPassword = NewEncrPassword
        m_UseUserName = NewUseUserName
        m_CheckForWebHMILicense = NewCheckForWebHMILicense
        m_CheckForOPCClientLicense = NewCheckForOPCClientLicense
        m_CheckForMQTTCliense = NewCheckForMQTTLicense
        m_CheckForKafkaLicense = NewCheckForKafkaLicense
        m_CheckForoBIXLicense = NewCheckForoBIXLicense
        m_UseClientIDAsNumber = NewUseClientIDAsNumber
        m_DisableSetToBadQuality = DisableWatchDogSetToBadQuality
        ' Prefix examples: node "localhost" with host "H1" gives "RemoteSCADAHosting.H1."; node
        ' "srv" with host "H1" gives "\\srv\RemoteSCADAHosting.H1."; node "localhost" with no host
        ' gives no prefix.
        If m_NetworkNode.ToLower() = "localhost" Then
            If m_RemoteSCADAHostName <> "" Then
                m_NetworkPathForTags = "RemoteSCADAHosting." & m_RemoteSCADAHostName & "."
            End If
        Else
            If m_RemoteSCADAHostName <> "" Then
                m_NetworkPathForTags = "\\" & m_NetworkNode & "\RemoteSCADAHosting." & m_RemoteSCADAHostName & "."
            Else
                m_NetworkPathForTags = "\\" & m_NetworkNode & "\"
            End If
        End If
        ' Tag names are prefixed only when a prefix was built, so a purely local node reports bare
        ' tag names.
        If m_NetworkPathForTags <> "" Then
            m_NeedsNetworkPathForTags = True
        End If
        ' Called last so that the first tick, which fires immediately, sees every field already
        ' set.
        Init()
    End Sub

    ''' <summary>
    ''' A due time of 0 runs the first tick right away on a pool thread. After that the period is
    ''' ClientPacketRate, which GetZalreZoAsync can change later for non-local nodes.
    ''' </summary>
    Private Sub Init()
        ProcessValuesTimer.Change(0, ClientPacketRate)
    End Sub
    ''' <summary>
    ''' Disables the timer with -1 for both due time and period. A tick already running still
    ''' finishes, and m_Active False stops that tick from delivering values.
    ''' </summary>
    Friend Sub PreparForKill()
        m_Active = False
        ProcessValuesTimer.Change(-1, -1)
    End Sub
    ''' <summary>
    ''' Stops polling, then asks the node or host to drop this client's broadcast subscription. It
    ''' uses the same instance ID built in the other methods, so that the node finds the matching
    ''' entry.
    ''' </summary>
    Friend Sub RemoveService()
        PreparForKill()
        ' Without a negotiated version there is no known message format, so nothing is sent.
        If m_NodeOPCSystemsVersion >= 1 Then
            Dim GUID As String
            If m_InstanceGUIDToUse = "" Then
                GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & InstanceGUID & m_localInstanceName & UserName & EncrPassword
            Else
                GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
            End If
            ' The MQTT suffix must match the one used when subscribing, or the removal would name
            ' a different client.
            If m_IsMQTT Then
                GUID &= "OAS_MQTT_OAS"
            End If
            ' An in-process call with no connection object, so m_OPCWCF is not needed on this
            ' path.
            If m_IsLocal Then
                OASNetwork.SecureLocalOPCSystems(New Object() {1, "RemoveClientTagBroadcasts", New Object() {1, GUID, True}})
            Else
                ' Any failure, including m_OPCWCF being Nothing, is swallowed because the object
                ' is being torn down anyway.
                Try
                    If m_RemoteSCADAHostName <> "" Then
                        ' A remote host reached through the local machine goes through the
                        ' module's OASNetwork WCF call instead of m_OPCWCF.
                        If m_NetworkNode.ToLower() = "localhost" Then
                            OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "RemoveClientTagBroadcasts", New Object() {1, GUID, True}}), False, False, False, "", "", "")
                        Else
                            ' From node version 300 the request is protobuf: a Version_GUID_Bool
                            ' payload wrapped in an OASPacket with command 41. Earlier versions
                            ' get the object-array "RemoveClientTagBroadcasts" call.
                            If m_NodeOPCSystemsVersion >= 300 Then
                                Dim DataStream As New MemoryStream()
                                Dim WriteValue As New Version_GUID_Bool With {.Version = 1, .GUID = GUID, .BoolVal = True}
                                ProtoBuf.Serializer.Serialize(Of Version_GUID_Bool)(DataStream, WriteValue)
                                Dim ReadBytesProto = DataStream.ToArray()

                                Dim DataCommandStream As New MemoryStream()

                                ' Packet version 2 with LDCMode 1 and LDCHost routes the command
                                ' on to the remote SCADA host. The same three fields appear in
                                ' every host-bound packet in this class.
                                Dim OASPacket As New OASPacket With {.Version = 2, .LDCMode = 1, .LDCHost = m_RemoteSCADAHostName, .CommandNumber = 41, .DataAsBytes = ReadBytesProto}
                                ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPacket)
                                Dim OASPAcketBytes = DataCommandStream.ToArray()
                                Dim strUsername As String = ""
                                Dim strPassword As String = ""
                                ' The caller's credentials are used only when m_UseUserName is
                                ' set; otherwise the module service account is used.
                                If m_UseUserName Then
                                    strUsername = m_UserName
                                    strPassword = m_EncrPassword
                                Else
                                    strUsername = ServiceUserName
                                    strPassword = EncryptedServicePassword
                                End If

                                ' The last argument is True because the packet is meant for the
                                ' remote host.
                                Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPAcketBytes, strUsername, strPassword, m_RemoteSCADAHostName <> "")
                            Else
                                ' The object-array form puts the prefix {2, 1, host, ""} in front
                                ' of the command to address the remote host.
                                m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "RemoveClientTagBroadcasts", New Object() {1, GUID, True}}))
                            End If

                        End If
                    Else
                        ' No remote host: the same command goes straight to the node, with packet
                        ' version 1 and no LDC fields.
                        If m_NodeOPCSystemsVersion >= 300 Then
                            Dim DataStream As New MemoryStream()
                            Dim WriteValue As New Version_GUID_Bool With {.Version = 1, .GUID = GUID, .BoolVal = True}
                            ProtoBuf.Serializer.Serialize(Of Version_GUID_Bool)(DataStream, WriteValue)
                            Dim ReadBytesProto = DataStream.ToArray()

                            Dim DataCommandStream As New MemoryStream()

                            Dim OASPacket As New OASPacket With {.Version = 1, .CommandNumber = 41, .DataAsBytes = ReadBytesProto}
                            ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPacket)
                            Dim OASPAcketBytes = DataCommandStream.ToArray()
                            Dim strUsername As String = ""
                            Dim strPassword As String = ""
                            If m_UseUserName Then
                                strUsername = m_UserName
                                strPassword = m_EncrPassword
                            Else
                                strUsername = ServiceUserName
                                strPassword = EncryptedServicePassword
                            End If

                            ' False because there is no remote host to forward to.
                            Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPAcketBytes, strUsername, strPassword, False)
                        Else
                            m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "RemoveClientTagBroadcasts", New Object() {1, GUID, True}}))
                        End If

                    End If
                Catch ex As Exception

                End Try

            End If
        End If

    End Sub


    ''' <summary>
    ''' Applies the license gates and then queues the batch for WriteValuesProcess. A blocked write
    ''' is dropped, not queued, and the caller gets no signal.
    ''' </summary>
    Friend Sub WriteValues(TagsToWrite() As String, ValuesToWrite() As Object)
        ' The OPC client gate applies only to a local node; for remote nodes the license is judged
        ' from the poll reply in GetSyncValues.
        If m_CheckForOPCClientLicense Then
            If m_IsLocal Then
                If Not OPCClient_License Then
                    ' Logs the error only on the change to "missing" and sets the flag, so
                    ' repeated writes do not flood the log.
                    If Not m_SystemErrorOPCClientLicenseWrite Then
                        m_SystemErrorOPCClientLicenseWrite = True

                        LogSystemErrorWithStack(0, True, "License", "OPCClient", "OPCUA", 1, "OPC Client License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))

                    End If
                    ' Leaving here skips the queueing, so the write is lost.
                    Exit Sub
                Else
                    ' When the license is present again after an error, "Active" is logged once
                    ' and the flag is cleared.
                    If m_SystemErrorOPCClientLicenseWrite Then
                        LogSystemError(0, False, "License", "OPCClient", "OPCUA", 1, "OPC Client License Active.", False, False, "")
                        m_SystemErrorOPCClientLicenseWrite = False
                    End If
                End If
            End If
        End If
        ' The MQTT, Kafka and oBIX gates check the global license flags for local and remote nodes
        ' alike.
        If m_CheckForMQTTCliense Then
            If Not MQTT_License Then
                If Not m_SystemErrorMQTTLicenseWrite Then
                    m_SystemErrorMQTTLicenseWrite = True
                    LogSystemErrorWithStack(0, True, "License", "MQTT", "MQTT", 1, "MQTT License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))
                End If
                Exit Sub
            Else
                If m_SystemErrorMQTTLicenseWrite Then
                    LogSystemError(0, False, "License", "MQTT", "MQTT", 1, "MQTT License Active.", False, False, "")
                    m_SystemErrorMQTTLicenseWrite = False
                End If
            End If
        End If
        If m_CheckForKafkaLicense Then
            If Not Kafka_License Then
                If Not m_SystemErrorKafkaLicenseWrite Then
                    m_SystemErrorKafkaLicenseWrite = True
                    LogSystemErrorWithStack(0, True, "License", "Kafka", "Kafka", 1, "Kafka License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))
                End If
                Exit Sub
            Else
                If m_SystemErrorKafkaLicenseWrite Then
                    LogSystemError(0, False, "License", "Kafka", "Kafka", 1, "Kafka License Active.", False, False, "")
                    m_SystemErrorKafkaLicenseWrite = False
                End If
            End If
        End If
        If m_CheckForoBIXLicense Then
            If Not oBIX_License Then
                If Not m_SystemErrorObixLicenseWrite Then
                    m_SystemErrorObixLicenseWrite = True
                    LogSystemErrorWithStack(0, True, "License", "oBIX", "oBIX", 1, "oBIX License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))
                End If
                Exit Sub
            Else
                If m_SystemErrorObixLicenseWrite Then
                    LogSystemError(0, False, "License", "oBIX", "oBIX", 1, "oBIX License Active.", False, False, "")
                    m_SystemErrorObixLicenseWrite = False
                End If
            End If
        End If
        ' Writes are blocked only when all three of WebHMI_License, REST_License and
        ' UIEngine_License are missing; any one of them lets writes through.
        If m_CheckForWebHMILicense Then
            If m_IsLocal Then
                ' Not binds tighter than And here, so each license is negated before the three are
                ' combined.
                If Not WebHMI_License And Not REST_License And Not UIEngine_License Then
                    If Not m_SystemErrorWebHMILicenseWrite Then
                        m_SystemErrorWebHMILicenseWrite = True
                        LogSystemErrorWithStack(0, True, "License", "Web", "License", 1, "UI Engine and Web HMI License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))
                    End If
                    Exit Sub
                Else
                    If m_SystemErrorWebHMILicenseWrite Then
                        LogSystemError(0, False, "License", "Web", "License", 1, "License Active.", False, False, "")
                        m_SystemErrorWebHMILicenseWrite = False
                    End If
                End If
            End If
        End If
        ' WriteValuesProcess holds the same lock while draining, so a batch is never added halfway
        ' through a drain.
        SyncLock m_ClientTagWriteValues
            m_ClientTagWriteValues.Enqueue(New ClassClientTagWriteValues(TagsToWrite, ValuesToWrite))
        End SyncLock
    End Sub


    ''' <summary>
    ''' Same license gates as WriteValues, for one value whose OPC UA write transaction and optional
    ''' write-tags result slot must be completed later by WriteValuesProcess.
    ''' </summary>
    Friend Sub WriteValueWithGuid(TagToWrite As String, ValueToWrite As Object, locOPCUAWriteData As ClassOPCUAWriteData, UseWriteTagsResult As Boolean, writeTagsIndex As Integer, writeTagsGuid As String)
        ' Of the gates, only the OPC client one completes the caller's transaction, with status
        ' &H81100000, and sets result code 22. The other gates return without invoking the
        ' callback or SetWriteTagsResult.
        If m_CheckForOPCClientLicense Then
            If m_IsLocal Then
                If Not OPCClient_License Then
                    If Not m_SystemErrorOPCClientLicenseWrite Then
                        m_SystemErrorOPCClientLicenseWrite = True

                        LogSystemErrorWithStack(0, True, "License", "OPCClient", "OPCUA", 1, "OPC Client License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))
                    End If

                    Try
                        ' okToUse decides whether the transaction callback can be invoked at all.
                        ' Any exception from the callback is swallowed so that the result code is
                        ' still set.
                        If locOPCUAWriteData.okToUse Then
                            CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, CType(&H81100000UI, StatusCode), False)
                        End If
                    Catch ex As Exception

                    End Try
                    SetWriteTagsResult(UseWriteTagsResult, writeTagsGuid, writeTagsIndex, 22)
                    Exit Sub
                Else
                    If m_SystemErrorOPCClientLicenseWrite Then
                        LogSystemError(0, False, "License", "OPCClient", "OPCUA", 1, "OPC Client License Active.", False, False, "")
                        m_SystemErrorOPCClientLicenseWrite = False
                    End If
                End If
            End If
        End If
        If m_CheckForMQTTCliense Then
            If Not MQTT_License Then
                If Not m_SystemErrorMQTTLicenseWrite Then
                    m_SystemErrorMQTTLicenseWrite = True
                    LogSystemErrorWithStack(0, True, "License", "MQTT", "MQTT", 1, "MQTT License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))
                End If
                Exit Sub
            Else
                If m_SystemErrorMQTTLicenseWrite Then
                    LogSystemError(0, False, "License", "MQTT", "MQTT", 1, "MQTT License Active.", False, False, "")
                    m_SystemErrorMQTTLicenseWrite = False
                End If
            End If
        End If
        If m_CheckForKafkaLicense Then
            If Not Kafka_License Then
                If Not m_SystemErrorKafkaLicenseWrite Then
                    m_SystemErrorKafkaLicenseWrite = True
                    LogSystemErrorWithStack(0, True, "License", "Kafka", "Kafka", 1, "Kafka License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))
                End If
                Exit Sub
            Else
                If m_SystemErrorKafkaLicenseWrite Then
                    LogSystemError(0, False, "License", "Kafka", "Kafka", 1, "Kafka License Active.", False, False, "")
                    m_SystemErrorKafkaLicenseWrite = False
                End If
            End If
        End If
        If m_CheckForoBIXLicense Then
            If Not oBIX_License Then
                If Not m_SystemErrorObixLicenseWrite Then
                    m_SystemErrorObixLicenseWrite = True
                    LogSystemErrorWithStack(0, True, "License", "oBIX", "oBIX", 1, "oBIX License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))
                End If
                Exit Sub
            Else
                If m_SystemErrorObixLicenseWrite Then
                    LogSystemError(0, False, "License", "oBIX", "oBIX", 1, "oBIX License Active.", False, False, "")
                    m_SystemErrorObixLicenseWrite = False
                End If
            End If
        End If
        If m_CheckForWebHMILicense Then
            If m_IsLocal Then
                If Not WebHMI_License And Not REST_License And Not UIEngine_License Then
                    If Not m_SystemErrorWebHMILicenseWrite Then
                        m_SystemErrorWebHMILicenseWrite = True
                        LogSystemErrorWithStack(0, True, "License", "Web", "License", 1, "UI Engine and Web HMI License Disabled, cannot write to Tags without a license.", False, False, "", New StackFrame(0, True))
                    End If
                    Exit Sub
                Else
                    If m_SystemErrorWebHMILicenseWrite Then
                        LogSystemError(0, False, "License", "Web", "License", 1, "License Active.", False, False, "")
                        m_SystemErrorWebHMILicenseWrite = False
                    End If
                End If
            End If
        End If

        ' Queued with its transaction data so that WriteValuesProcess can answer the OPC UA caller
        ' once it decides the outcome.
        SyncLock m_WritesWithGuid
            m_WritesWithGuid.Enqueue(New ClassWriteWithGuid(TagToWrite, ValueToWrite, locOPCUAWriteData, UseWriteTagsResult, writeTagsIndex, writeTagsGuid))
        End SyncLock
    End Sub


    ''' <summary>
    ''' Runs first on each tick. It drains both write queues, answers each GUID write's caller, and
    ''' sends all tags as one batch through the path that suits a local node, a localhost-relayed
    ''' host, or a remote node at the negotiated version.
    ''' </summary>
    Friend Sub WriteValuesProcess()
        Try
            ' Count is read without locks as a cheap early exit; the queues are drained under
            ' their locks below.
            If m_ClientTagWriteValues.Count > 0 Or m_WritesWithGuid.Count > 0 Then
                Dim TagsToWrite As New List(Of String)
                Dim WriteValues As New List(Of Object)

                ' GUID writes are drained first, so their tags come before the plain batch tags in
                ' the combined arrays.
                If m_WritesWithGuid.Count > 0 Then
                    SyncLock m_WritesWithGuid

                        ' A local node hands GUID writes to WriteTagValuesWithGuid in one call. A
                        ' remote node merges them into the plain batch and answers their callers
                        ' here.
                        If m_IsLocal Then
                            Dim TagsToWrite2 As New List(Of String)
                            Dim WriteValues2 As New List(Of Object)
                            Dim OPCUAWriteData As New List(Of ClassOPCUAWriteData)

                            ' With the runtime running, every queued GUID write goes out in one
                            ' local call. The three lists stay parallel, so index i of each refers
                            ' to the same queued write.
                            If m_RuntimeStatus Then
                                Do While m_WritesWithGuid.Count > 0
                                    Dim objWithGuid = Nothing
                                    Call m_WritesWithGuid.TryDequeue(objWithGuid)

                                    Dim locWriteWithGuid = CType(objWithGuid, ClassWriteWithGuid)
                                    TagsToWrite2.Add(locWriteWithGuid.TagToWrite)
                                    WriteValues2.Add(locWriteWithGuid.ValueToWrite)
                                    OPCUAWriteData.Add(locWriteWithGuid.TheOPCUAWriteData)
                                Loop

                                ' Locally, blank credentials are sent when m_UseUserName is False,
                                ' unlike the remote paths, which fall back to the service account.
                                Dim strUsername As String = "", strPassword As String = ""
                                If m_UseUserName Then
                                    strUsername = m_UserName
                                    strPassword = m_EncrPassword
                                End If

                                WriteTagValuesWithGuid(strUsername, strPassword, TagsToWrite2.ToArray, WriteValues2.ToArray, OPCUAWriteData.ToArray, True)

                            Else
                                ' Runtime down on a local node: each GUID write is answered at
                                ' once with status &H80310000 and result code 23 and is not sent.
                                Do While m_WritesWithGuid.Count > 0
                                    Try
                                        Dim objWithGuid = Nothing
                                        Call m_WritesWithGuid.TryDequeue(objWithGuid)

                                        Dim locWriteWithGuid = CType(objWithGuid, ClassWriteWithGuid)
                                        Dim locOPCUAWriteData = locWriteWithGuid.TheOPCUAWriteData

                                        ' Each dequeued item is handled in its own Try, so a
                                        ' failing callback does not stop the rest of the queue
                                        ' from draining.
                                        If locOPCUAWriteData.okToUse Then
                                            CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, CType(&H80310000UI, StatusCode), False)

                                        End If
                                        If locOPCUAWriteData.UseWriteTagsResult Then
                                            SetWriteTagsResult(locOPCUAWriteData.UseWriteTagsResult, locOPCUAWriteData.writeTagsGuid, locOPCUAWriteData.writeTagsIndex, 23)
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Loop
                            End If
                        Else
                            ' Remote node: each GUID write's tag and value join the batch sent
                            ' below, whatever the runtime state.
                            Do While m_WritesWithGuid.Count > 0
                                Dim objWithGuid = Nothing
                                Call m_WritesWithGuid.TryDequeue(objWithGuid)

                                Dim locWriteWithGuid = CType(objWithGuid, ClassWriteWithGuid)
                                TagsToWrite.Add(locWriteWithGuid.TagToWrite)
                                WriteValues.Add(locWriteWithGuid.ValueToWrite)
                                ' With the runtime up and a version known, success (status 0,
                                ' result 0) is reported at this point, before the batch below is
                                ' sent. The outcome of that send does not reach these callbacks.
                                If m_RuntimeStatus And m_NodeOPCSystemsVersion > 0 Then
                                    Try
                                        Dim locOPCUAWriteData = locWriteWithGuid.TheOPCUAWriteData

                                        If locOPCUAWriteData.okToUse Then
                                            CType(CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, CType(0UI, StatusCode), False)


                                        End If
                                        If locOPCUAWriteData.UseWriteTagsResult Then
                                            SetWriteTagsResult(locOPCUAWriteData.UseWriteTagsResult, locOPCUAWriteData.writeTagsGuid, locOPCUAWriteData.writeTagsIndex, 0)
                                        End If

                                        ' Skips the failure report below for this item; the Catch
                                        ' also continues, so a failing callback never falls
                                        ' through to a second report.
                                        Continue Do
                                    Catch
                                        Continue Do
                                    End Try


                                End If
                                ' Runtime down or no version: the caller gets status &H80310000
                                ' and result code 23. The tag stays in TagsToWrite, but the send
                                ' further down requires the runtime, so it is not sent either.
                                Dim locOPCUAWriteData2 = locWriteWithGuid.TheOPCUAWriteData
                                Try
                                    If locOPCUAWriteData2.okToUse Then
                                        CType(CType(locOPCUAWriteData2.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(locOPCUAWriteData2.operationHandle, CType(locOPCUAWriteData2.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, CType(&H80310000UI, StatusCode), False)


                                    End If
                                Catch
                                End Try

                                If locOPCUAWriteData2.UseWriteTagsResult Then
                                    SetWriteTagsResult(locOPCUAWriteData2.UseWriteTagsResult, locOPCUAWriteData2.writeTagsGuid, locOPCUAWriteData2.writeTagsIndex, 23)
                                End If
                            Loop
                        End If
                    End SyncLock
                    ' With the runtime down, the method leaves after draining the GUID writes.
                    ' Plain writes stay queued for a later tick, and the collected batch is
                    ' discarded.
                    If Not m_RuntimeStatus Then
                        Exit Sub
                    End If

                End If
                ' Plain writes are drained whether or not the runtime is up. If it is down, the
                ' send below is skipped, so these batches are dropped.
                If m_ClientTagWriteValues.Count > 0 Then
                    SyncLock m_ClientTagWriteValues
                        Do While m_ClientTagWriteValues.Count > 0
                            Dim objTagWriteValues = Nothing
                            Call m_ClientTagWriteValues.TryDequeue(objTagWriteValues)

                            Dim locTagWriteValues = CType(objTagWriteValues, ClassClientTagWriteValues)
                            ' AddRange on both lists keeps tags and values aligned, provided each
                            ' queued batch has arrays of equal length.
                            TagsToWrite.AddRange(locTagWriteValues.TagsToWrite)
                            WriteValues.AddRange(locTagWriteValues.ValuesToWrite)
                        Loop
                    End SyncLock
                End If
                ' Nothing is sent without at least one tag, a negotiated version and a running
                ' runtime.
                If TagsToWrite.Count > 0 Then
                    If m_NodeOPCSystemsVersion >= 1 Then

                        If m_RuntimeStatus Then
                            Try
                                ' In-process call. The last element of the parameter array is True
                                ' here and False on the localhost-relayed path.
                                If m_IsLocal Then
                                    ' Credentials are sent only when m_UseUserName is set;
                                    ' otherwise both are blank.
                                    If m_UseUserName Then
                                        OASNetwork.SecureLocalOPCSystems(New Object() {1, "SecureWriteTagValues", New Object() {1, m_UserName, m_EncrPassword, TagsToWrite.ToArray, WriteValues.ToArray, True}})
                                    Else
                                        OASNetwork.SecureLocalOPCSystems(New Object() {1, "SecureWriteTagValues", New Object() {1, "", "", TagsToWrite.ToArray, WriteValues.ToArray, True}})
                                    End If
                                ElseIf m_NetworkNode.ToLower() = "localhost" Then
                                    ' A local machine relaying to a remote SCADA host goes through
                                    ' OASNetwork.SecureWCFOPCSystems with the host prefix, not
                                    ' through m_OPCWCF.
                                    Dim WriteParams(5) As Object
                                    WriteParams(0) = 1
                                    Dim strLocalUsername As String = ""
                                    Dim strLocalPassword As String = ""
                                    If m_UseUserName Then
                                        strLocalUsername = m_UserName
                                        strLocalPassword = m_EncrPassword
                                    Else
                                        strLocalUsername = ModuleCommon.ServiceUserName
                                        strLocalPassword = ModuleCommon.EncryptedServicePassword
                                    End If
                                    ' Below version 311 the user name and encrypted password are
                                    ' sent as they are. From 311 the user field is blank and the
                                    ' password field carries ABFunctions.ComputeABAsString of the
                                    ' two.
                                    If m_NodeOPCSystemsVersion < 311 Then
                                        WriteParams(1) = strLocalUsername
                                        WriteParams(2) = strLocalPassword
                                    Else
                                        WriteParams(1) = ""
                                        WriteParams(2) = ABFunctions.ComputeABAsString(strLocalUsername, strLocalPassword)
                                    End If
                                    WriteParams(3) = TagsToWrite.ToArray
                                    WriteParams(4) = WriteValues.ToArray
                                    WriteParams(5) = False
                                    OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "SecureWriteTagValues", WriteParams}), False, False, False, "", "", "")
                                Else
                                    ' Only this remote-node path resets the connection on failure.
                                    ' Errors on the local and localhost paths are swallowed by the
                                    ' outer Try without any reset.
                                    Try
                                        If m_NodeOPCSystemsVersion > 0 Then
                                            ' From version 300 the batch goes out as a protobuf
                                            ' Write_Tag_Values payload in an OASPacket with
                                            ' command 361. Versions 1 to 299 use the object-array
                                            ' "SecureWriteTagValues" call.
                                            If m_NodeOPCSystemsVersion >= 300 Then

                                                Dim DataStream As New MemoryStream()
                                                Dim WriteValue As New Write_Tag_Values With {.Version = 1}
                                                Dim strWriteUsername As String = ""
                                                Dim strWritePassword As String = ""
                                                If m_UseUserName Then
                                                    strWriteUsername = m_UserName
                                                    strWritePassword = m_EncrPassword
                                                Else
                                                    strWriteUsername = ModuleCommon.ServiceUserName
                                                    strWritePassword = ModuleCommon.EncryptedServicePassword
                                                End If

                                                ' Same credential rule as the localhost path, except
                                                ' that from version 311 with no remote host both
                                                ' payload fields stay unset. The plain credentials
                                                ' still go to SecureBrilaRel.
                                                If m_NodeOPCSystemsVersion < 311 Then
                                                    WriteValue.UserName = strWriteUsername
                                                    WriteValue.EncryptedPassword = strWritePassword
                                                Else
                                                    If m_RemoteSCADAHostName <> "" Then
                                                        WriteValue.UserName = ""
                                                        WriteValue.EncryptedPassword = ABFunctions.ComputeABAsString(strWriteUsername, strWritePassword)
                                                    End If
                                                End If
                                                WriteValue.TagNames = TagsToWrite.ToArray
                                                ' One OAS_Value per value, sized from WriteValues.
                                                ' This relies on TagsToWrite and WriteValues having
                                                ' grown in step.
                                                Dim OASValues(WriteValues.Count - 1) As OAS_Value
                                                For i = 0 To OASValues.Length - 1
                                                    OASValues(i) = New OAS_Value(WriteValues(i))
                                                Next
                                                WriteValue.OASValues = OASValues

                                                ProtoBuf.Serializer.Serialize(Of Write_Tag_Values)(DataStream, WriteValue)
                                                Dim ReadBytesProto = DataStream.ToArray()

                                                Dim DataCommandStream As New MemoryStream()
                                                Dim OASPAcket As New OASPacket
                                                ' The packet is routed to the remote host only when
                                                ' one is configured; otherwise version 1 addresses
                                                ' the node itself.
                                                If m_RemoteSCADAHostName <> "" Then
                                                    OASPAcket.Version = 2
                                                    OASPAcket.LDCMode = 1
                                                    OASPAcket.LDCHost = m_RemoteSCADAHostName
                                                Else
                                                    OASPAcket.Version = 1
                                                End If
                                                OASPAcket.CommandNumber = 361

                                                OASPAcket.DataAsBytes = ReadBytesProto
                                                ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                                                Dim OASPacketBytes = DataCommandStream.ToArray()


                                                ' The reply is not inspected, so a write rejected by
                                                ' the node is not reported anywhere here.
                                                Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPacketBytes, strWriteUsername, strWritePassword, m_RemoteSCADAHostName <> "")
                                            Else
                                                ' The legacy call differs only in the host prefix
                                                ' and in the choice between caller and service
                                                ' credentials.
                                                If m_RemoteSCADAHostName <> "" Then
                                                    If m_UseUserName Then
                                                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "SecureWriteTagValues", New Object() {1, m_UserName, m_EncrPassword, TagsToWrite.ToArray, WriteValues.ToArray}}))
                                                    Else
                                                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "SecureWriteTagValues", New Object() {1, ModuleCommon.ServiceUserName, ModuleCommon.EncryptedServicePassword, TagsToWrite.ToArray, WriteValues.ToArray}}))
                                                    End If
                                                Else
                                                    If m_UseUserName Then
                                                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "SecureWriteTagValues", New Object() {1, m_UserName, m_EncrPassword, TagsToWrite.ToArray, WriteValues.ToArray}}))
                                                    Else
                                                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "SecureWriteTagValues", New Object() {1, ModuleCommon.ServiceUserName, ModuleCommon.EncryptedServicePassword, TagsToWrite.ToArray, WriteValues.ToArray}}))
                                                    End If
                                                End If
                                            End If

                                        End If
                                    Catch ex As Exception
                                        ' Clearing the connection and both versions makes the next
                                        ' tick reconnect through GetZalreZoAsync. The batch that
                                        ' failed is not retried.
                                        m_OPCWCF = Nothing
                                        m_BaseOPCSystemsVersion = 0
                                        m_NodeOPCSystemsVersion = 0
                                        m_ClientIDNumber = 0
                                        m_RuntimeStatus = False
                                    End Try
                                End If

                                m_LastIndexInProcessValuesStep29 = 21

                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only this outermost handler logs, and only when module-level m_LogErrors is set.
            If m_LogErrors Then
                LogError("ClassClientTags: WriteValues: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Hands over and clears everything buffered since the last call, as a flat array of five-entry
    ''' records. With sendOnlyLatest, only the newest record per tag is kept, in the order those
    ''' newest records arrived.
    ''' </summary>
    Friend Function GetValues(sendOnlyLatest As Boolean) As Object()
        Dim ValuesToReturn(-1) As Object
        ' While inactive, buffered values are thrown away so that stale data is not delivered
        ' after a later StartData; the caller gets an empty array.
        If Not m_Active Then

            SyncLock m_ValuesList
                If m_ValuesList.Count > 0 Then
                    m_ValuesList.Clear()
                End If
            End SyncLock

            Return ValuesToReturn
        End If


        ' Copy and clear happen under one lock, so each record reaches exactly one caller, and
        ' records appended by the timer thread wait for the next call.
        SyncLock m_ValuesList
            If m_ValuesList.Count > 0 Then
                ' A zero-length array stays in place when the buffer is empty, so callers always
                ' get an array and never Nothing.
                ReDim ValuesToReturn(m_ValuesList.Count - 1)
                m_ValuesList.CopyTo(ValuesToReturn, 0)
                m_ValuesList.Clear()
            End If
        End SyncLock

        ' Deduplication runs over record positions, not over array entries.
        If sendOnlyLatest Then

            Dim TagIndexes As New Dictionary(Of String, Object)
            ' Every producer appends whole five-entry records, so the length divides exactly. For
            ' example, 15 entries give ValueCount 3.
            Dim ValueCount As Integer = CInt(ValuesToReturn.Length / 5)
            ' With ValueCount 0 this becomes an empty array and both loops below do nothing.
            Dim SendFromIndex(ValueCount - 1) As Boolean
            Dim HasDuplicates As Boolean = False
            Dim OASValuesCount As Integer = 0

            Dim CurrentTag As String
            Dim CurrentTagValue As Integer
            For i = 0 To ValueCount - 1
                CurrentTag = CType(ValuesToReturn(i * 5), String)
                ' A repeated tag cancels the earlier record and remembers the newer position. For
                ' records [A, B, A], position 0 is dropped and A then points to position 2.
                If TagIndexes.ContainsKey(CurrentTag) Then
                    CurrentTagValue = CType(TagIndexes(CurrentTag), Integer)
                    SendFromIndex(CurrentTagValue) = False
                    TagIndexes(CurrentTag) = i
                    HasDuplicates = True
                Else
                    ' Only the first sight of a tag counts towards the output size, so
                    ' OASValuesCount ends up as the number of distinct tags.
                    TagIndexes.Add(CurrentTag, i)
                    OASValuesCount += 1
                End If
                ' The current position is always kept for now; a later duplicate of the same tag
                ' turns it off.
                SendFromIndex(i) = True
            Next

            ' Without duplicates, the drained array is returned as it is, with no copying.
            If HasDuplicates Then
                ' For [A, B, A] this allocates 2 * 5 = 10 entries and copies B's record and then
                ' the second A record.
                Dim ReducedValuesToReturn(OASValuesCount * 5 - 1) As Object
                Dim OASValuesIndex As Integer = 0
                Dim CopyPosition As Integer
                For i = 0 To ValueCount - 1
                    If SendFromIndex(i) Then
                        CopyPosition = i * 5

                        ReducedValuesToReturn(OASValuesIndex * 5) = ValuesToReturn(CopyPosition)
                        ReducedValuesToReturn(OASValuesIndex * 5 + 1) = ValuesToReturn(CopyPosition + 1)
                        ReducedValuesToReturn(OASValuesIndex * 5 + 2) = ValuesToReturn(CopyPosition + 2)
                        ReducedValuesToReturn(OASValuesIndex * 5 + 3) = ValuesToReturn(CopyPosition + 3)
                        ReducedValuesToReturn(OASValuesIndex * 5 + 4) = ValuesToReturn(CopyPosition + 4)
                        OASValuesIndex += 1
                    End If
                Next
                Return ReducedValuesToReturn
            Else
                Return ValuesToReturn
            End If
        Else
            Return ValuesToReturn
        End If

    End Function

    ''' <summary>
    ''' Ignored while inactive; otherwise it only raises the flags, and the next tick sends an
    ''' all-tags refresh.
    ''' </summary>
    Friend Sub RefreshAllClientTagDataFromNetworkNode()


        If m_Active Then
            Call RefreshAllClientTagDataFromNetworkNodeProcess()
        End If

    End Sub

    ''' <summary>
    ''' Both flags are needed: Needed makes the tick send a refresh, and AllTags makes that refresh
    ''' resend every subscribed tag.
    ''' </summary>
    Private Sub RefreshAllClientTagDataFromNetworkNodeProcess()
        m_RefreshClientTagDataAllTags = True
        m_RefreshClientTagDataNeeded = True
    End Sub

    ''' <summary>
    ''' Queues tags for the timer thread. FullRefresh also forces a version recheck, but
    ''' GetZalreZoAsync only runs while the node version is below 1.
    ''' </summary>
    Friend Sub AddSourceTags(TagsToAdd() As String, FullRefresh As Boolean)

        ' The flag is only ever set here; GetZalreZoAsync clears it.
        If FullRefresh Then
            NeedsFullRefresh = True
        End If

        ' An empty array still records a FullRefresh request but queues nothing.
        If TagsToAdd.GetLength(0) >= 1 Then
            SyncLock m_ClientTagsToAddList
                Dim i As Integer, NextTagToAdd As String
                For i = 0 To TagsToAdd.GetLength(0) - 1
                    NextTagToAdd = TagsToAdd(i)
                    ' Skipping duplicates keeps the pending list a set, so adding the same tag
                    ' twice before a tick queues it once.
                    If Not m_ClientTagsToAddList.ContainsKey(NextTagToAdd) Then
                        m_ClientTagsToAddList.Add(NextTagToAdd, NextTagToAdd)
                    End If
                Next
            End SyncLock

        End If
    End Sub

    ''' <summary>
    ''' Moves pending tags into the subscribed set and queues each one for a partial refresh, but
    ''' only once the runtime's start delay has passed.
    ''' </summary>
    Private Sub AddSourceTagsProcess()

        ' Pending adds are held while OASRuntime.StartDelayCount is at or below StartDelayTarget.
        ' With a target of 5, a count of 5 keeps them queued and a count of 6 applies them.
        If m_ClientTagsToAddList.Count >= 1 AndAlso OASRuntime.StartDelayCount < OASRuntime.StartDelayTarget + 1L Then
            Exit Sub
        End If

        Dim KvPair As String
        ' Locks are taken in the class's usual order: the subscribed set, then the refresh list,
        ' then the pending list.
        If m_ClientTagsToAddList.Count >= 1 Then
            SyncLock m_colSourceTags
                SyncLock m_SourceTagsToRefresh
                    SyncLock m_ClientTagsToAddList
                        For Each KvPair In m_ClientTagsToAddList.Keys
                            If Not m_colSourceTags.ContainsKey(KvPair) Then
                                ' The first tag going into an empty set turns the coming refresh
                                ' into an all-tags refresh, so the node receives the whole list
                                ' rather than a partial update.
                                If m_colSourceTags.Count < 1 Then
                                    m_RefreshClientTagDataAllTags = True
                                End If


                                ' Tags already subscribed are not added again, but they are still
                                ' queued for refresh below.
                                m_colSourceTags.Add(KvPair, KvPair)

                            End If
                            ' ProcessValuesMaster sees this non-empty list and raises
                            ' m_RefreshClientTagDataNeeded on the same tick.
                            If Not m_SourceTagsToRefresh.ContainsKey(KvPair) Then
                                m_SourceTagsToRefresh.Add(KvPair, KvPair)
                            End If
                        Next
                        ' Cleared while its lock is held, so a tag added by a caller during this
                        ' loop waits in a later state instead of being lost.
                        m_ClientTagsToAddList.Clear()
                    End SyncLock
                End SyncLock
            End SyncLock
        End If

    End Sub


    ''' <summary>
    ''' Only queues the names; the subscribed set changes on the next tick.
    ''' </summary>
    Friend Sub RemoveSourceTags(TagsToRemove() As String)
        SyncLock m_ClientTagsToRemoveList
            For Each KvPair In TagsToRemove
                If Not m_ClientTagsToRemoveList.ContainsKey(KvPair) Then
                    m_ClientTagsToRemoveList.Add(KvPair, KvPair)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes tags only from the local set. No message goes to the node here; the removed tags are
    ''' simply left out of the next all-tags refresh.
    ''' </summary>
    Private Sub RemoveSourceTagsProcess()

        If m_ClientTagsToRemoveList.Count >= 1 Then
            Dim KvPair As String
            SyncLock m_colSourceTags
                SyncLock m_ClientTagsToRemoveList
                    ' With nothing subscribed, the pending list is just discarded.
                    If m_colSourceTags.Count > 0 Then
                        For Each KvPair In m_ClientTagsToRemoveList.Keys
                            If m_colSourceTags.ContainsKey(KvPair) Then
                                m_colSourceTags.Remove(KvPair)
                            End If
                        Next
                    End If

                    ' Pending removals are cleared even for names that were not subscribed.
                    m_ClientTagsToRemoveList.Clear()
                End SyncLock
            End SyncLock

        End If
    End Sub

    ''' <summary>
    ''' Each call replaces any keep-list still pending, so only the latest one takes effect.
    ''' </summary>
    Friend Sub RemoveAllTagsExcept(TagsToKeep() As String)
        SyncLock m_ClientTagsToRemoveExceptList
            ' The earlier pending list is dropped, not merged.
            m_ClientTagsToRemoveExceptList.Clear()
            For Each KvPair In TagsToKeep
                If Not m_ClientTagsToRemoveExceptList.ContainsKey(KvPair) Then
                    m_ClientTagsToRemoveExceptList.Add(KvPair, KvPair)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the whole subscription with the keep-list and forces an all-tags refresh. It runs
    ''' after RemoveSourceTagsProcess and before AddSourceTagsProcess on each tick.
    ''' </summary>
    Private Sub RemoveAllTagsExceptProcess()
        ' An empty keep-list is ignored, so calling RemoveAllTagsExcept with no tags leaves the
        ' subscription unchanged.
        If m_ClientTagsToRemoveExceptList.Count >= 1 Then
            Dim KvPair As String, ListOfTagsToKeep As New List(Of String)

            SyncLock m_colSourceTags
                ' The set is cleared and rebuilt while its lock is held, so other threads never
                ' see it half-built.
                m_colSourceTags.Clear()
                ' Pending partial refreshes are dropped because the all-tags refresh flagged below
                ' covers every kept tag.
                SyncLock m_SourceTagsToRefresh
                    m_SourceTagsToRefresh.Clear()
                End SyncLock
                SyncLock m_ClientTagsToRemoveExceptList
                    ' Duplicates cannot occur here, since the keep-list is keyed by name and the
                    ' set was just cleared.
                    For Each KvPair In m_ClientTagsToRemoveExceptList.Keys
                        If Not m_colSourceTags.ContainsKey(KvPair) Then
                            m_colSourceTags.Add(KvPair, KvPair)
                        End If

                        ListOfTagsToKeep.Add(KvPair)

                    Next

                    m_ClientTagsToRemoveExceptList.Clear()
                End SyncLock
            End SyncLock

            ' Both flags are raised so that the node receives the new, complete tag list.
            m_RefreshClientTagDataAllTags = True
            m_RefreshClientTagDataNeeded = True
        End If
    End Sub

    ''' <summary>
    ''' With SetBaseAsBad True, builds one bad-quality record per subscribed tag, appends the
    ''' records to m_ValuesList and returns Nothing. With False, no records are built, so an empty
    ''' array is returned.
    ''' </summary>
    Friend Function SetBadQualityForNetworkNode(SetBaseAsBad As Boolean) As Object()

        Dim ReturnSets As New List(Of Object)

        Try
            SyncLock m_colSourceTags
                If m_colSourceTags.Count > 0 Then
                    Dim SourceTagKeysVar As String
                    For Each SourceTagKeysVar In m_colSourceTags.Keys
                        ' Records are produced only in the True case. The loop still walks the set
                        ' when the flag is False but adds nothing.
                        If SetBaseAsBad Then
                            If m_NeedsNetworkPathForTags Then
                                ReturnSets.Add(m_NetworkPathForTags & SourceTagKeysVar)
                            Else
                                ReturnSets.Add(SourceTagKeysVar)
                            End If

                            ' Record layout matches polled records: prefixed name, value Nothing,
                            ' quality False, the current local time, and OPC quality 8.
                            ReturnSets.Add(Nothing)
                            ReturnSets.Add(False)
                            ReturnSets.Add(DateTime.Now)
                            ReturnSets.Add(8)
                        End If
                    Next
                End If
            End SyncLock
        Catch ex As Exception

        End Try

        ' Appending to the shared buffer is what actually delivers the bad quality to the next
        ' GetValues call.
        If SetBaseAsBad Then
            If ReturnSets.Count > 0 Then
                SyncLock m_ValuesList
                    m_ValuesList.AddRange(ReturnSets)
                End SyncLock
            End If
        Else
            ' Reached only with SetBaseAsBad False, where the list is always empty.
            Return ReturnSets.ToArray
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Polls the node once for changed values, checks the reply against license gates and the
    ''' echoed client identity, and appends accepted values to m_ValuesList. A missing reply leads
    ''' to a runtime check and, when needed, an all-tags refresh.
    ''' </summary>
    Private Sub GetSyncValues()

        Dim DoSetTagsToBad As Boolean

        ' A local node is polled even with no subscribed tags. Its reply is then read but yields
        ' no values, because ValueCount is forced to 0 below.
        If (m_colSourceTags.Count >= 1 Or m_IsLocal) Then

            DoSetTagsToBad = False
            ' Default item size for the legacy reply layout; it is reset from each record's type
            ' version.
            Dim TagValueItemSize As Integer = 4, InstanceGUID As String

            Try

                ' This instance ID must be built exactly as in RefreshClientTagData,
                ' GetZalreZoAsync and RemoveService. The node keys the subscription
                ' by it, and the reply's echoed ID is compared with it below. When
                ' m_InstanceGUIDToUse is empty, the ID includes the user name and encrypted
                ' password, so changing either one yields a different subscription key.
                If m_InstanceGUIDToUse = "" Then
                    InstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                Else
                    InstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                End If
                If m_IsMQTT Then
                    InstanceGUID &= "OAS_MQTT_OAS"
                End If
                ' Node versions 17 and below are never polled.
                If m_NodeOPCSystemsVersion > 17 Then
                    Try
                        Dim Results() As Object = Nothing, TypeVersion As Integer
                        Dim clientValuesData As Client_Tag_Data = Nothing

                        Dim ProtobufUsed As Boolean = False

                        ' The request form depends on the path: in-process for a local node,
                        ' protobuf from version 300, object arrays for 128 to 299. A remote node
                        ' below 128 sends nothing, leaves Results Nothing, and falls into the
                        ' no-reply branch.
                        If m_IsLocal Then
                            ' The "A" command carries the client number in place of the text ID.
                            ' It is used only from version 273 and only when m_UseClientIDAsNumber
                            ' is set. The last parameter asks for format 3 from version 250,
                            ' otherwise 1.
                            If m_NodeOPCSystemsVersion >= 273 And m_UseClientIDAsNumber Then
                                Results = OASNetwork.SecureLocalOPCSystems(New Object() {1, "A", New Object() {1, m_ClientIDNumber, If(m_NodeOPCSystemsVersion >= 250, 3, 1)}})
                            Else
                                Results = OASNetwork.SecureLocalOPCSystems(New Object() {1, "SyncGetClientTagData", New Object() {1, InstanceGUID, If(m_NodeOPCSystemsVersion >= 250, 3, 1)}})
                            End If
                        ElseIf m_NodeOPCSystemsVersion >= 128 Then
                            If m_NodeOPCSystemsVersion >= 300 Then
                                ProtobufUsed = True
                                Dim DataStream As New MemoryStream()

                                ' Command 366 sends the client number in a Version_Int_Version
                                ' payload. Command 365 below sends the text instance ID in a
                                ' Version_GUID_Version payload. Both ask for client version 3.
                                If m_NodeOPCSystemsVersion >= 273 And m_UseClientIDAsNumber Then
                                    Dim WriteValue As New Version_Int_Version With {.Version = 1, .IntVal = m_ClientIDNumber, .ClientVersion = 3}

                                    ProtoBuf.Serializer.Serialize(Of Version_Int_Version)(DataStream, WriteValue)
                                    Dim ReadBytesProto = DataStream.ToArray()

                                    Dim DataCommandStream As New MemoryStream()
                                    Dim OASPAcket As New OASPacket
                                    If m_RemoteSCADAHostName <> "" Then
                                        OASPAcket.Version = 2
                                        OASPAcket.LDCMode = 1
                                        OASPAcket.LDCHost = m_RemoteSCADAHostName
                                    Else
                                        OASPAcket.Version = 1
                                    End If

                                    OASPAcket.CommandNumber = 366

                                    OASPAcket.DataAsBytes = ReadBytesProto
                                    ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                                    Dim OASPacketBytes = DataCommandStream.ToArray()

                                    Dim strUserName As String = ""
                                    Dim strPassword As String = ""
                                    If m_UseUserName Then
                                        strUserName = m_UserName
                                        strPassword = m_EncrPassword
                                    Else
                                        strUserName = ModuleCommon.ServiceUserName
                                        strPassword = ModuleCommon.EncryptedServicePassword
                                    End If

                                    Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPacketBytes, strUserName, strPassword, m_RemoteSCADAHostName <> "")

                                    ' An empty or unparsable reply throws, which the outer handler
                                    ' turns into a full reset.
                                    clientValuesData = ProtoBuf.Serializer.Deserialize(Of Client_Tag_Data)(New MemoryStream(ReturnBytes))

                                Else
                                    Dim WriteValue As New Version_GUID_Version With {.Version = 1, .InstanceGUID = InstanceGUID, .ClientVersion = 3}

                                    ProtoBuf.Serializer.Serialize(Of Version_GUID_Version)(DataStream, WriteValue)
                                    Dim ReadBytesProto = DataStream.ToArray()

                                    Dim DataCommandStream As New MemoryStream()
                                    Dim OASPAcket As New OASPacket
                                    If m_RemoteSCADAHostName <> "" Then
                                        OASPAcket.Version = 2
                                        OASPAcket.LDCMode = 1
                                        OASPAcket.LDCHost = m_RemoteSCADAHostName
                                    Else
                                        OASPAcket.Version = 1
                                    End If

                                    OASPAcket.CommandNumber = 365

                                    OASPAcket.DataAsBytes = ReadBytesProto
                                    ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                                    Dim OASPacketBytes = DataCommandStream.ToArray()

                                    Dim strWriteUsername As String = ""
                                    Dim strWritePassword As String = ""
                                    If m_UseUserName Then
                                        strWriteUsername = m_UserName
                                        strWritePassword = m_EncrPassword
                                    Else
                                        strWriteUsername = ModuleCommon.ServiceUserName
                                        strWritePassword = ModuleCommon.EncryptedServicePassword
                                    End If

                                    Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPacketBytes, strWriteUsername, strWritePassword, m_RemoteSCADAHostName <> "")

                                    clientValuesData = ProtoBuf.Serializer.Deserialize(Of Client_Tag_Data)(New MemoryStream(ReturnBytes))
                                End If

                            Else
                                ' Legacy requests to a remote host get the {2, 1, host, ""}
                                ' prefix; requests to the node itself use the plain {1, command,
                                ' params} form.
                                If m_RemoteSCADAHostName <> "" Then
                                    If m_NodeOPCSystemsVersion >= 273 And m_UseClientIDAsNumber Then
                                        Results = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "A", New Object() {1, m_ClientIDNumber, If(m_NodeOPCSystemsVersion >= 250, 3, 1)}})))
                                    Else
                                        Results = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "SyncGetClientTagData", New Object() {1, InstanceGUID, If(m_NodeOPCSystemsVersion >= 250, 3, 1)}})))
                                    End If

                                Else
                                    If m_NodeOPCSystemsVersion >= 273 And m_UseClientIDAsNumber Then
                                        Results = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "A", New Object() {1, m_ClientIDNumber, If(m_NodeOPCSystemsVersion >= 250, 3, 1)}})))
                                    Else
                                        Results = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "SyncGetClientTagData", New Object() {1, InstanceGUID, If(m_NodeOPCSystemsVersion >= 250, 3, 1)}})))
                                    End If
                                End If


                            End If

                        End If

                        ' A legacy reply counts when it is not Nothing; a protobuf reply counts
                        ' only when it is present with Version above 0. Anything else takes the
                        ' no-reply branch.
                        If (Not ProtobufUsed And Not Results Is Nothing) Or (ProtobufUsed And Not clientValuesData Is Nothing AndAlso clientValuesData.Version > 0) Then
                            m_ObjectValuesReceived = True
                            Dim ValueCount As Integer
                            ' Local, protobuf and version-250-or-later replies hold a single
                            ' record. Older replies carry a record count in Results(1), followed
                            ' by the records from Results(2) on.
                            If m_IsLocal Or ProtobufUsed Or m_NodeOPCSystemsVersion >= 250 Then
                                ValueCount = 1
                            Else
                                ' Results(0) is read into a local variable that nothing else uses;
                                ' only the count in Results(1) drives the loop.
                                Dim ResultsNum = CType(Results(0), Integer)
                                ValueCount = CType(Results(1), Integer)
                            End If


                            ' Without subscribed tags, nothing is copied, even from a reply that
                            ' holds values.
                            If m_colSourceTags.Count < 1 Then
                                ValueCount = 0
                            End If
                            If ValueCount > 0 Then


                                Dim locValuesList As New List(Of Object)
                                For ValueStep = 0 To ValueCount - 1

                                    ' Legacy record layout: 0 type version, 1 license number, 2
                                    ' packet type, 3 echoed client ID, 4 tag count, and tag data
                                    ' from index 5.
                                    Dim StartingMinIndex As Integer = 5
                                    DoSetTagsToBad = False
                                    Dim CurrentClientValue As Object()
                                    Dim typeVersionNumber As Integer, LicenseNumber As Integer, ProtoTypeVersion As Integer
                                    If Not ProtobufUsed Then
                                        ' For single-record replies, the reply itself is the
                                        ' record. For multi-record replies, record n is the nested
                                        ' array at Results(n + 2).
                                        If m_IsLocal Or m_NodeOPCSystemsVersion >= 250 Then
                                            CurrentClientValue = Results
                                        Else
                                            ' Example: with two records, the loop reads Results(2)
                                            ' and then Results(3).
                                            CurrentClientValue = CType(Results(ValueStep + 2), Object())
                                        End If

                                    End If

                                    If ProtobufUsed Then
                                        typeVersionNumber = clientValuesData.Version
                                        LicenseNumber = clientValuesData.LicenseNumber
                                        ProtoTypeVersion = clientValuesData.PacketType
                                    Else
                                        typeVersionNumber = CType(CurrentClientValue(0), Integer)
                                        LicenseNumber = CType(CurrentClientValue(1), Integer)
                                        ProtoTypeVersion = CType(CurrentClientValue(2), Integer)
                                    End If

                                    ' Type version 2 or above adds an OPC quality entry to each
                                    ' tag, giving five entries per tag instead of four.
                                    If typeVersionNumber >= 2 Then
                                        TagValueItemSize = 5
                                    Else
                                        TagValueItemSize = 4
                                    End If


                                    ' Each gate below only sets DoSetTagsToBad for this record and
                                    ' logs the change; none of them raises an error out of the
                                    ' poll.
                                    If m_CheckForOPCClientLicense Then
                                        If m_IsLocal Then
                                            If Not OPCClient_License Then
                                                If Not m_SystemErrorOPCClientLicense Then
                                                    m_SystemErrorOPCClientLicense = True

                                                    LogSystemErrorWithStack(0, True, "License", "OPCClient", "OPCUA", 1, "OPC Client License Disabled, cannot read to Tags without a license.", False, False, "", New StackFrame(0, True))

                                                End If
                                                DoSetTagsToBad = True
                                            Else
                                                If m_SystemErrorOPCClientLicense Then
                                                    LogSystemError(0, False, "License", "OPCClient", "OPCUA", 1, "OPC Client License Active.", False, False, "")
                                                    m_SystemErrorOPCClientLicense = False
                                                End If
                                            End If
                                        Else
                                            ' Above 16 the license number is read as bit flags,
                                            ' and bit value 256 decides the OPC client check. For
                                            ' example, 320 (256 + 64) passes both this check and
                                            ' the web check, while 272 (256 + 16) passes only this
                                            ' one.
                                            If LicenseNumber > 16 Then
                                                If LicenseNumber And 256 Then
                                                    If m_SystemErrorOPCClientLicense Then
                                                        LogSystemError(0, False, "License", "OPCClient", "OPCUA", 1, "OPC Client License Active.", False, False, "")
                                                        m_SystemErrorOPCClientLicense = False
                                                    End If
                                                Else
                                                    If Not m_SystemErrorOPCClientLicense Then
                                                        m_SystemErrorOPCClientLicense = True

                                                        LogSystemErrorWithStack(0, True, "License", "OPCClient", "OPCUA", 1, "OPC Client License Disabled, cannot read to Tags without a license.", False, False, "", New StackFrame(0, True))

                                                    End If
                                                    DoSetTagsToBad = True
                                                End If
                                            Else
                                                ' At 16 or below, only the listed values (0, 1, 3,
                                                ' 4, 5, 7, 8) block reads. This path neither logs
                                                ' nor changes the error flag.
                                                If LicenseNumber = 0 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 1 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 3 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 4 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 5 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 7 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 8 Then
                                                    DoSetTagsToBad = True
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' The MQTT, Kafka and oBIX read gates use the global license
                                    ' flags for local and remote nodes alike.
                                    If m_CheckForMQTTCliense Then

                                        If Not MQTT_License Then
                                            If Not m_SystemErrorMQTTLicense Then
                                                m_SystemErrorMQTTLicense = True

                                                LogSystemErrorWithStack(0, True, "License", "MQTT", "MQTT", 1, "MQTT License Disabled, cannot read to Tags without a license.", False, False, "", New StackFrame(0, True))

                                            End If
                                            DoSetTagsToBad = True
                                        Else
                                            If m_SystemErrorMQTTLicense Then
                                                LogSystemError(0, False, "License", "MQTT", "MQTT", 1, "MQTT License Active.", False, False, "")
                                                m_SystemErrorMQTTLicense = False
                                            End If
                                        End If
                                    End If

                                    If m_CheckForKafkaLicense Then
                                        If Not Kafka_License Then
                                            If Not m_SystemErrorKafkaLicense Then
                                                m_SystemErrorKafkaLicense = True

                                                LogSystemErrorWithStack(0, True, "License", "Kafka", "Kafka", 1, "Kafka License Disabled, cannot read to Tags without a license.", False, False, "", New StackFrame(0, True))

                                            End If
                                            DoSetTagsToBad = True
                                        Else
                                            If m_SystemErrorKafkaLicense Then
                                                LogSystemError(0, False, "License", "Kafka", "Kafka", 1, "Kafka License Active.", False, False, "")
                                                m_SystemErrorKafkaLicense = False
                                            End If
                                        End If
                                    End If

                                    If m_CheckForoBIXLicense Then
                                        If Not oBIX_License Then
                                            If Not m_SystemErrorObixLicense Then
                                                m_SystemErrorObixLicense = True

                                                LogSystemErrorWithStack(0, True, "License", "oBIX", "oBIX", 1, "oBIX License Disabled, cannot read to Tags without a license.", False, False, "", New StackFrame(0, True))

                                            End If
                                            DoSetTagsToBad = True
                                        Else
                                            If m_SystemErrorObixLicense Then
                                                LogSystemError(0, False, "License", "oBIX", "oBIX", 1, "oBIX License Active.", False, False, "")
                                                m_SystemErrorObixLicense = False
                                            End If
                                        End If
                                    End If

                                    ' A local node is blocked only when all three web-related
                                    ' licenses are missing, the same rule as the write gates.
                                    If m_CheckForWebHMILicense Then
                                        If m_IsLocal Then
                                            If Not WebHMI_License And Not REST_License And Not UIEngine_License Then
                                                If Not m_SystemErrorWebHMILicense Then
                                                    m_SystemErrorWebHMILicense = True

                                                    LogSystemErrorWithStack(0, True, "License", "Web", "License", 1, "UI Engine and Web HMI License Disabled, cannot read Tags without a license.", False, False, "", New StackFrame(0, True))

                                                End If

                                                DoSetTagsToBad = True
                                            Else
                                                If m_SystemErrorWebHMILicense Then
                                                    LogSystemError(0, False, "License", "Web", "License", 1, "License Active.", False, False, "")
                                                    m_SystemErrorWebHMILicense = False
                                                End If
                                            End If
                                        Else
                                            ' For remote nodes, bit value 64 of a license number
                                            ' above 16 decides the web check. At 16 or below, the
                                            ' listed values 0, 1, 5, 6, 9, 10, 12 and 14 block
                                            ' reads without logging.
                                            If LicenseNumber > 16 Then
                                                If LicenseNumber And 64 Then
                                                    If m_SystemErrorWebHMILicense Then
                                                        LogSystemError(0, False, "License", "WebHMI", "License", 1, "Web HMI License Active.", False, False, "")
                                                        m_SystemErrorWebHMILicense = False
                                                    End If
                                                Else
                                                    If Not m_SystemErrorWebHMILicense Then
                                                        m_SystemErrorWebHMILicense = True

                                                        LogSystemErrorWithStack(0, True, "License", "WebHMI", "License", 1, "Web HMI License Disabled, cannot read Tags without a license.", False, False, "", New StackFrame(0, True))

                                                    End If
                                                    DoSetTagsToBad = True
                                                End If
                                            Else
                                                If LicenseNumber = 0 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 1 Then
                                                    DoSetTagsToBad = True
                                                End If

                                                If LicenseNumber = 5 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 6 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 9 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 10 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 12 Then
                                                    DoSetTagsToBad = True
                                                End If
                                                If LicenseNumber = 14 Then
                                                    DoSetTagsToBad = True
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Inactive objects keep polling but copy nothing, so buffered
                                    ' values stay empty until StartData.
                                    If Not m_Active Then
                                        DoSetTagsToBad = True
                                    End If

                                    Dim tagsForValue As Integer
                                    ' A reply echoing another client's identity is ignored. The
                                    ' protobuf path checks the number or the text ID according to
                                    ' m_UseClientIDAsNumber alone, since it only runs from version
                                    ' 300.
                                    If ProtobufUsed Then
                                        If m_UseClientIDAsNumber Then
                                            If clientValuesData.ClientIDAsNumber <> m_ClientIDNumber Then
                                                DoSetTagsToBad = True
                                            End If
                                        Else
                                            ' The comparison uses the InstanceGUID built at the
                                            ' top of this method, so a credential change since the
                                            ' last refresh makes replies mismatch until the
                                            ' refresh under the new ID takes effect.
                                            If clientValuesData.InstanceGUID <> InstanceGUID Then
                                                DoSetTagsToBad = True
                                            End If
                                        End If
                                        If Not DoSetTagsToBad Then
                                            If clientValuesData.OASTagValues Is Nothing Then
                                                tagsForValue = 0
                                            Else
                                                tagsForValue = clientValuesData.OASTagValues.Length
                                            End If
                                        End If
                                    Else
                                        ' The legacy path compares the client number as text, and
                                        ' only where the request itself used the number (version
                                        ' 273 or above with the flag set).
                                        If m_NodeOPCSystemsVersion >= 273 And m_UseClientIDAsNumber Then
                                            If CType(CurrentClientValue(3), String) <> CType(m_ClientIDNumber, String) Then
                                                DoSetTagsToBad = True
                                            End If
                                        ElseIf CType(CurrentClientValue(3), String) <> InstanceGUID Then
                                            DoSetTagsToBad = True
                                        End If
                                        If Not DoSetTagsToBad Then
                                            tagsForValue = CType(CurrentClientValue(4), Integer)

                                        End If
                                    End If


                                    ' A record announcing zero tags is skipped like a rejected
                                    ' one.
                                    If Not DoSetTagsToBad AndAlso tagsForValue < 1 Then
                                        DoSetTagsToBad = True
                                    End If


                                    ' DoSetTagsToBad only stops this record's values from being
                                    ' copied. Nothing in this method writes bad-quality records;
                                    ' that happens in ProcessValuesMaster through
                                    ' SetBadQualityForNetworkNode.
                                    If Not DoSetTagsToBad Then

                                        ' Every tag yields exactly five output entries whatever
                                        ' the reply format, which keeps m_ValuesList in the fixed
                                        ' record shape that GetValues relies on.
                                        For StepTwo As Integer = 0 To tagsForValue - 1
                                            If ProtobufUsed Then
                                                If m_NeedsNetworkPathForTags Then
                                                    locValuesList.Add(m_NetworkPathForTags & clientValuesData.OASTagValues(StepTwo).TagName)
                                                Else
                                                    locValuesList.Add(clientValuesData.OASTagValues(StepTwo).TagName)
                                                End If


                                                locValuesList.Add(clientValuesData.OASTagValues(StepTwo).OASValue.GetValue)
                                                locValuesList.Add(clientValuesData.OASTagValues(StepTwo).Quality)
                                                locValuesList.Add(clientValuesData.OASTagValues(StepTwo).Timestamp)
                                                locValuesList.Add(clientValuesData.OASTagValues(StepTwo).OPCQuality)
                                            Else
                                                ' Legacy offsets: with item size 5, tag 0 sits at 5
                                                ' to 9 and tag 1 at 10 to 14. With item size 4, tag
                                                ' 1 starts at 9.
                                                If m_NeedsNetworkPathForTags Then
                                                    locValuesList.Add(m_NetworkPathForTags & CType(CurrentClientValue(StartingMinIndex + StepTwo * TagValueItemSize), String))
                                                Else
                                                    locValuesList.Add(CurrentClientValue(StartingMinIndex + StepTwo * TagValueItemSize))
                                                End If
                                                locValuesList.Add(CurrentClientValue(StartingMinIndex + StepTwo * TagValueItemSize + 1))
                                                locValuesList.Add(CurrentClientValue(StartingMinIndex + StepTwo * TagValueItemSize + 2))
                                                locValuesList.Add(CurrentClientValue(StartingMinIndex + StepTwo * TagValueItemSize + 3))
                                                ' Four-entry legacy items have no OPC quality, so 0
                                                ' is filled in to keep the fifth slot.
                                                If typeVersionNumber >= 2 Then
                                                    locValuesList.Add(CurrentClientValue(StartingMinIndex + StepTwo * TagValueItemSize + 4))
                                                Else
                                                    locValuesList.Add(0)
                                                End If
                                            End If

                                        Next


                                    End If

                                Next

                                ' Values from all records are added in one locked step, so
                                ' GetValues never sees part of a poll.
                                If locValuesList.Count > 0 Then
                                    ValuesReceivedOnce = True
                                    SyncLock m_ValuesList
                                        m_ValuesList.AddRange(locValuesList)
                                    End SyncLock
                                End If
                            End If
                        Else
                            ' No usable reply: check whether the runtime is still up. A stopped
                            ' runtime flags an all-tags refresh for when it returns.
                            CheckRuntimeStatus()
                            If Not m_RuntimeStatus Then
                                m_RefreshClientTagDataAllTags = True
                                m_RefreshClientTagDataNeeded = True
                            Else
                                ' With the runtime up, an empty reply after earlier good replies
                                ' triggers one all-tags refresh. Clearing m_ObjectValuesReceived
                                ' stops this from repeating until a reply arrives again.
                                If m_ObjectValuesReceived Then
                                    m_ObjectValuesReceived = False
                                    m_RefreshClientTagDataAllTags = True
                                    m_RefreshClientTagDataNeeded = True
                                End If
                            End If
                        End If

                    Catch ex As Exception

                        ' m_OPCWCF is kept here, but with the base version at 0, GetZalreZoAsync
                        ' replaces the connection on the next tick anyway.
                        m_BaseOPCSystemsVersion = 0
                        m_NodeOPCSystemsVersion = 0
                        m_ClientIDNumber = 0
                        m_RuntimeStatus = False
                        m_RefreshClientTagDataAllTags = True
                        m_RefreshClientTagDataNeeded = True
                    End Try

                End If

            Catch ex As Exception

                ' Same reset for failures while building the request, such as an error in the ID
                ' built from the credentials.
                m_BaseOPCSystemsVersion = 0
                m_NodeOPCSystemsVersion = 0
                m_ClientIDNumber = 0
                m_RuntimeStatus = False
                m_RefreshClientTagDataAllTags = True
                m_RefreshClientTagDataNeeded = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Negotiates the connection and versions. It connects when no base version is known, queries
    ''' the node and then any remote host for version, packet rate and client number, and falls back
    ''' from protobuf to the object-array form and from the primary port to the backup port. It runs
    ''' only while the node version is below 1.
    ''' </summary>
    Private Sub GetZalreZoAsync()
        Dim BaseOPCSystemsVersion As Integer
        Dim CheckOPCSystemsVersion As Boolean = False
        ' A full refresh request or an unknown base version forces a reconnect and a complete
        ' version query.
        If NeedsFullRefresh Or m_BaseOPCSystemsVersion < 1 Then
            CheckOPCSystemsVersion = True
        End If
        ' Cleared before the work, so a failure does not repeat the forced recheck; the failure
        ' handlers reset the versions instead.
        NeedsFullRefresh = False
        If CheckOPCSystemsVersion Then
            m_NeedsAllTagsRefresh = True
        End If
        ' Starts at the current rate, so the timer changes at the end only when a query returned a
        ' different rate.
        Dim ClientPacketRateFromService = ClientPacketRate


        If CheckOPCSystemsVersion Then
            ' Local: both versions come from the module's VersionNumber and no connection is made.
            ' ClientPacketRate never changes for a local node.
            If m_IsLocal Then
                m_BaseOPCSystemsVersion = VersionNumber
                m_NodeOPCSystemsVersion = VersionNumber
                Dim InstanceGUID As String
                If m_InstanceGUIDToUse = "" Then
                    InstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                Else
                    InstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                End If
                If m_IsMQTT Then
                    InstanceGUID &= "OAS_MQTT_OAS"
                End If
                ' The local client number comes from GetClientIDNumber with the same instance ID
                ' the polls use.
                If m_UseClientIDAsNumber Then
                    m_ClientIDNumber = GetClientIDNumber(InstanceGUID)
                End If

            Else
                Try
                    Dim SupportsClient As Integer = 0
                    Dim ForceClientRate As Integer = -1
                    ' Without a base version, any old connection is dropped and a new one is
                    ' chosen through CheckPreferredNetwork.
                    If m_BaseOPCSystemsVersion < 1 Then
                        m_OPCWCF = Nothing
                        Dim ClientGUID As String, UseNewSharedMemory As Boolean, ClientTCPPortNumber As Integer
                        ' A fresh GUID identifies each connection attempt to
                        ' CheckPreferredNetwork.
                        ClientGUID = Guid.NewGuid().ToString()
                        UseNewSharedMemory = False
                        ClientTCPPortNumber = ModuleCommon.ClientTCPPortNumber
                        ' The backup port starts at 58724 and is replaced by a port parsed from
                        ' the node name.
                        Dim BackupPortUsed As Integer = 58724
                        Dim RemoteNetworkNode As String = NetworkNode()
                        ' The node name can carry a port and a packet rate after colons. For
                        ' "srv:58727:100" the last part "100" becomes ForceClientRate, 58727
                        ' becomes the TCP port, and "srv" is the host. For "srv:58727" only the
                        ' port is taken.
                        Dim PortNumberExplained As Integer = NetworkNode().LastIndexOf(":")
                        If PortNumberExplained > -1 Then
                            Dim SocketNumberAsString = NetworkNode().Remove(0, PortNumberExplained + 1)
                            RemoteNetworkNode = NetworkNode().Remove(PortNumberExplained)
                            PortNumberExplained = RemoteNetworkNode.LastIndexOf(":")
                            If PortNumberExplained > -1 Then
                                Dim PacketRateAsString As String = SocketNumberAsString
                                Try
                                    ForceClientRate = Convert.ToInt32(PacketRateAsString)
                                Catch ex As Exception

                                End Try
                                SocketNumberAsString = RemoteNetworkNode.Remove(0, PortNumberExplained + 1)
                                RemoteNetworkNode = RemoteNetworkNode.Remove(PortNumberExplained)
                            End If
                            Try
                                ClientTCPPortNumber = Convert.ToInt32(SocketNumberAsString)
                                BackupPortUsed = ClientTCPPortNumber
                            Catch ex As Exception

                            End Try
                        End If


                        ' The result selects the link: 1 connects to ClientTCPPortNumber, 2
                        ' connects to the module's ClientBackupPortNumber, and any other value
                        ' leaves m_OPCWCF Nothing, so nothing below runs.
                        SupportsClient = CheckPreferredNetwork(RemoteNetworkNode, ClientTCPPortNumber, BackupPortUsed, ClientGUID, False, UseNewSharedMemory)

                        ' Counts connection attempts.
                        m_TryConnectCount += 1
                        ' When CheckPreferredNetwork reports UseNewSharedMemory, no TCP client is
                        ' made and all state is reset, so the next tick tries again.
                        If UseNewSharedMemory Then
                            m_OPCWCF = Nothing
                            m_BaseOPCSystemsVersion = 0
                            m_NodeOPCSystemsVersion = 0
                            m_ClientIDNumber = 0

                            m_RuntimeStatus = False
                            m_RefreshClientTagDataAllTags = True
                            m_RefreshClientTagDataNeeded = True
                        Else
                            ' OASTCPClient.Connect runs synchronously on the timer thread.
                            If SupportsClient = 1 Then
                                Dim OPCTCPPrimary As New BrilaRel.OASTCP.OASTCPClient()
                                OPCTCPPrimary.Connect(RemoteNetworkNode, ClientTCPPortNumber)
                                m_OPCWCF = OPCTCPPrimary
                            ElseIf SupportsClient = 2 Then
                                Dim OPCTCPBackup As New BrilaRel.OASTCP.OASTCPClient()
                                OPCTCPBackup.Connect(RemoteNetworkNode, ClientBackupPortNumber)
                                m_OPCWCF = OPCTCPBackup
                            End If
                        End If

                    End If
                    ' Everything below needs a connection; with none, the versions stay at 0 and
                    ' the next tick retries.
                    If Not m_OPCWCF Is Nothing Then


                        ' Despite its name, UseProtobuf True in this method means the protobuf
                        ' query failed and the object-array query is to be tried.
                        Dim UseProtobuf As Boolean = False
                        Try
                            Dim DataStream As New MemoryStream()
                            Dim WriteValue As New Get_Version_And_Client_Packet_Rate With {.Version = 6}
                            Dim GUID As String = ""
                            ' The node-level query carries the instance ID only when there is no
                            ' remote host. With a host, the ID, rate and client number come from
                            ' the host query further down.
                            If m_RemoteSCADAHostName = "" Then
                                If m_InstanceGUIDToUse = "" Then
                                    GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                                Else
                                    GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                                End If
                                If m_IsMQTT Then
                                    GUID &= "OAS_MQTT_OAS"
                                End If
                            End If
                            WriteValue.ClientIDGUID = GUID

                            ProtoBuf.Serializer.Serialize(Of Get_Version_And_Client_Packet_Rate)(DataStream, WriteValue)
                            Dim ReadBytesProto = DataStream.ToArray()

                            Dim DataCommandStream As New MemoryStream()
                            ' This packet goes to the node itself (version 1, no LDC host), so
                            ' the last SecureBrilaRel argument is False even when a remote
                            ' host is configured.
                            Dim OASPAcket As New OASPacket With {.Version = 1, .CommandNumber = 317}

                            OASPAcket.DataAsBytes = ReadBytesProto
                            ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                            Dim OASPAcketBytes = DataCommandStream.ToArray()

                            Dim strUsername As String, strPassword As String
                            If m_UseUserName Then
                                strUsername = m_UserName
                                strPassword = m_EncrPassword
                            Else
                                strUsername = ModuleCommon.ServiceUserName
                                strPassword = ModuleCommon.EncryptedServicePassword
                            End If

                            ' The last argument is False because this query goes to the node
                            ' itself, as the earlier comment on the packet says.
                            Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPAcketBytes, strUsername, strPassword, False)

                            Dim ResponsePacket = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New MemoryStream(ReturnBytes))

                            ' A reported version below 1 is treated like a failed protobuf query.
                            If ResponsePacket.OASVersion < 1 Then
                                UseProtobuf = True
                            Else
                                BaseOPCSystemsVersion = ResponsePacket.OASVersion
                                ' The rate and client number from the node are taken only without
                                ' a remote host; a forced rate from the node name overrides the
                                ' reported one.
                                If m_RemoteSCADAHostName = "" Then
                                    If ForceClientRate > -1 Then
                                        ClientPacketRateFromService = ForceClientRate
                                    Else
                                        ClientPacketRateFromService = ResponsePacket.ClientPacketRate
                                    End If
                                    m_ClientIDNumber = ResponsePacket.ClientID
                                End If
                            End If
                        Catch ex0_0 As Exception
                            UseProtobuf = True
                        End Try
                        ' Object-array fallback for nodes that do not answer the protobuf query.
                        If UseProtobuf Then
                            Try
                                Dim SendCodeArray(2) As Object

                                SendCodeArray(0) = 1
                                SendCodeArray(1) = "GetVersionAndClientPacketRate"
                                SendCodeArray(2) = New Object() {1}

                                Dim tempResults() As Object, strInstanceGUID As String
                                If m_RemoteSCADAHostName = "" Then
                                    ' Without a remote host, parameter format 2 adds the instance
                                    ' ID; with a host, the default {1} is sent.
                                    SendCodeArray(2) = New Object() {2, ""}
                                    If m_InstanceGUIDToUse = "" Then
                                        strInstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                                    Else
                                        strInstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                                    End If
                                    If m_IsMQTT Then
                                        strInstanceGUID &= "OAS_MQTT_OAS"
                                    End If
                                    SendCodeArray(2)(1) = strInstanceGUID
                                End If
                                ' Reply layout: 0 version, 1 packet rate, and optionally 2 the
                                ' client number.
                                tempResults = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(SendCodeArray)))

                                BaseOPCSystemsVersion = CType(tempResults(0), Integer)

                                If m_RemoteSCADAHostName = "" Then
                                    If ForceClientRate > -1 Then
                                        ClientPacketRateFromService = ForceClientRate
                                    Else
                                        ClientPacketRateFromService = CType(tempResults(1), Integer)
                                    End If

                                    ' The client number is read only when the reply has a third
                                    ' element.
                                    If tempResults.GetLength(0) >= 3 Then
                                        m_ClientIDNumber = CType(tempResults(2), Integer)
                                    End If
                                End If
                            Catch ex As Exception
                                ' When the primary link was used and both queries failed, the
                                ' backup port is tried once with the protobuf query. A failure
                                ' there goes on to the outer handler.
                                If SupportsClient = 1 Then
                                    Dim NewGUID As String = System.Guid.NewGuid.ToString
                                    Dim UseNewSharedMemoryB As Boolean = False
                                    Dim BackupPortUsed As Integer = 58724
                                    Dim RemoteNetworkNodeB As String = NetworkNode()
                                    Dim PortNumberExplained As Integer = NetworkNode().LastIndexOf(":")
                                    If PortNumberExplained > -1 Then
                                        RemoteNetworkNodeB = NetworkNode().Remove(PortNumberExplained)
                                        PortNumberExplained = RemoteNetworkNodeB.LastIndexOf(":")
                                        If PortNumberExplained > -1 Then
                                            RemoteNetworkNodeB = RemoteNetworkNodeB.Remove(PortNumberExplained)
                                        End If
                                    End If

                                    ' The node name is parsed again here only to strip the port
                                    ' and rate parts; the backup port number comes from the
                                    ' module.
                                    SupportsClient = CheckPreferredNetwork(RemoteNetworkNodeB, ClientBackupPortNumber, BackupPortUsed, NewGUID, True, UseNewSharedMemoryB)

                                    If SupportsClient = 2 Then
                                        Dim OPCTCP As New BrilaRel.OASTCP.OASTCPClient()
                                        OPCTCP.Connect(RemoteNetworkNodeB, ClientBackupPortNumber)
                                        m_OPCWCF = OPCTCP
                                        Dim DataStream As New MemoryStream()
                                        Dim WriteValue As New Get_Version_And_Client_Packet_Rate With {.Version = 6}
                                        Dim GUID As String = ""
                                        If m_RemoteSCADAHostName = "" Then
                                            If m_InstanceGUIDToUse = "" Then
                                                GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                                            Else
                                                GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                                            End If
                                            If m_IsMQTT Then
                                                GUID &= "OAS_MQTT_OAS"
                                            End If
                                        End If
                                        WriteValue.ClientIDGUID = GUID

                                        ProtoBuf.Serializer.Serialize(Of Get_Version_And_Client_Packet_Rate)(DataStream, WriteValue)
                                        Dim ReadBytesProto = DataStream.ToArray()

                                        Dim DataCommandStream As New MemoryStream()
                                        Dim OASPAcket As New OASPacket With {.Version = 1, .CommandNumber = 317}

                                        OASPAcket.DataAsBytes = ReadBytesProto
                                        ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                                        Dim OASPAcketBytes = DataCommandStream.ToArray()

                                        Dim strUsername As String = ""
                                        Dim strPassword As String = ""
                                        If m_UseUserName Then
                                            strUsername = m_UserName
                                            strPassword = m_EncrPassword
                                        Else
                                            strUsername = ModuleCommon.ServiceUserName
                                            strPassword = ModuleCommon.EncryptedServicePassword
                                        End If

                                        Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPAcketBytes, strUsername, strPassword, False)

                                        Dim ResponsePacket = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New MemoryStream(ReturnBytes))

                                        If ResponsePacket.OASVersion < 1 Then
                                            UseProtobuf = True
                                        Else
                                            BaseOPCSystemsVersion = ResponsePacket.OASVersion
                                            If m_RemoteSCADAHostName = "" Then
                                                If ForceClientRate > -1 Then
                                                    ClientPacketRateFromService = ForceClientRate
                                                Else
                                                    ClientPacketRateFromService = ResponsePacket.ClientPacketRate
                                                End If
                                                m_ClientIDNumber = ResponsePacket.ClientID
                                            End If
                                        End If

                                    End If

                                End If

                            End Try

                        End If

                        ' Stores whatever version was learned. It stays 0 if both queries gave
                        ' nothing, so the next tick reconnects.
                        m_BaseOPCSystemsVersion = BaseOPCSystemsVersion

                        Try
                            ' With a remote host, its version becomes the node version. That needs
                            ' a second query routed through the node.
                            If m_RemoteSCADAHostName <> "" Then

                                UseProtobuf = False
                                ' The host gets the protobuf query only when the node is version
                                ' 300 or above and the connection reports protobuf support;
                                ' otherwise the object-array form with the host prefix is used.
                                If m_BaseOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                                    Try
                                        Dim DataStream As New MemoryStream()
                                        Dim WriteValue As New Get_Version_And_Client_Packet_Rate With {.Version = 6}
                                        Dim GUID As String = ""
                                        If m_InstanceGUIDToUse = "" Then
                                            GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                                        Else
                                            GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                                        End If
                                        If m_IsMQTT Then
                                            GUID &= "OAS_MQTT_OAS"
                                        End If
                                        WriteValue.ClientIDGUID = GUID

                                        ProtoBuf.Serializer.Serialize(Of Get_Version_And_Client_Packet_Rate)(DataStream, WriteValue)
                                        Dim ReadBytesProto = DataStream.ToArray()

                                        Dim DataCommandStream As New MemoryStream()
                                        Dim OASPAcket As New OASPacket With {.Version = 2, .LDCMode = 1, .LDCHost = m_RemoteSCADAHostName, .CommandNumber = 317}

                                        OASPAcket.DataAsBytes = ReadBytesProto
                                        ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                                        Dim OASPAcketBytes = DataCommandStream.ToArray()
                                        Dim strUsername As String = ""
                                        Dim strPassword As String = ""
                                        If m_UseUserName Then
                                            strUsername = m_UserName
                                            strPassword = m_EncrPassword
                                        Else
                                            strUsername = ModuleCommon.ServiceUserName
                                            strPassword = ModuleCommon.EncryptedServicePassword
                                        End If
                                        Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPAcketBytes, strUsername, strPassword, m_RemoteSCADAHostName <> "")

                                        Dim ResponsePacket = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New MemoryStream(ReturnBytes))
                                        Dim tempversion = ResponsePacket.OASVersion
                                        If tempversion < 1 Then
                                            UseProtobuf = True
                                        Else
                                            BaseOPCSystemsVersion = tempversion
                                            If ForceClientRate > -1 Then
                                                ClientPacketRateFromService = ForceClientRate
                                            Else
                                                ClientPacketRateFromService = ResponsePacket.ClientPacketRate
                                            End If
                                            m_ClientIDNumber = ResponsePacket.ClientID
                                        End If
                                    Catch ex As Exception
                                        UseProtobuf = True
                                    End Try

                                Else
                                    UseProtobuf = True
                                End If

                                ' Object-array query to the host. Its rate and client number are
                                ' always taken, since they come from the host that serves the
                                ' tags.
                                If UseProtobuf Then
                                    Dim strRemoteInstanceGUID As String
                                    If m_InstanceGUIDToUse = "" Then
                                        strRemoteInstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                                    Else
                                        strRemoteInstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                                    End If
                                    If m_IsMQTT Then
                                        strRemoteInstanceGUID &= "OAS_MQTT_OAS"
                                    End If
                                    Dim tempResults() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "GetVersionAndClientPacketRate", New Object() {2, strRemoteInstanceGUID}})))
                                    BaseOPCSystemsVersion = CType(tempResults(0), Integer)
                                    If ForceClientRate > -1 Then
                                        ClientPacketRateFromService = ForceClientRate
                                    Else
                                        ClientPacketRateFromService = CType(tempResults(1), Integer)
                                    End If


                                    If tempResults.GetLength(0) >= 3 Then
                                        m_ClientIDNumber = CType(tempResults(2), Integer)
                                    End If
                                End If
                                ' Without a host, the node version simply copies the base version.
                                m_NodeOPCSystemsVersion = BaseOPCSystemsVersion
                            Else
                                m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion
                            End If
                        Catch ex0 As Exception
                            ' A failed host query leaves the base version and the connection in
                            ' place, so a later tick takes the branch below that re-queries only
                            ' the host.
                            m_NodeOPCSystemsVersion = 0
                            m_ClientIDNumber = 0
                            m_RuntimeStatus = False
                        End Try

                    End If
                Catch ex As Exception
                    ' Any other failure drops the connection and flags an all-tags refresh, so the
                    ' next tick starts over.
                    m_OPCWCF = Nothing
                    m_BaseOPCSystemsVersion = 0
                    m_NodeOPCSystemsVersion = 0
                    m_ClientIDNumber = 0
                    m_RuntimeStatus = False
                    m_RefreshClientTagDataAllTags = True
                    m_RefreshClientTagDataNeeded = True
                End Try

            End If
        Else
            ' The base connection is still known, but the node version was reset, for example
            ' after a failed host query or a null runtime reply. Only the versions are asked for
            ' again, over the existing connection.
            If m_NodeOPCSystemsVersion < 1 Then
                Dim ForceClientRate As Integer = -1
                Dim RemoteNetworkNode As String = NetworkNode()
                Dim PortNumberExplained As Integer = NetworkNode().LastIndexOf(":")
                ' The node name is parsed only for a forced packet rate; the port is not needed
                ' because the connection is reused.
                If PortNumberExplained > -1 Then
                    Dim PacketRateAsString As String
                    PacketRateAsString = NetworkNode().Remove(0, PortNumberExplained + 1)
                    RemoteNetworkNode = NetworkNode().Remove(PortNumberExplained)
                    PortNumberExplained = RemoteNetworkNode.LastIndexOf(":")
                    If PortNumberExplained > -1 Then
                        Try
                            ForceClientRate = Convert.ToInt32(PacketRateAsString)
                        Catch ex As Exception

                        End Try
                        PacketRateAsString = RemoteNetworkNode.Remove(0, PortNumberExplained + 1)
                        RemoteNetworkNode = RemoteNetworkNode.Remove(PortNumberExplained)
                    End If
                End If
                Try
                    ' Same host query as the first-connection branch, through the existing
                    ' m_OPCWCF.
                    If m_RemoteSCADAHostName <> "" Then

                        Dim UseProtobuf As Boolean = False
                        If m_BaseOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                            Try
                                Dim DataStream As New MemoryStream()
                                Dim WriteValue As New Get_Version_And_Client_Packet_Rate With {.Version = 6}
                                Dim GUID As String = ""
                                If m_InstanceGUIDToUse = "" Then
                                    GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                                Else
                                    GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                                End If
                                If m_IsMQTT Then
                                    GUID &= "OAS_MQTT_OAS"
                                End If
                                WriteValue.ClientIDGUID = GUID

                                ProtoBuf.Serializer.Serialize(Of Get_Version_And_Client_Packet_Rate)(DataStream, WriteValue)
                                Dim ReadBytesProto = DataStream.ToArray()

                                Dim DataCommandStream As New MemoryStream()
                                Dim OASPAcket As New OASPacket With {.Version = 2, .LDCMode = 1, .LDCHost = m_RemoteSCADAHostName, .CommandNumber = 317}

                                OASPAcket.DataAsBytes = ReadBytesProto
                                ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                                Dim OASPAcketBytes = DataCommandStream.ToArray()
                                Dim strUsername As String = ""
                                Dim strPassword As String = ""
                                If m_UseUserName Then
                                    strUsername = m_UserName
                                    strPassword = m_EncrPassword
                                Else
                                    strUsername = ModuleCommon.ServiceUserName
                                    strPassword = ModuleCommon.EncryptedServicePassword
                                End If
                                Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPAcketBytes, strUsername, strPassword, m_RemoteSCADAHostName <> "")

                                Dim ResponsePacket = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New MemoryStream(ReturnBytes))
                                Dim tempversion = ResponsePacket.OASVersion
                                If tempversion < 1 Then
                                    UseProtobuf = True
                                Else
                                    BaseOPCSystemsVersion = tempversion
                                    If ForceClientRate > -1 Then
                                        ClientPacketRateFromService = ForceClientRate
                                    Else
                                        ClientPacketRateFromService = ResponsePacket.ClientPacketRate
                                    End If

                                    m_ClientIDNumber = ResponsePacket.ClientID
                                End If

                            Catch ex As Exception
                                UseProtobuf = True
                            End Try

                        Else
                            UseProtobuf = True
                        End If

                        If UseProtobuf Then
                            Dim strRemoteInstanceGUID As String
                            If m_InstanceGUIDToUse = "" Then
                                strRemoteInstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                            Else
                                strRemoteInstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                            End If
                            If m_IsMQTT Then
                                strRemoteInstanceGUID &= "OAS_MQTT_OAS"
                            End If
                            Dim tempResults() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "GetVersionAndClientPacketRate", New Object() {2, strRemoteInstanceGUID}})))
                            BaseOPCSystemsVersion = CType(tempResults(0), Integer)
                            If ForceClientRate > -1 Then
                                ClientPacketRateFromService = ForceClientRate
                            Else
                                ClientPacketRateFromService = CType(tempResults(1), Integer)
                            End If
                            If ForceClientRate > -1 Then
                                ClientPacketRateFromService = ForceClientRate
                            Else
                                ClientPacketRateFromService = CType(tempResults(1), Integer)
                            End If


                            If tempResults.GetLength(0) >= 3 Then
                                m_ClientIDNumber = CType(tempResults(2), Integer)
                            End If
                        End If
                        ' For nodes without a host, the node version is restored from the base
                        ' version with no network call.
                        m_NodeOPCSystemsVersion = BaseOPCSystemsVersion
                    Else
                        m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion
                    End If
                Catch ex As Exception
                    ' If the host query fails, the base version is queried again over the same
                    ' connection to tell whether the connection itself still works.
                    m_NodeOPCSystemsVersion = 0
                    m_ClientIDNumber = 0
                    m_RuntimeStatus = False
                    m_RefreshClientTagDataAllTags = True
                    m_RefreshClientTagDataNeeded = True
                    ' When the protobuf form fails, the object-array form is tried; any failure
                    ' there drops the connection.
                    Try
                        Dim tempUseProtobuf As Boolean = False
                        Try
                            Dim DataStream As New MemoryStream()
                            Dim WriteValue As New Get_Version_And_Client_Packet_Rate With {.Version = 6}
                            Dim GUID As String = ""
                            If m_RemoteSCADAHostName = "" Then
                                If m_InstanceGUIDToUse = "" Then
                                    GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                                Else
                                    GUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                                End If
                                If m_IsMQTT Then
                                    GUID &= "OAS_MQTT_OAS"
                                End If
                            End If
                            WriteValue.ClientIDGUID = GUID

                            ProtoBuf.Serializer.Serialize(Of Get_Version_And_Client_Packet_Rate)(DataStream, WriteValue)
                            Dim ReadBytesProto = DataStream.ToArray()

                            Dim DataCommandStream As New MemoryStream()
                            Dim OASPAcket As New OASPacket With {.Version = 1, .CommandNumber = 317}

                            OASPAcket.DataAsBytes = ReadBytesProto
                            ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                            Dim OASPAcketBytes = DataCommandStream.ToArray()

                            Dim strUsername As String = ""
                            Dim strPassword As String = ""
                            If m_UseUserName Then
                                strUsername = m_UserName
                                strPassword = m_EncrPassword
                            Else
                                strUsername = ModuleCommon.ServiceUserName
                                strPassword = ModuleCommon.EncryptedServicePassword
                            End If

                            Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPAcketBytes, strUsername, strPassword, False)

                            Dim ResponsePacket = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New MemoryStream(ReturnBytes))

                            If ResponsePacket.OASVersion < 1 Then
                                tempUseProtobuf = True
                            Else
                                BaseOPCSystemsVersion = ResponsePacket.OASVersion
                                If m_RemoteSCADAHostName = "" Then
                                    If ForceClientRate > -1 Then
                                        ClientPacketRateFromService = ForceClientRate
                                    Else
                                        ClientPacketRateFromService = ResponsePacket.ClientPacketRate
                                    End If


                                    m_ClientIDNumber = ResponsePacket.ClientID
                                End If
                            End If
                        Catch
                            tempUseProtobuf = True
                        End Try
                        If tempUseProtobuf Then
                            Dim VersionParams() As Object = New Object() {1}
                            If m_RemoteSCADAHostName = "" Then
                                Dim strInstanceGUID As String
                                If m_InstanceGUIDToUse = "" Then
                                    strInstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                                Else
                                    strInstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                                End If
                                If m_IsMQTT Then
                                    strInstanceGUID &= "OAS_MQTT_OAS"
                                End If
                                VersionParams = New Object() {2, strInstanceGUID}
                            End If
                            ' The object-array form adds the instance ID only when there is no
                            ' remote host.
                            Dim tempResults() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "GetVersionAndClientPacketRate", VersionParams})))
                            BaseOPCSystemsVersion = CType(tempResults(0), Integer)
                            If m_RemoteSCADAHostName = "" Then
                                If ForceClientRate > -1 Then
                                    ClientPacketRateFromService = ForceClientRate
                                Else
                                    ClientPacketRateFromService = CType(tempResults(1), Integer)
                                End If
                                If tempResults.GetLength(0) >= 3 Then
                                    m_ClientIDNumber = CType(tempResults(2), Integer)
                                End If
                            End If
                        End If
                        ' Only the base version is refreshed here; the node version stays 0, so
                        ' the next tick runs this method again and queries the host.
                        m_BaseOPCSystemsVersion = BaseOPCSystemsVersion

                    Catch ex0 As Exception
                        ' Dropping the connection and the base version makes the next call take
                        ' the full reconnect branch.
                        m_OPCWCF = Nothing
                        m_BaseOPCSystemsVersion = 0
                    End Try
                End Try
            End If
        End If

        ' Applies a changed packet rate to the timer.
        If ClientPacketRateFromService <> ClientPacketRate Then

            ClientPacketRate = ClientPacketRateFromService
            If Not m_IsLocal Then

                ' The next tick comes after 100 milliseconds and then every ClientPacketRate
                ' milliseconds. A local node keeps its starting rate.
                ProcessValuesTimer.Change(100, ClientPacketRate)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets m_RuntimeStatus from the node's or host's "runtime started" state. Failures or a
    ''' missing reply reset the versions so that GetZalreZoAsync renegotiates.
    ''' </summary>
    Private Sub CheckRuntimeStatus()
        ' Without a negotiated version no query is possible, so the runtime counts as stopped.
        If m_NodeOPCSystemsVersion < 1 Then
            m_RuntimeStatus = False
            Exit Sub
        End If
        Dim runtimeStatusVar As Boolean = False
        Try
            ' Locally, the module's RuntimeStarted is read directly.
            If m_IsLocal Then
                runtimeStatusVar = RuntimeStarted
            Else
                ' From version 300, command 310 is sent with no payload, and the reply bytes are a
                ' protobuf-encoded Boolean.
                If m_NodeOPCSystemsVersion >= 300 Then
                    Dim DataCommandStream As New MemoryStream()
                    Dim OASPAcket As New OASPacket

                    If m_RemoteSCADAHostName <> "" Then
                        OASPAcket.Version = 2
                        OASPAcket.LDCMode = 1
                        OASPAcket.LDCHost = m_RemoteSCADAHostName
                    Else
                        OASPAcket.Version = 1
                    End If

                    OASPAcket.CommandNumber = 310

                    ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                    Dim OASPAcketBytes = DataCommandStream.ToArray()

                    Dim strUsername As String = ""
                    Dim strPassword As String = ""
                    If m_UseUserName Then
                        strUsername = m_UserName
                        strPassword = m_EncrPassword
                    Else
                        strUsername = ModuleCommon.ServiceUserName
                        strPassword = ModuleCommon.EncryptedServicePassword
                    End If

                    Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPAcketBytes, strUsername, strPassword, m_RemoteSCADAHostName <> "")

                    runtimeStatusVar = ProtoBuf.Serializer.Deserialize(Of Boolean)(New MemoryStream(ReturnBytes))


                Else
                    Dim tempResults() As Object
                    ' Older nodes are asked for the "Started" object. The reply is {"Success",
                    ' value}, and anything else leaves the status False.
                    If m_RemoteSCADAHostName <> "" Then
                        tempResults = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "SecureGetOPCSystemsObject", New Object() {1, "", "", "Started"}})))
                    Else
                        tempResults = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "SecureGetOPCSystemsObject", New Object() {1, "", "", "Started"}})))
                    End If
                    If Not tempResults Is Nothing Then
                        ' The length check comes before the index, and AndAlso keeps a short reply
                        ' from being indexed.
                        If tempResults.GetLength(0) > 1 AndAlso CType(tempResults(0), String) = "Success" Then
                            runtimeStatusVar = CType(tempResults(1), Boolean)
                        End If
                    Else
                        ' A Nothing reply resets the node version and flags an all-tags refresh.
                        m_RefreshClientTagDataAllTags = True
                        m_RefreshClientTagDataNeeded = True
                        m_NodeOPCSystemsVersion = 0
                        m_ClientIDNumber = 0
                        ' With a remote host, the connection and base version are kept, so
                        ' GetZalreZoAsync only re-queries the host's version. Without one, the
                        ' connection is dropped and rebuilt.
                        If m_RemoteSCADAHostName = "" Then
                            m_OPCWCF = Nothing
                            m_BaseOPCSystemsVersion = 0
                        End If
                    End If
                End If

            End If
            ' Also runs after a Nothing reply, storing False.
            m_RuntimeStatus = runtimeStatusVar
        Catch ex As Exception

            ' Any exception drops the connection and all negotiated state, so the next tick
            ' reconnects.
            m_OPCWCF = Nothing
            m_BaseOPCSystemsVersion = 0

            m_NodeOPCSystemsVersion = 0
            m_ClientIDNumber = 0
            m_RuntimeStatus = False
            m_RefreshClientTagDataAllTags = True
            m_RefreshClientTagDataNeeded = True
        End Try
    End Sub


    ''' <summary>
    ''' Sends the node either every subscribed tag or only the queued partial list, under this
    ''' client's instance ID, in the format the node version needs. Nothing is sent below version
    ''' 113, or for remote nodes from 113 up to 127.
    ''' </summary>
    Private Sub RefreshClientTagData(RefreshAllTags As Boolean)

        If m_NodeOPCSystemsVersion >= 1 Then
            If m_RuntimeStatus Then
                ' A version recheck since the last refresh forces all tags, so a renegotiated
                ' connection gets the whole subscription.
                If m_NeedsAllTagsRefresh Then
                    RefreshAllTags = True
                End If
                m_NeedsAllTagsRefresh = False
                Dim TagsToRefresh() As String = {}
                ' An all-tags refresh drops the partial list, since it is a subset of the set
                ' being sent.
                If RefreshAllTags Then
                    SyncLock m_colSourceTags
                        SyncLock m_SourceTagsToRefresh
                            m_SourceTagsToRefresh.Clear()
                        End SyncLock

                        ' With no subscribed tags, nothing is sent and the method returns.
                        If m_colSourceTags.Count < 1 Then
                            Exit Sub
                        End If
                        ReDim TagsToRefresh(m_colSourceTags.Count - 1)
                        If m_colSourceTags.Count > 0 Then
                            m_colSourceTags.Keys.CopyTo(TagsToRefresh, 0)
                        End If
                    End SyncLock
                Else
                    ' A partial refresh with an empty list returns without sending.
                    SyncLock m_SourceTagsToRefresh

                        If m_SourceTagsToRefresh.Count < 1 Then
                            Exit Sub
                        End If
                        ReDim TagsToRefresh(m_SourceTagsToRefresh.Count - 1)
                        m_SourceTagsToRefresh.Keys.CopyTo(TagsToRefresh, 0)
                        ' The list is cleared before sending. If the send fails, the handler flags
                        ' an all-tags refresh, which resends these tags too.
                        m_SourceTagsToRefresh.Clear()
                    End SyncLock
                End If
                ' The watchdog rate of 50 goes to the node unchanged in both request forms.
                Dim WatchDogRate As Integer = 50


                Dim InstanceGUID As String
                If m_InstanceGUIDToUse = "" Then
                    InstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & ModuleCommon.InstanceGUID & m_localInstanceName & UserName & EncrPassword
                Else
                    InstanceGUID = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUIDToUse
                End If
                If m_IsMQTT Then
                    InstanceGUID &= "OAS_MQTT_OAS"
                End If
                ' A connection must have been negotiated; a local node's base version comes from
                ' VersionNumber.
                If m_BaseOPCSystemsVersion > 0 Then


                    Try

                        ' The nested checks at 17, 34, 60 and 72 only build up to the real
                        ' threshold: RefreshParams is used only from 113 on.
                        If m_NodeOPCSystemsVersion >= 17 Then
                            If m_NodeOPCSystemsVersion >= 34 Then
                                If m_NodeOPCSystemsVersion >= 60 Then
                                    If m_NodeOPCSystemsVersion >= 72 Then

                                        ' Parameters: format 2 from version 83 (else 1), instance
                                        ' ID, tags, an empty slot, the watchdog rate, the all-tags
                                        ' flag, client version 3 from 250 (else 1), a flag that is
                                        ' True for a local node without m_UseUserName, and
                                        ' m_UseUserName.
                                        Dim RefreshParams As Object() = {If(m_NodeOPCSystemsVersion >= 83, 2, 1), InstanceGUID, TagsToRefresh, Nothing, WatchDogRate, RefreshAllTags, If(m_NodeOPCSystemsVersion >= 250, 3, 1), m_IsLocal And Not m_UseUserName, m_UseUserName}
                                        If m_NodeOPCSystemsVersion >= 113 Then
                                            ' Locally, blank credentials are sent unless
                                            ' m_UseUserName is set. The command name tells the
                                            ' node whether the list is complete.
                                            If m_IsLocal Then

                                                OASNetwork.SecureLocalOPCSystems(New Object() {1, "SecureSetOPCSystemsObject", New Object() {1, If(m_UseUserName, m_UserName, ""), If(m_UseUserName, m_EncrPassword, ""), If(RefreshAllTags, "RefreshClientTagDataAllTagsSameByte", "RefreshClientTagData"), RefreshParams}})

                                            Else
                                                ' Remote nodes need version 128 or above. Between
                                                ' 113 and 127 nothing is sent, yet the flags were
                                                ' already cleared by the caller.
                                                If m_NodeOPCSystemsVersion >= 128 Then
                                                    If m_NodeOPCSystemsVersion >= 300 Then


                                                        ' Command 316 carries a Refresh_Client_Tag_Data
                                                        ' payload, version 2, whose fields mirror
                                                        ' RefreshParams.
                                                        Dim ClientRefreshData As New Refresh_Client_Tag_Data With {.Version = 2}
                                                        Dim strUserName As String = ""
                                                        Dim strPassword As String = ""
                                                        If m_UseUserName Then
                                                            strUserName = m_UserName
                                                            strPassword = m_EncrPassword
                                                        Else
                                                            strUserName = ModuleCommon.ServiceUserName
                                                            strPassword = ModuleCommon.EncryptedServicePassword
                                                        End If
                                                        ' From node version 311 the credentials are not sent
                                                        ' in plain form in the payload. With a remote SCADA
                                                        ' host, the user name is blank and the password
                                                        ' field holds ComputeABAsString of user and
                                                        ' password. Without a remote host, both fields stay
                                                        ' unset. The plain values are still passed to
                                                        ' SecureBrilaRel in every case.
                                                        If m_NodeOPCSystemsVersion < 311 Then
                                                            ClientRefreshData.UserName = strUserName
                                                            ClientRefreshData.EncryptedPassword = strPassword
                                                        Else
                                                            If m_RemoteSCADAHostName <> "" Then
                                                                ClientRefreshData.UserName = ""
                                                                ClientRefreshData.EncryptedPassword = ABFunctions.ComputeABAsString(strUserName, strPassword)
                                                            End If
                                                        End If
                                                        ' This ID must match the one GetSyncValues compares
                                                        ' replies against; a mismatch makes those replies be
                                                        ' ignored.
                                                        ClientRefreshData.InstanceGUID = InstanceGUID
                                                        ClientRefreshData.Tags = TagsToRefresh
                                                        ClientRefreshData.WatchDogRate = WatchDogRate
                                                        ClientRefreshData.RefreshAll = RefreshAllTags

                                                        ' Client version 3 matches the reply format that
                                                        ' GetSyncValues expects from nodes at version 300
                                                        ' and above.
                                                        ClientRefreshData.ClientVersion = 3

                                                        Dim ClientDataStream As New MemoryStream()
                                                        ProtoBuf.Serializer.Serialize(Of Refresh_Client_Tag_Data)(ClientDataStream, ClientRefreshData)
                                                        Dim ClientRefreshDataBytes = ClientDataStream.ToArray()


                                                        Dim DataCommandStream As New MemoryStream()
                                                        Dim OASPAcket As New OASPacket
                                                        If m_RemoteSCADAHostName <> "" Then
                                                            OASPAcket.Version = 2
                                                            OASPAcket.LDCMode = 1
                                                            OASPAcket.LDCHost = m_RemoteSCADAHostName
                                                        Else
                                                            OASPAcket.Version = 1
                                                        End If

                                                        ' The packet is routed to the remote host when one
                                                        ' is configured, with SecureBrilaRel's last argument
                                                        ' set to match.
                                                        OASPAcket.CommandNumber = 316

                                                        OASPAcket.DataAsBytes = ClientRefreshDataBytes
                                                        ProtoBuf.Serializer.Serialize(Of OASPacket)(DataCommandStream, OASPAcket)
                                                        Dim OASPAcketBytes = DataCommandStream.ToArray()


                                                        Dim ReturnBytes = m_OPCWCF.SecureBrilaRel(OASPAcketBytes, strUserName, strPassword, m_RemoteSCADAHostName <> "")
                                                    Else
                                                        ' Versions 128 to 299 use the object-array
                                                        ' "SecureSetOPCSystemsObject" call and choose
                                                        ' between caller and service credentials.
                                                        If m_RemoteSCADAHostName <> "" Then
                                                            m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostName, "", "SecureSetOPCSystemsObject", New Object() {1, If(m_UseUserName, m_UserName, ModuleCommon.ServiceUserName), If(m_UseUserName, m_EncrPassword, ModuleCommon.EncryptedServicePassword), If(RefreshAllTags, "RefreshClientTagDataAllTagsSameByte", "RefreshClientTagData"), RefreshParams}}))
                                                        Else
                                                            m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "SecureSetOPCSystemsObject", New Object() {1, If(m_UseUserName, m_UserName, ModuleCommon.ServiceUserName), If(m_UseUserName, m_EncrPassword, ModuleCommon.EncryptedServicePassword), If(RefreshAllTags, "RefreshClientTagDataAllTagsSameByte", "RefreshClientTagData"), RefreshParams}}))
                                                        End If
                                                    End If


                                                End If

                                            End If


                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Resetting both versions makes the next tick renegotiate. Because the
                        ' base version becomes 0, GetZalreZoAsync also opens a new
                        ' connection.
                        m_BaseOPCSystemsVersion = 0
                        m_NodeOPCSystemsVersion = 0
                        m_ClientIDNumber = 0
                        m_RuntimeStatus = False
                        m_RefreshClientTagDataAllTags = True
                        m_RefreshClientTagDataNeeded = True
                    End Try
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' One timer tick. The order of steps matters: writes go first, connection and runtime state
    ''' are settled next, queued tag changes are applied, a refresh is sent if needed, and values
    ''' are polled last, so the poll sees this tick's subscription.
    ''' </summary>
    Private Sub ProcessValuesMaster(state As Object)
        ' Skips the whole tick while an earlier one is still running, so the steps never run on
        ' two threads at once.
        If Not m_InProcessValuesMaster Then
            m_InProcessValuesMaster = True

            ' Writes go out before any reconnect or refresh work, so a slow poll does not delay
            ' them.
            Call WriteValuesProcess()

            ' Requested by StopData or ClearSourceTags. Clearing is done here so that it never
            ' races with the process methods below.
            If m_ClearSourceTags Then
                m_ClearSourceTags = False
                SyncLock m_colSourceTags
                    m_colSourceTags.Clear()
                End SyncLock
            End If

            ' Only a reset node version triggers negotiation; a working connection is not
            ' requeried on every tick.
            If m_NodeOPCSystemsVersion < 1 Then
                Call GetZalreZoAsync()
            End If

            ' While the runtime is down, bad-quality records are pushed once per outage and the
            ' runtime is checked again on every tick.
            If Not m_RuntimeStatus Then
                If ValuesReceivedOnce Then
                    ValuesReceivedOnce = False
                    Call SetBadQualityForNetworkNode(True)
                End If
                Call CheckRuntimeStatus()


            End If

            ' Removals run before the keep-list and the adds, so a tag that was both removed and
            ' added in the same interval ends up subscribed.
            Call RemoveSourceTagsProcess()

            Call RemoveAllTagsExceptProcess()

            Call AddSourceTagsProcess()

            ' Pending partial refreshes keep requesting a refresh until the runtime is up and one
            ' is sent.
            If m_SourceTagsToRefresh.Count > 0 Then
                m_RefreshClientTagDataNeeded = True
            End If

            ' Refreshes are held back until a version is known and the runtime runs; the flags
            ' stay set meanwhile.
            If m_RefreshClientTagDataNeeded And m_NodeOPCSystemsVersion > 0 And m_RuntimeStatus Then
                m_ObjectValuesReceived = False
                ' The flags are copied and cleared before the call, so flags that the call's
                ' failure handler raises survive to the next tick.
                Dim RefreshAllTagsCopy = m_RefreshClientTagDataAllTags
                m_RefreshClientTagDataNeeded = False
                m_RefreshClientTagDataAllTags = False
                Call RefreshClientTagData(RefreshAllTagsCopy)
            End If

            ' Polls even when no refresh was sent, so values for tags subscribed earlier keep
            ' flowing.
            Call GetSyncValues()

            ' Released only at the end. An exception escaping one of the steps above would leave
            ' it set, and every later tick would then skip its work.
            m_InProcessValuesMaster = False

        End If
    End Sub
End Class
