' Polls one alarm source and buffers the alarm records it returns for a consumer; the source is a
' network node plus an optional remote SCADA host name. A 100 ms thread-pool timer drives
' ProcessValuesMaster. On each tick it unregisters if StopRuntime asked for it, runs
' GetZalreZoAsync to connect and discover versions while the node version is below 1, rechecks
' runtime status when needed, sends a filtered alarm refresh when
' m_SecureSyncRefreshAlarmDataWithUserAndFilter is set, and then pulls pending alarms with
' GetSyncValuesFromNode. Failure handlers clear the version fields and the runtime flag, often
' drop m_OPCWCF, and set the refresh flag, so a later tick reconnects and registers again. Pulled
' alarms become ClassAlarmData items in alarmDataQueue, which GetAlarmDataQueue drains under the
' same lock, while a 10 s timer logs when ticks stop completing.
Option Strict Off
Option Explicit On
Imports System.Collections.Concurrent
Imports System.Threading

Public Class ClassAlarmNotificationNetworkNode

    ''' <summary>
    ''' Client used for remote calls, set in GetZalreZoAsync from an OASTCPClient. Failure handlers
    ''' set it to Nothing, and together with m_BaseOPCSystemsVersion going back to 0 that makes the
    ''' next tick connect again. A local service never assigns it: its calls go through
    ''' OASNetwork.SecureLocalOPCSystems or read RuntimeStarted.
    ''' </summary>
    Private m_OPCWCF As BrilaRel.IOPCWCF

    ''' <summary>
    ''' Host name, optionally followed by a ":port" suffix that GetZalreZoAsync splits off. An empty
    ''' value becomes "localhost" in the constructor.
    ''' </summary>
    Private m_NetworkNode As String = ""
    Private m_RemoteSCADAHostName As String = ""
    ''' <summary>
    ''' True only when the node is localhost (any letter case) and no remote host is given. Such a
    ''' node never opens a TCP client and takes its version and runtime state from this process.
    ''' </summary>
    Private m_IsLocalService As Boolean = False


    Friend LastMatchingIndex As Integer = 0

    Private m_LicenseMode As Integer
    ''' <summary>
    ''' m_BaseOPCSystemsVersion is the version reported by the directly connected service, and 0
    ''' means unknown, which triggers a reconnect. m_NodeOPCSystemsVersion is the version of the
    ''' system that serves the alarms: the remote host's when m_RemoteSCADAHostName is set,
    ''' otherwise a copy of the base. Below 1 it means unknown. Many branches compare it with
    ''' thresholds such as 300 to choose between the protobuf packet form and the older object-array
    ''' calls.
    ''' </summary>
    Private m_BaseOPCSystemsVersion As Integer
    Private m_NodeOPCSystemsVersion As Integer
    ''' <summary>
    ''' Last answer from CheckRuntimeStatus on whether the node is started. Refreshes are sent only
    ''' while it is True.
    ''' </summary>
    Private m_RuntimeStatus As Boolean = False
    ''' <summary>
    ''' Number of legacy poll replies that reported zero alarms since the last nonzero reply or the
    ''' last runtime check. When it is above 10, ProcessValuesMaster rechecks runtime.
    ''' </summary>
    Private m_NoValuesCount As Integer = 0
    ''' <summary>
    ''' Set when a poll returns data. If a later poll returns Nothing while the node is still in
    ''' runtime, this flag turns into one refresh request and is cleared.
    ''' </summary>
    Private m_ObjectValuesReceived As Boolean = False
    Private m_NETRemotingWaitCount As Integer = 200

    ''' <summary>
    ''' Buffer between the polling timer thread and the consumer. GetAlarmDataQueue replaces it
    ''' wholesale, so every enqueue and the copy-and-replace both hold alarmDataQueueLock.
    ''' </summary>
    Private alarmDataQueue As New ConcurrentQueue(Of Object)
    Private ReadOnly alarmDataQueueLock As New Object
    ''' <summary>
    ''' True while a tick body is running inside the TryEnter section.
    ''' </summary>
    Private m_InProcessValuesMaster As Boolean = False
    Private ReadOnly m_ProcessValuesMasterLock As New Object

    ''' <summary>
    ''' Both timers are created disabled (due time and period -1) and are started only at the end of
    ''' the constructor, so no callback runs before the fields it reads are set. Timer callbacks run
    ''' on thread-pool threads and can overlap. ProcessValuesMaster guards against this with
    ''' Monitor.TryEnter and MonitorThread with m_InThreadMonitor.
    ''' </summary>
    Private ProcessValuesTimer As New Timer(AddressOf ProcessValuesMaster, Nothing, -1, -1)
    Private ThreadMonitorTimer As New Timer(AddressOf MonitorThread, Nothing, -1, -1)
    Private m_InThreadMonitor As Boolean = False
    ''' <summary>
    ''' m_ProcessValuesMasterThreadCount counts completed ticks. MonitorThread compares it with the
    ''' value it saw last time, and m_StuckCount counts consecutive 10 s checks that saw no
    ''' progress.
    ''' </summary>
    Private m_ProcessValuesMasterThreadCount As Integer
    Private m_LastProcessValuesMasterThreadCount As Integer
    Private m_StuckCount As Integer

    ''' <summary>
    ''' Set by StartRuntime and cleared by StopRuntime. While it is False no refresh is sent and
    ''' FailureString returns an empty string, but polling still runs.
    ''' </summary>
    Private m_InRuntime As Boolean
    ''' <summary>
    ''' One-shot request from StopRuntime, consumed by RemoveServiceProcess on the next tick.
    ''' </summary>
    Private m_RemoveService As Boolean = False
    ''' <summary>
    ''' Key this instance is known by on the serving node. It is sent with every refresh and every
    ''' poll, and RemoveServiceProcess uses it to unregister.
    ''' </summary>
    Private SendInstanceGUID As String = ""
    ''' <summary>
    ''' Request to send SecureSyncRefreshAlarmDataWithUserAndFilter. StartRuntime,
    ''' RefreshAllAlarmDataFromNetworkNode and the failure paths set it; ProcessValuesMaster clears
    ''' it just before sending.
    ''' </summary>
    Private m_SecureSyncRefreshAlarmDataWithUserAndFilter As Boolean = False

    ''' <summary>
    ''' Describes why this node is not delivering alarms. Returns an empty string when not in
    ''' runtime, or when the node version is known and runtime is on. An unknown version (below 1)
    ''' gives just the name, and a known version with runtime off adds " not in Runtime". For node
    ''' "srv" and remote host "hostA": version 0 gives "srv.hostA", and version 200 with runtime off
    ''' gives "srv.hostA not in Runtime".
    ''' </summary>
    Friend Function FailureString() As String
        If m_InRuntime Then
            If m_NodeOPCSystemsVersion < 1 Then
                If m_RemoteSCADAHostName = "" Then
                    Return m_NetworkNode
                Else
                    Return m_NetworkNode & "." & m_RemoteSCADAHostName
                End If
            Else
                If m_RuntimeStatus = False Then
                    If m_RemoteSCADAHostName = "" Then
                        Return m_NetworkNode & " not in Runtime"
                    Else
                        Return m_NetworkNode & "." & m_RemoteSCADAHostName & " not in Runtime"
                    End If
                End If
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Stores the target, builds SendInstanceGUID and starts both timers, so connection attempts
    ''' and polling begin at once, even before StartRuntime; only the refresh waits for m_InRuntime.
    ''' The localhost test uses ToLower, so "LocalHost" with no remote host also counts as local.
    ''' Example: node "" and host "" become "localhost" with m_IsLocalService True, and
    ''' SendInstanceGUID becomes "localhost.RemoteSCADAHost." followed by the InstanceGUID value.
    ''' </summary>
    Public Sub New(ByVal NewNetworkNode As String, ByVal NewRemoteSCADAHostName As String)
        m_NetworkNode = NewNetworkNode
        If m_NetworkNode = "" Then
            m_NetworkNode = "localhost"
        End If
        m_RemoteSCADAHostName = NewRemoteSCADAHostName
        If NetworkNode.ToLower = "localhost" And m_RemoteSCADAHostName = "" Then
            m_IsLocalService = True
        End If
        SendInstanceGUID = NetworkNode + ".RemoteSCADAHost." + m_RemoteSCADAHostName + InstanceGUID
        ' First tick after 100 ms, then every 100 ms. The monitor first checks after 10 s, then
        ' every 10 s.
        ProcessValuesTimer.Change(100, 100)
        ThreadMonitorTimer.Change(10000, 10000)
    End Sub

    Public ReadOnly Property NetworkNode() As String
        Get
            NetworkNode = m_NetworkNode
        End Get
    End Property
    Public ReadOnly Property RemoteSCADAHostName() As String
        Get
            RemoteSCADAHostName = m_RemoteSCADAHostName
        End Get
    End Property

    ''' <summary>
    ''' Only sets the flag. The refresh goes out on a later tick once the node version is known and
    ''' runtime is True, and only while m_InRuntime is set.
    ''' </summary>
    Friend Sub RefreshAllAlarmDataFromNetworkNode()
        m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
    End Sub

    ''' <summary>
    ''' Registers or re-registers this instance's alarm filter with the serving node: all eleven
    ''' alarm types listed below, every priority, all four active/acknowledged states and an empty
    ''' Groups array. It does nothing unless the node version is known, runtime is on and
    ''' m_InRuntime is set. It also returns silently unless the node version is at least 60 (which
    ''' covers the 43 and 54 checks) and the base version is at least 128.
    ''' </summary>
    Private Sub SecureSyncRefreshAlarmDataWithUserAndFilter()
        If m_NodeOPCSystemsVersion >= 1 Then
            If m_RuntimeStatus Then
                If m_InRuntime Then
                    Try
                        If m_InRuntime Then
                            If m_NodeOPCSystemsVersion >= 43 Then
                                If m_NodeOPCSystemsVersion >= 54 Then
                                    Dim TempAlarmTypes As New List(Of Object)
                                    TempAlarmTypes.Add("System")
                                    TempAlarmTypes.Add("OPC")
                                    TempAlarmTypes.Add("Tag Client")
                                    TempAlarmTypes.Add("High High")
                                    TempAlarmTypes.Add("High")
                                    TempAlarmTypes.Add("Low")
                                    TempAlarmTypes.Add("Low Low")
                                    TempAlarmTypes.Add("Digital")
                                    TempAlarmTypes.Add("ROC")
                                    TempAlarmTypes.Add("Tag Event")
                                    TempAlarmTypes.Add("Operator Event")
                                    Dim AlarmArray(TempAlarmTypes.Count - 1) As String
                                    If TempAlarmTypes.Count > 0 Then
                                        TempAlarmTypes.CopyTo(AlarmArray, 0)
                                    End If
                                    ' Chooses the alarm record layout to ask for: node 179 or
                                    ' newer gives 6, 163 to 178 gives 4, and anything lower gives
                                    ' 2. For node 170 this is 4, which the protobuf branch maps to
                                    ' request Version 2.
                                    Dim AlarmDataVersion As Integer
                                    If m_NodeOPCSystemsVersion >= 163 Then
                                        If m_NodeOPCSystemsVersion >= 179 Then
                                            AlarmDataVersion = 6
                                        Else
                                            AlarmDataVersion = 4
                                        End If
                                    Else
                                        AlarmDataVersion = 2
                                    End If
                                    If m_NodeOPCSystemsVersion >= 60 Then
                                        If m_BaseOPCSystemsVersion >= 128 Then
                                            Dim Abc(-1) As String
                                            ' Takes the protobuf path, command 299, only when the
                                            ' node is 300 or newer and the call is not handled
                                            ' in-process. A remote host reached through
                                            ' "localhost" and a plain local service both go to the
                                            ' object-array branch below, which can call OASNetwork
                                            ' directly.
                                            If m_NodeOPCSystemsVersion >= 300 And Not (m_RemoteSCADAHostName <> "" And NetworkNode = "localhost") And Not (m_RemoteSCADAHostName = "" And m_IsLocalService) Then
                                                Dim MyRefresh_Alarm_Log_With_User_And_Filter As New BrilaRel.Refresh_Alarm_Log_With_User_And_Filter
                                                If AlarmDataVersion >= 4 Then
                                                    MyRefresh_Alarm_Log_With_User_And_Filter.Version = 2
                                                Else
                                                    MyRefresh_Alarm_Log_With_User_And_Filter.Version = 1
                                                End If
                                                ' Nodes below 311 get the service user name and
                                                ' encrypted password as stored. From 311 on, a
                                                ' remote host gets an empty user name and the
                                                ' ComputeABAsString result, while a direct node
                                                ' leaves both fields unset.
                                                If m_NodeOPCSystemsVersion < 311 Then
                                                    MyRefresh_Alarm_Log_With_User_And_Filter.UserName = ServiceUserName
                                                    MyRefresh_Alarm_Log_With_User_And_Filter.EncryptedPassword = EncryptedServicePassword
                                                Else
                                                    If m_RemoteSCADAHostName <> "" Then
                                                        MyRefresh_Alarm_Log_With_User_And_Filter.UserName = ""
                                                        MyRefresh_Alarm_Log_With_User_And_Filter.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(ServiceUserName, EncryptedServicePassword)
                                                    End If
                                                End If
                                                MyRefresh_Alarm_Log_With_User_And_Filter.InstanceGUID = SendInstanceGUID
                                                MyRefresh_Alarm_Log_With_User_And_Filter.Groups = Abc
                                                ' Priority bounds span the whole Integer range in
                                                ' this packet; the object-array variants below send
                                                ' 0 as the lower bound.
                                                MyRefresh_Alarm_Log_With_User_And_Filter.MinPriority = Integer.MinValue
                                                MyRefresh_Alarm_Log_With_User_And_Filter.MaxPriority = Integer.MaxValue
                                                MyRefresh_Alarm_Log_With_User_And_Filter.AlarmTypes = AlarmArray
                                                MyRefresh_Alarm_Log_With_User_And_Filter.IncludeActive = True
                                                MyRefresh_Alarm_Log_With_User_And_Filter.IncludeActiveAcked = True
                                                MyRefresh_Alarm_Log_With_User_And_Filter.IncludeNotActive = True
                                                MyRefresh_Alarm_Log_With_User_And_Filter.IncludeNotActiveAcked = True
                                                MyRefresh_Alarm_Log_With_User_And_Filter.VersionForAlarmData = AlarmDataVersion

                                                Dim RefreshMS As New IO.MemoryStream
                                                ProtoBuf.Serializer.Serialize(RefreshMS, MyRefresh_Alarm_Log_With_User_And_Filter)
                                                Dim RefreshDataArray() As Byte = RefreshMS.ToArray

                                                Dim SendDataMS As New IO.MemoryStream
                                                Dim SendOASPacket As New BrilaRel.OASPacket
                                                ' Packets for a remote host use header Version 2
                                                ' with LDCMode 1 and the host name in LDCHost;
                                                ' direct packets use Version 1. Every protobuf call
                                                ' in this class builds its header this way.
                                                If m_RemoteSCADAHostName <> "" Then
                                                    SendOASPacket.Version = 2
                                                    SendOASPacket.LDCMode = 1
                                                    SendOASPacket.LDCHost = m_RemoteSCADAHostName
                                                Else
                                                    SendOASPacket.Version = 1
                                                End If
                                                SendOASPacket.CommandNumber = 299
                                                SendOASPacket.DataAsBytes = RefreshDataArray
                                                ProtoBuf.Serializer.Serialize(SendDataMS, SendOASPacket)
                                                Dim SendDataArray() As Byte = SendDataMS.ToArray

                                                Dim GetResponseArray() As Byte
                                                ' The reply bytes are not read here; only an
                                                ' exception from this call counts as failure, and
                                                ' the Catch below handles it.
                                                GetResponseArray = m_OPCWCF.SecureBrilaRel(SendDataArray, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")

                                            Else
                                                If m_RemoteSCADAHostName <> "" Then
                                                    ' Six-element object-array form for a remote host:
                                                    ' two header values, the host, an empty string, the
                                                    ' method name and the parameter array. Params
                                                    ' element 13 is False here, whereas the direct form
                                                    ' passes m_IsLocalService.
                                                    Dim Tempy(5) As Object
                                                    Tempy(0) = 2
                                                    Tempy(1) = 1
                                                    Tempy(2) = m_RemoteSCADAHostName
                                                    Tempy(3) = ""
                                                    Tempy(4) = "SecureSyncRefreshAlarmDataWithUserAndFilter"
                                                    Dim Params(13) As Object
                                                    Params(0) = 3
                                                    If m_NodeOPCSystemsVersion < 311 Then
                                                        Params(1) = ServiceUserName
                                                        Params(2) = EncryptedServicePassword
                                                    Else
                                                        If m_RemoteSCADAHostName <> "" Then
                                                            Params(1) = ""
                                                            Params(2) = BrilaRel.ABFunctions.ComputeABAsString(ServiceUserName, EncryptedServicePassword)
                                                        End If
                                                    End If
                                                    Params(3) = SendInstanceGUID
                                                    Params(4) = Abc
                                                    Params(5) = 0
                                                    Params(6) = Integer.MaxValue
                                                    Params(7) = AlarmArray
                                                    Params(8) = True
                                                    Params(9) = True
                                                    Params(10) = True
                                                    Params(11) = True
                                                    Params(12) = AlarmDataVersion
                                                    Params(13) = False
                                                    Tempy(5) = Params
                                                    ' A remote host named through the literal
                                                    ' "localhost" is called in-process with the array
                                                    ' itself. Otherwise the array is serialized by
                                                    ' ClassByteConvert and sent over m_OPCWCF.
                                                    If NetworkNode = "localhost" Then
                                                        OASNetwork.SecureLocalOPCSystems(Tempy)
                                                    Else
                                                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Tempy))
                                                    End If
                                                Else
                                                    ' Three-element form for a direct node: header
                                                    ' value, method name and parameters. The parameters
                                                    ' match the remote form element for element.
                                                    Dim Tempy(2) As Object
                                                    Tempy(0) = 1
                                                    Tempy(1) = "SecureSyncRefreshAlarmDataWithUserAndFilter"
                                                    Dim Params(13) As Object
                                                    Params(0) = 3
                                                    If m_NodeOPCSystemsVersion < 311 Then
                                                        Params(1) = ServiceUserName
                                                        Params(2) = EncryptedServicePassword
                                                    Else
                                                        If m_RemoteSCADAHostName <> "" Then
                                                            Params(1) = ""
                                                            Params(2) = BrilaRel.ABFunctions.ComputeABAsString(ServiceUserName, EncryptedServicePassword)
                                                        End If
                                                    End If
                                                    Params(3) = SendInstanceGUID
                                                    Params(4) = Abc
                                                    Params(5) = 0
                                                    Params(6) = Integer.MaxValue
                                                    Params(7) = AlarmArray
                                                    Params(8) = True
                                                    Params(9) = True
                                                    Params(10) = True
                                                    Params(11) = True
                                                    Params(12) = AlarmDataVersion
                                                    Params(13) = m_IsLocalService
                                                    Tempy(2) = Params
                                                    If m_IsLocalService Then
                                                        OASNetwork.SecureLocalOPCSystems(Tempy)
                                                    Else
                                                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Tempy))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure clears the node version and the runtime flag and queues
                        ' another refresh. For a direct node the base version and the client are
                        ' dropped too, which forces a reconnect. For a remote host the connection
                        ' is kept, and only the node version is rediscovered through the ElseIf
                        ' branch of GetZalreZoAsync.
                        If m_RemoteSCADAHostName = "" Then
                            m_BaseOPCSystemsVersion = 0
                            m_OPCWCF = Nothing
                        End If
                        m_NodeOPCSystemsVersion = 0
                        m_RuntimeStatus = False
                        m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets up m_OPCWCF and fills both version fields; ProcessValuesMaster calls it while the node
    ''' version is below 1. With no base version it connects, queries the base and then the node.
    ''' With a base version but no node version it queries only the node, and if that fails it
    ''' queries the base again. Where the base version allows, each query first sends protobuf
    ''' command 300 and falls back to the named "GetVersion" call when that throws or returns a
    ''' version below 1.
    ''' </summary>
    Private Sub GetZalreZoAsync()
        'Just need to check in case GetZalreZo wasn't finished when this function was called
        Dim TheNewConnection As Integer
        Dim NeedsBaseVersion As Boolean = False
        If m_BaseOPCSystemsVersion < 1 Then
            NeedsBaseVersion = True
        End If
        Dim TempVersion As Integer

        If NeedsBaseVersion = True Then
            ' A local service takes its version from OASVersion.VersionNumber and needs no
            ' connection. Base and node versions are then equal.
            If m_IsLocalService = True Then
                m_BaseOPCSystemsVersion = OASVersion.VersionNumber
                m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion
                Exit Sub
            End If
            Try
                If m_BaseOPCSystemsVersion < 1 Then
                    m_OPCWCF = Nothing
                    Dim TempID As String = Guid.NewGuid.ToString
                    Dim ConnectCancelled As Boolean = False
                    Dim ClientTCPPort As Integer = ClientTCPPortNumber
                    ' Default ports are ClientTCPPortNumber and the fixed firewall port. A numeric
                    ' port in the node name replaces both.
                    Dim ClientTCPFirewallPort As Integer = 58724
                    Dim Network As String = m_NetworkNode
                    ' The suffix after the last colon is split off as the port: "plant:5000"
                    ' connects to "plant" with 5000 for both ports. A suffix that is not a number
                    ' keeps the default ports, but is still removed from the host name.
                    Dim LastIndex As Integer = m_NetworkNode.LastIndexOf(":")
                    If LastIndex > -1 Then
                        Dim TempString As String = m_NetworkNode.Remove(0, LastIndex + 1)
                        Network = m_NetworkNode.Remove(LastIndex)
                        Try
                            ClientTCPPort = Convert.ToInt32(TempString)
                            ClientTCPFirewallPort = ClientTCPPort
                        Catch
                        End Try
                    End If
                    ' The result picks the port: 1 connects on the primary port, 2 on
                    ' ClientBackupPortNumber. Any other value leaves m_OPCWCF Nothing, so the
                    ' version queries are skipped, the base version stays 0 and the next tick
                    ' tries again.
                    TheNewConnection = OASNetwork.CheckPreferredNetwork(Network, ClientTCPPort, ClientTCPFirewallPort, TempID, False, ConnectCancelled)
                    ' A cancelled connect resets all state and returns; the next tick starts the
                    ' connect again.
                    If ConnectCancelled = True Then
                        m_OPCWCF = Nothing
                        m_BaseOPCSystemsVersion = 0
                        m_NodeOPCSystemsVersion = 0
                        m_RuntimeStatus = False
                        m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
                        Return
                    End If
                    Select Case TheNewConnection
                        Case 1
                            Dim TempOPC As New BrilaRel.OASTCP.OASTCPClient
                            TempOPC.Connect(Network, ClientTCPPort)
                            m_OPCWCF = TempOPC
                        Case 2
                            Dim TempOPC As New BrilaRel.OASTCP.OASTCPClient
                            TempOPC.Connect(Network, ClientBackupPortNumber)
                            m_OPCWCF = TempOPC
                    End Select
                End If

                If Not m_OPCWCF Is Nothing Then
                    Dim NeedsLegacyOPCSystemsVersion As Boolean = False
                    Try
                        Try
                            Dim BrilaRelGetVersion_2MS As New IO.MemoryStream
                            ' The request body is the integer 6 serialized with protobuf, matching
                            ' the Response_GetVersion_6 type the reply is read as.
                            Dim BrilaRelGetVersion_2 As Integer = 6
                            ProtoBuf.Serializer.Serialize(BrilaRelGetVersion_2MS, BrilaRelGetVersion_2)
                            Dim BrilaRelGetVersionByteArray_2() As Byte = BrilaRelGetVersion_2MS.ToArray
                            Dim BrilaRelOASPacketVersion1MS As New IO.MemoryStream
                            Dim BrilaRelOASpacketVersion1 As New BrilaRel.OASPacket
                            BrilaRelOASpacketVersion1.Version = 1
                            BrilaRelOASpacketVersion1.CommandNumber = 300
                            BrilaRelOASpacketVersion1.DataAsBytes = BrilaRelGetVersionByteArray_2
                            ProtoBuf.Serializer.Serialize(BrilaRelOASPacketVersion1MS, BrilaRelOASpacketVersion1)
                            Dim BrilaRelOASPacketVersion2_2 As Byte() = BrilaRelOASPacketVersion1MS.ToArray
                            Dim GetVersionPreviousResponse_2 As Byte() = m_OPCWCF.SecureBrilaRel(BrilaRelOASPacketVersion2_2, ServiceUserName, EncryptedServicePassword, False)
                            Dim GetVersionResponse_28_2 As BrilaRel.Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New IO.MemoryStream(GetVersionPreviousResponse_2))
                            ' A version below 1 is handled like a failure and sends the query down
                            ' the legacy path.
                            If GetVersionResponse_28_2.OASVersion < 1 Then
                                NeedsLegacyOPCSystemsVersion = True
                            Else
                                TempVersion = GetVersionResponse_28_2.OASVersion
                                m_BaseOPCSystemsVersion = TempVersion
                            End If
                        Catch ex As Exception
                            NeedsLegacyOPCSystemsVersion = True
                        End Try
                        If NeedsLegacyOPCSystemsVersion = True Then
                            Try
                                ' Legacy query: header 1, method "GetVersion" and a one-element
                                ' parameter array, serialized by ClassByteConvert. Element 0 of
                                ' the decoded reply is the version.
                                Dim GetVersionArray(2) As Object
                                GetVersionArray(0) = 1
                                GetVersionArray(1) = "GetVersion"
                                Dim GetVersionParams(0) As Object
                                GetVersionParams(0) = 1
                                GetVersionArray(2) = GetVersionParams
                                TempVersion = CInt(ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(GetVersionArray)))(0))
                                m_BaseOPCSystemsVersion = TempVersion
                            Catch ex As Exception
                                ' A failed legacy query is retried on the backup port only if the
                                ' primary connection was used. The host is cut at up to two
                                ' trailing colons, so "plant:5000" and "plant:5000:6000" both
                                ' become "plant". If the backup check does not return 2, the base
                                ' version stays unset and a later tick tries again.
                                If TheNewConnection = 1 Then
                                    Dim TempID As String = Guid.NewGuid.ToString
                                    Dim ConnectCancelled As Boolean = False
                                    Dim ClientTCPBackupPort As Integer = 58724
                                    Dim NewN As String = NetworkNode
                                    Dim cLast As Integer = NetworkNode.LastIndexOf(":")
                                    If cLast > -1 Then
                                        NewN = NetworkNode.Remove(cLast)
                                        cLast = NewN.LastIndexOf(":")
                                        If cLast > -1 Then
                                            NewN = NewN.Remove(cLast)
                                        End If
                                    End If
                                    TheNewConnection = OASNetwork.CheckPreferredNetwork(NewN, ClientBackupPortNumber, ClientTCPBackupPort, TempID, True, ConnectCancelled)
                                    If TheNewConnection = 2 Then
                                        Dim TempOPC As New BrilaRel.OASTCP.OASTCPClient
                                        TempOPC.Connect(NewN, ClientBackupPortNumber)
                                        m_OPCWCF = TempOPC
                                        Dim BrilaRelGetVersion_2MS As New IO.MemoryStream
                                        Dim BrilaRelGetVersion_2 As Integer = 6
                                        ProtoBuf.Serializer.Serialize(BrilaRelGetVersion_2MS, BrilaRelGetVersion_2)
                                        Dim BrilaRelGetVersionByteArray_2() As Byte = BrilaRelGetVersion_2MS.ToArray
                                        Dim BrilaRelOASPacketVersion1MS As New IO.MemoryStream
                                        Dim BrilaRelOASpacketVersion1 As New BrilaRel.OASPacket
                                        BrilaRelOASpacketVersion1.Version = 1
                                        BrilaRelOASpacketVersion1.CommandNumber = 300
                                        BrilaRelOASpacketVersion1.DataAsBytes = BrilaRelGetVersionByteArray_2
                                        ProtoBuf.Serializer.Serialize(BrilaRelOASPacketVersion1MS, BrilaRelOASpacketVersion1)
                                        Dim BrilaRelOASPacketVersion2_2 As Byte() = BrilaRelOASPacketVersion1MS.ToArray
                                        Dim GetVersionPreviousResponse_2 As Byte() = m_OPCWCF.SecureBrilaRel(BrilaRelOASPacketVersion2_2, ServiceUserName, EncryptedServicePassword, False)
                                        Dim GetVersionResponse_28_2 As BrilaRel.Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New IO.MemoryStream(GetVersionPreviousResponse_2))
                                        If GetVersionResponse_28_2.OASVersion < 1 Then
                                            NeedsLegacyOPCSystemsVersion = True
                                        Else
                                            TempVersion = GetVersionResponse_28_2.OASVersion
                                            m_BaseOPCSystemsVersion = TempVersion
                                        End If
                                    End If
                                End If
                            End Try
                        End If

                        ' For a remote host the node version is queried separately; otherwise it
                        ' equals the base. The flag is reset first, so a legacy fallback used for
                        ' the base does not force the legacy path for the node.
                        If m_RemoteSCADAHostName <> "" Then
                            NeedsLegacyOPCSystemsVersion = False
                            ' The protobuf node query needs base 300 or newer and names the remote
                            ' host in the packet header. If it fails, or the base is older, the
                            ' six-element named GetVersion call is used.
                            If m_BaseOPCSystemsVersion >= 300 Then

                                Try
                                    Dim BrilaRelGetVersion_2MS As New IO.MemoryStream
                                    Dim BrilaRelGetVersion_2 As Integer = 6
                                    ProtoBuf.Serializer.Serialize(BrilaRelGetVersion_2MS, BrilaRelGetVersion_2)
                                    Dim BrilaRelGetVersionByteArray_2() As Byte = BrilaRelGetVersion_2MS.ToArray
                                    Dim BrilaRelOASPacketVersion1MS As New IO.MemoryStream
                                    Dim BrilaRelOASpacketVersion1 As New BrilaRel.OASPacket
                                    BrilaRelOASpacketVersion1.Version = 2
                                    BrilaRelOASpacketVersion1.LDCMode = 1
                                    BrilaRelOASpacketVersion1.LDCHost = m_RemoteSCADAHostName
                                    BrilaRelOASpacketVersion1.CommandNumber = 300
                                    BrilaRelOASpacketVersion1.DataAsBytes = BrilaRelGetVersionByteArray_2
                                    ProtoBuf.Serializer.Serialize(BrilaRelOASPacketVersion1MS, BrilaRelOASpacketVersion1)
                                    Dim BrilaRelOASPacketVersion2_2 As Byte() = BrilaRelOASPacketVersion1MS.ToArray
                                    Dim GetVersionPreviousResponse_2 As Byte() = m_OPCWCF.SecureBrilaRel(BrilaRelOASPacketVersion2_2, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")
                                    Dim GetVersionResponse_28_2 As BrilaRel.Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New IO.MemoryStream(GetVersionPreviousResponse_2))
                                    If GetVersionResponse_28_2.OASVersion < 1 Then
                                        NeedsLegacyOPCSystemsVersion = True
                                    Else
                                        TempVersion = GetVersionResponse_28_2.OASVersion
                                        m_NodeOPCSystemsVersion = TempVersion
                                    End If
                                Catch ex As Exception
                                    NeedsLegacyOPCSystemsVersion = True
                                End Try
                            Else
                                NeedsLegacyOPCSystemsVersion = True
                            End If
                            If NeedsLegacyOPCSystemsVersion = True Then
                                If m_RemoteSCADAHostName <> "" Then
                                    Dim Temp(5) As Object
                                    Temp(0) = 2
                                    Temp(1) = 1
                                    Temp(2) = m_RemoteSCADAHostName
                                    Temp(3) = ""
                                    Temp(4) = "GetVersion"
                                    Dim Params(0) As Object
                                    Params(0) = 1
                                    Temp(5) = Params
                                    TempVersion = CInt(ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Temp)))(0))
                                    m_NodeOPCSystemsVersion = TempVersion
                                Else
                                    m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion
                                End If
                            End If
                        Else
                            m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion
                        End If
                    Catch ex As Exception
                        m_NodeOPCSystemsVersion = 0
                        m_RuntimeStatus = False
                        m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
                    End Try
                End If
            Catch ex As Exception
                m_OPCWCF = Nothing
                m_BaseOPCSystemsVersion = 0
                m_NodeOPCSystemsVersion = 0
                m_RuntimeStatus = False
                m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
            End Try
        ElseIf m_NodeOPCSystemsVersion < 1 Then
            If m_IsLocalService = True Then
                m_BaseOPCSystemsVersion = OASVersion.VersionNumber
                m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion
                Exit Sub
            End If
            Try
                ' A remote host is queried the same way as above, protobuf first when the base is
                ' 300 or newer and then the legacy call. A direct node copies the base.
                If m_RemoteSCADAHostName <> "" Then
                    Dim NeedsLegacyOPCSystemsVersion As Boolean = False
                    If m_BaseOPCSystemsVersion >= 300 Then
                        Try
                            Dim BrilaRelGetVersion_2MS As New IO.MemoryStream
                            Dim BrilaRelGetVersion_2 As Integer = 6
                            ProtoBuf.Serializer.Serialize(BrilaRelGetVersion_2MS, BrilaRelGetVersion_2)
                            Dim BrilaRelGetVersionByteArray_2() As Byte = BrilaRelGetVersion_2MS.ToArray
                            Dim BrilaRelOASPacketVersion1MS As New IO.MemoryStream
                            Dim BrilaRelOASpacketVersion1 As New BrilaRel.OASPacket
                            BrilaRelOASpacketVersion1.Version = 2
                            BrilaRelOASpacketVersion1.LDCMode = 1
                            BrilaRelOASpacketVersion1.LDCHost = m_RemoteSCADAHostName
                            BrilaRelOASpacketVersion1.CommandNumber = 300
                            BrilaRelOASpacketVersion1.DataAsBytes = BrilaRelGetVersionByteArray_2
                            ProtoBuf.Serializer.Serialize(BrilaRelOASPacketVersion1MS, BrilaRelOASpacketVersion1)
                            Dim BrilaRelOASPacketVersion2_2 As Byte() = BrilaRelOASPacketVersion1MS.ToArray
                            Dim GetVersionPreviousResponse_2 As Byte() = m_OPCWCF.SecureBrilaRel(BrilaRelOASPacketVersion2_2, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")
                            Dim GetVersionResponse_28_2 As BrilaRel.Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New IO.MemoryStream(GetVersionPreviousResponse_2))
                            If GetVersionResponse_28_2.OASVersion < 1 Then
                                NeedsLegacyOPCSystemsVersion = True
                            Else
                                TempVersion = GetVersionResponse_28_2.OASVersion
                                m_NodeOPCSystemsVersion = TempVersion
                            End If
                        Catch ex As Exception
                            NeedsLegacyOPCSystemsVersion = True
                        End Try
                    Else
                        NeedsLegacyOPCSystemsVersion = True
                    End If
                    If NeedsLegacyOPCSystemsVersion = True Then
                        Dim Params(0) As Object
                        Params(0) = 1
                        Dim Temp(5) As Object
                        Temp(0) = 2
                        Temp(1) = 1
                        Temp(2) = m_RemoteSCADAHostName
                        Temp(3) = ""
                        Temp(4) = "GetVersion"
                        Temp(5) = Params
                        TempVersion = CInt(ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Temp)))(0))
                        m_NodeOPCSystemsVersion = TempVersion
                    End If
                Else
                    m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion
                End If
            Catch ex As Exception
                m_NodeOPCSystemsVersion = 0
                m_RuntimeStatus = False
                m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
                Dim NeedsLegacyOPCSystemsVersion As Boolean = False
                Try
                    Dim BrilaRelGetVersion_2MS As New IO.MemoryStream
                    Dim BrilaRelGetVersion_2 As Integer = 6
                    ProtoBuf.Serializer.Serialize(BrilaRelGetVersion_2MS, BrilaRelGetVersion_2)
                    Dim BrilaRelGetVersionByteArray_2() As Byte = BrilaRelGetVersion_2MS.ToArray
                    Dim BrilaRelOASPacketVersion1MS As New IO.MemoryStream
                    Dim BrilaRelOASpacketVersion1 As New BrilaRel.OASPacket
                    BrilaRelOASpacketVersion1.Version = 1
                    BrilaRelOASpacketVersion1.CommandNumber = 300
                    BrilaRelOASpacketVersion1.DataAsBytes = BrilaRelGetVersionByteArray_2
                    ProtoBuf.Serializer.Serialize(BrilaRelOASPacketVersion1MS, BrilaRelOASpacketVersion1)
                    Dim BrilaRelOASPacketVersion2_2 As Byte() = BrilaRelOASPacketVersion1MS.ToArray
                    Dim GetVersionPreviousResponse_2 As Byte() = m_OPCWCF.SecureBrilaRel(BrilaRelOASPacketVersion2_2, ServiceUserName, EncryptedServicePassword, False)
                    Dim GetVersionResponse_28_2 As BrilaRel.Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New IO.MemoryStream(GetVersionPreviousResponse_2))
                    If GetVersionResponse_28_2.OASVersion < 1 Then
                        NeedsLegacyOPCSystemsVersion = True
                    Else
                        TempVersion = GetVersionResponse_28_2.OASVersion
                        m_BaseOPCSystemsVersion = TempVersion
                    End If
                Catch
                    NeedsLegacyOPCSystemsVersion = True
                End Try
                If NeedsLegacyOPCSystemsVersion = True Then
                    Try
                        Dim GetVersionArray(2) As Object
                        GetVersionArray(0) = 1
                        GetVersionArray(1) = "GetVersion"
                        Dim GetVersionParams(0) As Object
                        GetVersionParams(0) = 1
                        GetVersionArray(2) = GetVersionParams
                        TempVersion = CInt(ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(GetVersionArray)))(0))
                        m_BaseOPCSystemsVersion = TempVersion
                    Catch
                        m_OPCWCF = Nothing
                        m_BaseOPCSystemsVersion = 0
                    End Try
                End If
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Asks the node whether it is started and stores the answer in m_RuntimeStatus. It first
    ''' resets m_NoValuesCount, so every call restarts the count of empty legacy polls. An unknown
    ''' node version gives False without any call.
    ''' </summary>
    Private Sub CheckRuntimeStatus()
        m_NoValuesCount = 0
        If m_NodeOPCSystemsVersion < 1 Then
            m_RuntimeStatus = False
            Return
        End If
        Dim TempBool As Boolean = False
        Try
            If m_IsLocalService = True Then
                ' A local service reads the RuntimeStarted value of this process.
                TempBool = RuntimeStarted
            Else
                If m_NodeOPCSystemsVersion >= 300 And Not m_IsLocalService Then
                    Dim SendDataMS As New IO.MemoryStream
                    Dim SendOASPacket As New BrilaRel.OASPacket
                    If m_RemoteSCADAHostName <> "" Then
                        SendOASPacket.Version = 2
                        SendOASPacket.LDCMode = 1
                        SendOASPacket.LDCHost = m_RemoteSCADAHostName
                    Else
                        SendOASPacket.Version = 1
                    End If
                    ' Command 310 carries no body, and the reply is a protobuf-serialized Boolean.
                    SendOASPacket.CommandNumber = 310
                    ProtoBuf.Serializer.Serialize(SendDataMS, SendOASPacket)
                    Dim SendDataArray() As Byte = SendDataMS.ToArray

                    Dim GetResponseArray() As Byte
                    GetResponseArray = m_OPCWCF.SecureBrilaRel(SendDataArray, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")
                    TempBool = ProtoBuf.Serializer.Deserialize(Of Boolean)(New IO.MemoryStream(GetResponseArray))
                Else
                    ' The legacy form asks SecureGetOPCSystemsObject for "Started" and expects
                    ' "Success" followed by the value. Any other reply shape leaves TempBool
                    ' False, which is stored as not in runtime. The direct form sends an empty
                    ' user name and password.
                    Dim Tempy As Object()
                    If m_RemoteSCADAHostName <> "" Then
                        Dim Temp(5) As Object
                        Temp(0) = 2
                        Temp(1) = 1
                        Temp(2) = m_RemoteSCADAHostName
                        Temp(3) = ""
                        Temp(4) = "SecureGetOPCSystemsObject"
                        Dim Params(3) As Object
                        Params(0) = 1
                        If m_NodeOPCSystemsVersion < 311 Then
                            Params(1) = ServiceUserName
                            Params(2) = EncryptedServicePassword
                        Else
                            If m_RemoteSCADAHostName <> "" Then
                                Params(1) = ""
                                Params(2) = BrilaRel.ABFunctions.ComputeABAsString(ServiceUserName, EncryptedServicePassword)
                            End If
                        End If
                        Params(3) = "Started"
                        Temp(5) = Params
                        Tempy = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Temp)))
                    Else
                        Dim Temp(2) As Object
                        Temp(0) = 1
                        Temp(1) = "SecureGetOPCSystemsObject"
                        Dim Params(3) As Object
                        Params(0) = 1
                        Params(1) = ""
                        Params(2) = ""
                        Params(3) = "Started"
                        Temp(2) = Params
                        Tempy = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Temp)))
                    End If
                    If Not (Tempy Is Nothing) Then
                        If Tempy.GetLength(0) > 1 Then
                            If CStr(Tempy(0)) = "Success" Then
                                TempBool = CBool(Tempy(1))
                            End If
                        End If
                    Else
                        ' A Nothing reply is treated as a lost node: the node version is cleared
                        ' and a refresh queued, and for a direct node the client is also dropped
                        ' so the next tick reconnects. m_RuntimeStatus is still stored from
                        ' TempBool, which is False here.
                        m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
                        m_NodeOPCSystemsVersion = 0
                        If m_RemoteSCADAHostName = "" Then
                            m_OPCWCF = Nothing
                            m_BaseOPCSystemsVersion = 0
                        End If
                    End If
                End If
            End If
            m_RuntimeStatus = TempBool
        Catch ex As Exception
            m_OPCWCF = Nothing
            m_BaseOPCSystemsVersion = 0
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
            m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
        End Try
    End Sub

    ''' <summary>
    ''' Queues the first refresh. It is sent on the first tick at which the node version is known
    ''' and runtime is True.
    ''' </summary>
    Friend Sub StartRuntime()
        m_InRuntime = True
        m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
    End Sub

    ''' <summary>
    ''' Stops refreshes and asks the next tick to unregister through RemoveServiceProcess. The
    ''' timers keep polling.
    ''' </summary>
    Friend Sub StopRuntime()
        m_InRuntime = False
        m_RemoveService = True
    End Sub

    ''' <summary>
    ''' Unregisters this instance's alarm broadcasts on the serving node, once per StopRuntime. The
    ''' flag is cleared before the call, so a removal that is skipped (unknown node version) or
    ''' fails (the exception is swallowed) is not tried again.
    ''' </summary>
    Friend Sub RemoveServiceProcess()
        If m_RemoveService Then
            m_RemoveService = False
            If m_NodeOPCSystemsVersion >= 1 Then
                Try
                    If m_NodeOPCSystemsVersion >= 300 And Not (m_RemoteSCADAHostName <> "" And NetworkNode = "localhost") And Not (m_RemoteSCADAHostName = "" And m_IsLocalService) Then
                        Dim Remove As New BrilaRel.Remove_Alarm_Broadcasts
                        Remove.Version = 1
                        ' The node-level key is NetworkNode followed by SendInstanceGUID, which
                        ' itself begins with NetworkNode. For node "srv" with no remote host it is
                        ' "srv" & "srv.RemoteSCADAHost." & InstanceGUID. The alarm-level key is
                        ' SendInstanceGUID alone.
                        Remove.NetworkNodeInstanceGUID = NetworkNode & SendInstanceGUID
                        Remove.AlarmInstanceGUID = SendInstanceGUID
                        Dim RemoveMS As New IO.MemoryStream
                        ProtoBuf.Serializer.Serialize(RemoveMS, Remove)
                        Dim RemoveArray() As Byte = RemoveMS.ToArray

                        Dim SendDataMS As New IO.MemoryStream
                        Dim SendOASPacket As New BrilaRel.OASPacket
                        If m_RemoteSCADAHostName <> "" Then
                            SendOASPacket.Version = 2
                            SendOASPacket.LDCMode = 1
                            SendOASPacket.LDCHost = m_RemoteSCADAHostName
                        Else
                            SendOASPacket.Version = 1
                        End If
                        SendOASPacket.CommandNumber = 38
                        SendOASPacket.DataAsBytes = RemoveArray
                        ProtoBuf.Serializer.Serialize(SendDataMS, SendOASPacket)
                        Dim SendDataArray() As Byte = SendDataMS.ToArray

                        m_OPCWCF.SecureBrilaRel(SendDataArray, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")
                    Else
                        ' Routing follows the refresh: protobuf command 38 for node 300 and up
                        ' outside the local cases, otherwise the named RemoveAlarmBroadcasts call,
                        ' in-process for a local target.
                        If m_RemoteSCADAHostName <> "" Then
                            Dim Tempy(5) As Object
                            Tempy(0) = 2
                            Tempy(1) = 1
                            Tempy(2) = m_RemoteSCADAHostName
                            Tempy(3) = ""
                            Tempy(4) = "RemoveAlarmBroadcasts"
                            Dim Params(3) As Object
                            Params(0) = 1
                            Params(1) = NetworkNode & SendInstanceGUID
                            Params(2) = SendInstanceGUID
                            Params(3) = False
                            Tempy(5) = Params
                            If NetworkNode = "localhost" Then
                                OASNetwork.SecureLocalOPCSystems(Tempy)
                            Else
                                m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Tempy))
                            End If
                        Else
                            Dim Tempy(2) As Object
                            Tempy(0) = 1
                            Tempy(1) = "RemoveAlarmBroadcasts"
                            Dim Params(3) As Object
                            Params(0) = 1
                            Params(1) = NetworkNode & SendInstanceGUID
                            Params(2) = SendInstanceGUID
                            Params(3) = False
                            Tempy(2) = Params
                            If m_IsLocalService Then
                                OASNetwork.SecureLocalOPCSystems(Tempy)
                            Else
                                m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Tempy))
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pulls the alarms queued on the serving node for SendInstanceGUID and appends each one as a
    ''' ClassAlarmData to alarmDataQueue. Nodes 300 and up that are not a local service use protobuf
    ''' command 367, which returns an Alarm_Master_Packet; other nodes use the named
    ''' SyncGetAlarmData call, which returns an object array. A Nothing reply triggers a runtime
    ''' check and possibly a refresh, and exceptions reset state the same way the other calls do.
    ''' </summary>
    Private Sub GetSyncValuesFromNode()
        Try
            Dim TempLost As Object() = Nothing
            Dim TempMasterPacket As BrilaRel.Alarm_Master_Packet = Nothing
            If m_NodeOPCSystemsVersion > 0 Then
                Try
                    Dim GotProtobuf As Boolean = False
                    ' This test excludes only the local service, so unlike the refresh, a remote
                    ' host reached through localhost is polled with protobuf over m_OPCWCF.
                    If m_NodeOPCSystemsVersion >= 300 And Not m_IsLocalService Then
                        GotProtobuf = True
                        Dim GetRequestMS As New IO.MemoryStream
                        Dim GetRequest As New BrilaRel.Version_String
                        GetRequest.Version = 1
                        GetRequest.TheString = SendInstanceGUID
                        ProtoBuf.Serializer.Serialize(GetRequestMS, GetRequest)
                        Dim GetRequestArray() As Byte = GetRequestMS.ToArray

                        Dim SendDataMS As New IO.MemoryStream
                        Dim SendOASPacket As New BrilaRel.OASPacket
                        If m_RemoteSCADAHostName <> "" Then
                            SendOASPacket.Version = 2
                            SendOASPacket.LDCMode = 1
                            SendOASPacket.LDCHost = m_RemoteSCADAHostName
                        Else
                            SendOASPacket.Version = 1
                        End If
                        SendOASPacket.CommandNumber = 367
                        SendOASPacket.DataAsBytes = GetRequestArray
                        ProtoBuf.Serializer.Serialize(SendDataMS, SendOASPacket)
                        Dim SendDataArray() As Byte = SendDataMS.ToArray

                        Dim GetResponseArray() As Byte
                        GetResponseArray = m_OPCWCF.SecureBrilaRel(SendDataArray, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")
                        TempMasterPacket = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Alarm_Master_Packet)(New IO.MemoryStream(GetResponseArray))
                    Else
                        If m_RemoteSCADAHostName <> "" Then
                            Dim Tempy(5) As Object
                            Tempy(0) = 2
                            Tempy(1) = 1
                            Tempy(2) = m_RemoteSCADAHostName
                            Tempy(3) = ""
                            Tempy(4) = "SyncGetAlarmData"
                            Dim Params(1) As Object
                            Params(0) = 1
                            Params(1) = SendInstanceGUID
                            Tempy(5) = Params
                            If NetworkNode = "localhost" Then
                                TempLost = OASNetwork.SecureLocalOPCSystems(Tempy)
                            Else
                                TempLost = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Tempy)))
                            End If
                        Else
                            Dim Tempy(2) As Object
                            Tempy(0) = 1
                            Tempy(1) = "SyncGetAlarmData"
                            Dim Params(1) As Object
                            Params(0) = 1
                            Params(1) = SendInstanceGUID
                            Tempy(2) = Params
                            If m_IsLocalService Then
                                TempLost = OASNetwork.SecureLocalOPCSystems(Tempy)
                            Else
                                TempLost = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(Tempy)))
                            End If
                        End If
                    End If
                    ' VB And binds tighter than Or, so this means: the reply for whichever path
                    ' was used is Nothing.
                    If GotProtobuf = False And (TempLost Is Nothing) Or GotProtobuf = True And (TempMasterPacket Is Nothing) Then
                        CheckRuntimeStatus()
                        If m_RuntimeStatus = False Then
                            m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
                        Else
                            ' Runtime is on, but after earlier data the node now returns nothing.
                            ' A refresh is queued to register again, and the flag is cleared so
                            ' repeated empty replies queue it only once until data arrives again.
                            If m_ObjectValuesReceived Then
                                m_ObjectValuesReceived = False
                                m_SecureSyncRefreshAlarmDataWithUserAndFilter = True

                            End If
                        End If
                    ElseIf GotProtobuf Then
                        ' Only a non-empty Alarm_Packets array is enqueued. Each element is passed
                        ' as the protobuf packet with the final argument True, and the
                        ' object-array argument is Nothing.
                        If Not (TempMasterPacket.Alarm_Packets Is Nothing) Then
                            If TempMasterPacket.Alarm_Packets.Length > 0 Then
                                m_ObjectValuesReceived = True
                                Dim TempProtobufVersion As Integer = TempMasterPacket.Version
                                Dim TempCount As Integer
                                If Not (TempMasterPacket.Alarm_Packets Is Nothing) Then
                                    TempCount = TempMasterPacket.Alarm_Packets.Length
                                End If
                                If TempCount > 0 Then
                                    m_NoValuesCount = 0
                                    ' Holding the lock keeps one batch from being split across two
                                    ' drains. It also stops GetAlarmDataQueue from replacing the
                                    ' queue between its copy and the swap, which would lose items
                                    ' enqueued in that gap.
                                    SyncLock alarmDataQueueLock
                                        For L As Integer = 0 To TempCount - 1
                                            alarmDataQueue.Enqueue(New ClassAlarmData(Nothing, NetworkNode, m_RemoteSCADAHostName, m_NodeOPCSystemsVersion, Nothing, False, TempMasterPacket.Alarm_Packets(L), True))
                                        Next
                                    End SyncLock
                                Else
                                    m_NoValuesCount += 1
                                End If

                            End If
                        End If
                    Else
                        ' Legacy reply layout: element 0 is a version, element 1 is the alarm
                        ' count, and the alarms follow from element 2, each an object array. A
                        ' count of 3 reads elements 2, 3 and 4. A count of 0 raises
                        ' m_NoValuesCount, which ProcessValuesMaster compares with 10.
                        If TempLost.GetLength(0) > 0 Then
                            m_ObjectValuesReceived = True
                            Dim TempProtobufVersion As Integer = CInt(TempLost(0))
                            Dim TempCount As Integer = CInt(TempLost(1))
                            If TempCount > 0 Then
                                m_NoValuesCount = 0
                                SyncLock alarmDataQueueLock
                                    For L As Integer = 0 To TempCount - 1
                                        Dim TheAlarm As Object() = DirectCast(TempLost(L + 2), Object())
                                        alarmDataQueue.Enqueue(New ClassAlarmData(TheAlarm, NetworkNode, m_RemoteSCADAHostName, m_NodeOPCSystemsVersion, Nothing, False, Nothing, False))
                                    Next
                                End SyncLock
                            Else
                                m_NoValuesCount += 1
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' As in the refresh, a direct node also loses its client and base version,
                    ' while a remote host keeps its connection and only rediscovers the node
                    ' version.
                    If m_RemoteSCADAHostName = "" Then
                        m_OPCWCF = Nothing
                        m_BaseOPCSystemsVersion = 0
                    End If
                    m_NodeOPCSystemsVersion = 0
                    m_RuntimeStatus = False
                    m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
                End Try

            End If
        Catch ex As Exception
            If m_RemoteSCADAHostName = "" Then
                m_OPCWCF = Nothing
                m_BaseOPCSystemsVersion = 0
            End If
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
            m_SecureSyncRefreshAlarmDataWithUserAndFilter = True
        End Try
    End Sub

    ''' <summary>
    ''' Gives the consumer everything polled since the last call and starts a new empty queue. When
    ''' the queue is empty the array is declared with upper bound -1, which is a zero-length array,
    ''' and the existing queue is kept.
    ''' </summary>
    Friend Function GetAlarmDataQueue() As ClassAlarmData()
        SyncLock alarmDataQueueLock
            ' Create an array with the same size as the queue
            Dim thisQueue(alarmDataQueue.Count - 1) As ClassAlarmData
            ' Copy all data in the queue into the array and start a new queue
            If alarmDataQueue.Count > 0 Then
                alarmDataQueue.CopyTo(thisQueue, 0)
                alarmDataQueue = New ConcurrentQueue(Of Object)
            End If
            ' Return the array
            GetAlarmDataQueue = thisQueue
        End SyncLock
    End Function


    ''' <summary>
    ''' Runs every 10 s to detect a ProcessValuesMaster that has stopped completing ticks, for
    ''' example one blocked in a network call. Ticks skipped by TryEnter do not count as progress.
    ''' After six checks in a row with an unchanged counter, about 60 s, it logs the stopped message
    ''' once, because it checks for exactly 6. The first check that sees progress after that logs
    ''' that the thread runs again and resets the count.
    ''' </summary>
    Private Sub MonitorThread(ByVal state As Object)
        If m_InThreadMonitor = False Then
            m_InThreadMonitor = True
            If m_LastProcessValuesMasterThreadCount = m_ProcessValuesMasterThreadCount Then
                m_StuckCount += 1
                If m_StuckCount = 6 Then
                    If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotificationNetworkNode: ProcessValuesMaster Thread is Stopped: NetworkNode: " & m_NetworkNode & " RemoteSCADAHost: " & m_RemoteSCADAHostName)
                End If
            Else
                m_LastProcessValuesMasterThreadCount = m_ProcessValuesMasterThreadCount
                If m_StuckCount >= 6 Then
                    If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("ClassAlarmNotificationNetworkNode: ProcessValuesMaster Thread is Running: NetworkNode: " & m_NetworkNode & " RemoteSCADAHost: " & m_RemoteSCADAHostName)
                End If
                m_StuckCount = 0
            End If
            m_InThreadMonitor = False
        End If
    End Sub

    ''' <summary>
    ''' Body of each 100 ms tick. With Monitor.TryEnter an overlapping tick returns at once instead
    ''' of waiting, so at most one pass runs at a time and a slow call only delays later passes. The
    ''' order matters: unregistering comes first, discovery must set the node version before the
    ''' runtime check and the refresh can send anything, and a due refresh goes out before the poll
    ''' on the same tick.
    ''' </summary>
    Private Sub ProcessValuesMaster(ByVal state As Object)
        If Monitor.TryEnter(m_ProcessValuesMasterLock) Then
            m_InProcessValuesMaster = True
            Try
                RemoveServiceProcess()
                If m_NodeOPCSystemsVersion < 1 Then
                    If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("ClassAlarmNotificationNetworkNode: GetZalreZoAsync: " & m_NetworkNode & " RemoteSCADAHost: " & m_RemoteSCADAHostName)
                    GetZalreZoAsync()
                End If
                ' Runtime is rechecked when it is off, or after more than ten empty legacy polls,
                ' which is at least 1.1 s at the 100 ms period. The log line fires only in the
                ' second case, because runtime was still believed to be on.
                If m_RuntimeStatus = False Or m_NoValuesCount > 10 Then
                    If m_RuntimeStatus Then
                        If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("ClassAlarmNotificationNetworkNode: ProcessValuesMaster: Not in Runtime: NetworkNode: " & m_NetworkNode & " RemoteSCADAHost: " & m_RemoteSCADAHostName)
                    End If
                    CheckRuntimeStatus()
                End If
                ' The flag is cleared even when m_InRuntime is False, so a request made outside
                ' runtime is dropped; StartRuntime queues a new one.
                If m_SecureSyncRefreshAlarmDataWithUserAndFilter And m_NodeOPCSystemsVersion > 0 And m_RuntimeStatus Then
                    m_SecureSyncRefreshAlarmDataWithUserAndFilter = False
                    If m_InRuntime Then
                        If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("ClassAlarmNotificationNetworkNode: SecureSyncRefreshAlarmDataWithUserAndFilter: " & m_NetworkNode & " RemoteSCADAHost: " & m_RemoteSCADAHostName)
                        SecureSyncRefreshAlarmDataWithUserAndFilter()
                    End If
                End If

                GetSyncValuesFromNode()
                ' Incremented only when a pass reaches this point; MonitorThread watches this
                ' counter.
                m_ProcessValuesMasterThreadCount += 1
            Catch ex As Exception
                If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotificationNetworkNode: ProcessValuesMaster: NetworkNode: " & m_NetworkNode & " RemoteSCADAHost: " & m_RemoteSCADAHostName & " Main Exception: " & ex.Message)
            End Try
            m_InProcessValuesMaster = False
            Monitor.Exit(m_ProcessValuesMasterLock)
        End If

    End Sub

End Class
