' Polls one network node for alarm log data on a 100 ms timer, either directly or through a remote
' SCADA host named with the node, and queues each received alarm as a ClassAlarmData object for
' callers to drain with GetAlarmDataQueue. Each tick of ProcessValuesMaster sends a pending
' broadcast removal, recovers the service and node versions if they are unknown, rechecks runtime
' status when needed, sends a requested full refresh, and then fetches new alarm data. All steps
' share the version fields, the runtime flag and the refresh flag. A failed call resets the node
' version, and also the base version when there is no remote host, to zero, which makes the next
' tick rediscover the connection. Requests take one of three routes: protobuf packets for nodes at
' version 300 or above, serialized object arrays over m_OPCWCF, or in-process calls to
' OASNetwork.SecureLocalOPCSystems.
Imports System.IO
Imports System.Threading
Imports ProtoBuf

''' <summary>
''' The constructor starts the polling timer. StartRuntime, StopRuntime and Retire only change flags
''' or the timer, and the next tick acts on them.
''' </summary>
Public Class ClassAlarmDBNetworkNode

    ''' <summary>
    ''' Holds the connection used for every remote request. It is set by GetZalreZoAsync and set to
    ''' Nothing on failures, which forces a reconnect. A local service never uses it.
    ''' </summary>
    Private m_OPCWCF As BrilaRel.IOPCWCF
    ''' <summary>
    ''' May carry a ":port" suffix, which GetZalreZoAsync strips off before connecting. An empty
    ''' value becomes "localhost" in the constructor.
    ''' </summary>
    Private m_NetworkNode As String = ""
    ''' <summary>
    ''' When not empty, packets are sent as Version 2 with LDCMode 1 and LDCHost set to this name.
    ''' Object arrays start with {2, 1, host, ""} so the connected service forwards them to this
    ''' host.
    ''' </summary>
    Private m_RemoteSCADAHostName As String = ""
    ''' <summary>
    ''' True only when the node is localhost and there is no remote host. Requests then go in
    ''' process through OASNetwork instead of m_OPCWCF.
    ''' </summary>
    Private m_IsLocalService As Boolean = False

    Friend LastMatchingIndex As Integer = 0

    Private m_LicenseMode As Integer
    ''' <summary>
    ''' Version reported by the directly connected service. A value below 1 makes GetZalreZoAsync
    ''' open a new connection before doing anything else.
    ''' </summary>
    Private m_BaseOPCSystemsVersion As Integer
    ''' <summary>
    ''' Version of the node that serves the data: the remote host when one is set, otherwise the
    ''' same as the base version. Every request is skipped while it is 0 or less. At 300 or above it
    ''' selects protobuf packets, and at 311 or above it changes how credentials are sent.
    ''' </summary>
    Private m_NodeOPCSystemsVersion As Integer
    Private m_RuntimeStatus As Boolean = False
    ''' <summary>
    ''' Incremented when an object-array fetch reports zero entries and reset whenever entries
    ''' arrive. Once it exceeds 10, ProcessValuesMaster forces a runtime check, which resets it to
    ''' 0.
    ''' </summary>
    Private m_NoValuesCount As Integer = 0
    ''' <summary>
    ''' Records that some fetch returned data. A later empty reply while the node is still running
    ''' then triggers a single full refresh.
    ''' </summary>
    Private m_ObjectValuesReceived As Boolean = False
    Private m_NETRemotingWaitCount As Integer = 200

    ''' <summary>
    ''' Holds ClassAlarmData items until a caller drains them. Draining replaces the whole queue
    ''' object instead of dequeuing items one by one.
    ''' </summary>
    Private alarmDataQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Guards each enqueued batch against the copy-and-replace in GetAlarmDataQueue. Without it,
    ''' items added between CopyTo and the swap would be lost with the old queue.
    ''' </summary>
    Private ReadOnly alarmDataQueueLock As New Object
    Private m_InProcessValuesMaster As Boolean = False
    ''' <summary>
    ''' Taken with Monitor.TryEnter, so a tick that arrives while the previous one is still running
    ''' is skipped, not queued.
    ''' </summary>
    Private ReadOnly m_ProcessValuesLock As New Object

    ''' <summary>
    ''' Created stopped, with an infinite due time and period. The constructor starts it at a 100 ms
    ''' period and Retire stops it again.
    ''' </summary>
    Private ProcessValuesTimer As New System.Threading.Timer(AddressOf ProcessValuesMaster, Nothing, Timeout.Infinite, Timeout.Infinite)

    ''' <summary>
    ''' Builds the status text for this node. It is empty when the runtime is off, or when the node
    ''' is connected and running. It is the node name, with ".host" when a remote host is set, while
    ''' the node version is unknown, and that name plus " not in Runtime" while the node is
    ''' connected but not running. Example: node "plant1", host "hostA", version 0 gives
    ''' "plant1.hostA".
    ''' </summary>
    Friend Function FailureString() As String

        If m_InRuntime Then
            If m_NodeOPCSystemsVersion < 1 Then
                If m_RemoteSCADAHostName = "" Then
                    FailureString = m_NetworkNode
                Else
                    FailureString = m_NetworkNode & "." & m_RemoteSCADAHostName
                End If
            Else
                If Not (m_RuntimeStatus) Then
                    If m_RemoteSCADAHostName = "" Then
                        FailureString = m_NetworkNode & " not in Runtime"
                    Else
                        FailureString = m_NetworkNode & "." & m_RemoteSCADAHostName & " not in Runtime"
                    End If
                Else
                    FailureString = ""
                End If
            End If
        Else
            FailureString = ""
        End If

    End Function

    ''' <summary>
    ''' Sets the routing fields and the instance identifier, then starts polling.
    ''' </summary>
    Public Sub New(ByVal NewNetworkNode As String, ByVal NewRemoteSCADAHostName As String)

        m_NetworkNode = NewNetworkNode

        ' Mapping an empty node to "localhost" lets the local-service check below, and the later
        ' "localhost" routing checks, apply to it.
        If m_NetworkNode = "" Then m_NetworkNode = "localhost"

        m_RemoteSCADAHostName = NewRemoteSCADAHostName

        ' This comparison ignores case, so "LocalHost" with no remote host also counts as a local
        ' service.
        If NetworkNode.ToLower = "localhost" And m_RemoteSCADAHostName = "" Then
            m_IsLocalService = True
        End If

        ' Gives each node and host pair its own identifier, sent with every fetch, refresh and
        ' removal. Example: node "localhost" with host "" gives "localhost.RemoteSCADAHost."
        ' followed by InstanceGUID.
        SendInstanceGUID = NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & InstanceGUID

        ' The timer starts only after every field above is set, and its first tick comes 100 ms
        ' later.
        ProcessValuesTimer.Change(100, 100)

    End Sub

    Public ReadOnly Property NetworkNode As String
        Get
            NetworkNode = m_NetworkNode
        End Get
    End Property

    Public ReadOnly Property RemoteSCADAHostName As String
        Get
            RemoteSCADAHostName = m_RemoteSCADAHostName
        End Get
    End Property

    ''' <summary>
    ''' Sends nothing itself. The next tick sends the refresh once the node version is known and the
    ''' node is running.
    ''' </summary>
    Friend Sub RefreshAllAlarmDataFromNetworkNode()
        m_SecureSyncRefreshAlarmLogDataWithUser = True
    End Sub

    ''' <summary>
    ''' Requests a full alarm log refresh on a later tick. It is set by StartRuntime, by every
    ''' failure reset and by empty replies, and ProcessValuesMaster clears it just before calling
    ''' the method below.
    ''' </summary>
    Private m_SecureSyncRefreshAlarmLogDataWithUser As Boolean = False
    ''' <summary>
    ''' Asks the node to resend its full alarm log for SendInstanceGUID, using whichever of the
    ''' three routes fits the node version and location. A failure resets the connection state and
    ''' sets the refresh flag again, so the request is retried after reconnecting.
    ''' </summary>
    Private Sub SecureSyncRefreshAlarmLogDataWithUser()

        If m_NodeOPCSystemsVersion < 1 Then Exit Sub

        If Not (m_RuntimeStatus) Then Exit Sub

        If Not (m_InRuntime) Then Exit Sub

        Try

            If Not ((m_InRuntime)) Then Exit Sub

            If m_NodeOPCSystemsVersion <= 0 Then Exit Sub

            ' Returning here sends nothing and does not set the refresh flag again.
            If m_BaseOPCSystemsVersion < 128 Then Exit Sub

            ' The packet route needs a node at version 300 or above. It excludes two cases: a
            ' remote host reached through localhost, and a local service with no remote host. Both
            ' of those use the object-array branch, which can call OASNetwork in process.
            If m_NodeOPCSystemsVersion >= 300 And Not ((m_RemoteSCADAHostName <> "" And NetworkNode = "localhost")) And Not ((m_RemoteSCADAHostName = "" And m_IsLocalService)) Then

                Dim OPCCommandArray As New BrilaRel.Refresh_Alarm_Log_With_User
                OPCCommandArray.Version = 5

                ' Credentials depend on the node version. Below 311, the service user name and
                ' encrypted password go in the command. At 311 or above with a remote host, the
                ' user name is empty and the password field holds the result of ComputeABAsString.
                ' At 311 or above without a remote host, neither field is set.
                If m_NodeOPCSystemsVersion < 311 Then
                    OPCCommandArray.UserName = ServiceUserName
                    OPCCommandArray.EncryptedPassword = EncryptedServicePassword
                Else
                    If m_RemoteSCADAHostName <> "" Then
                        OPCCommandArray.UserName = ""
                        OPCCommandArray.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(ServiceUserName, EncryptedServicePassword)
                    End If
                End If

                OPCCommandArray.InstanceGUID = SendInstanceGUID
                ' Uses the same logging group as the fetch in GetSyncValuesFromNode, so the
                ' refresh and the fetches refer to one subscription.
                OPCCommandArray.LoggingGroup = "NetworkNode"

                ' Serializes in two layers: the command is written with protobuf, and its bytes
                ' become DataAsBytes of an OASPacket that also carries the command number and
                ' routing. Only the outer packet is sent.
                Dim OutputStream As New MemoryStream
                Serializer.Serialize(Of BrilaRel.Refresh_Alarm_Log_With_User)(OutputStream, OPCCommandArray)
                Dim Request() As Byte = OutputStream.ToArray

                Dim SecurityArrayOutputStream As New MemoryStream
                Dim SecurityArray As New BrilaRel.OASPacket
                ' Version 2 with LDCMode 1 and LDCHost addresses the packet to the remote host
                ' through the connected service. Version 1 addresses the service itself.
                If m_RemoteSCADAHostName <> "" Then
                    SecurityArray.Version = 2
                    SecurityArray.LDCMode = 1
                    SecurityArray.LDCHost = m_RemoteSCADAHostName
                Else
                    SecurityArray.Version = 1
                End If
                SecurityArray.CommandNumber = 332
                SecurityArray.DataAsBytes = Request
                Serializer.Serialize(Of BrilaRel.OASPacket)(SecurityArrayOutputStream, SecurityArray)
                Dim SecureRequest() As Byte = SecurityArrayOutputStream.ToArray

                ' The reply is discarded. Only an exception changes state, through the Catch
                ' below.
                Call m_OPCWCF.SecureBrilaRel(SecureRequest, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")

            Else

                If m_RemoteSCADAHostName <> "" Then

                    ' Remote object-array layout: {2, 1, host, "", method name, arguments}. The
                    ' arguments mirror the packet fields above, in the same credential order, and
                    ' end with False.
                    Dim OPCObjectArray() As Object = New Object() _
                            {2, 1, m_RemoteSCADAHostName, "", "SecureSyncRefreshAlarmLogDataWithUser",
                            New Object() _
                            {5,
                             If(m_NodeOPCSystemsVersion < 311, ServiceUserName, If(m_RemoteSCADAHostName <> "", "", Nothing)),
                             If(m_NodeOPCSystemsVersion < 311, EncryptedServicePassword, If(m_RemoteSCADAHostName <> "", BrilaRel.ABFunctions.ComputeABAsString(ServiceUserName, EncryptedServicePassword), Nothing)),
                             SendInstanceGUID,
                             "NetworkNode",
                             False}}

                    ' A remote host reached through localhost goes in process, with no byte
                    ' conversion and no use of m_OPCWCF.
                    If NetworkNode = "localhost" Then
                        OASNetwork.SecureLocalOPCSystems(OPCObjectArray)
                    Else
                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray))
                    End If

                Else

                    ' Direct object-array layout: {1, method name, arguments}. Its last argument
                    ' is m_IsLocalService, which also selects the in-process call below.
                    Dim OPCObjectArray() As Object = New Object() _
                        {1, "SecureSyncRefreshAlarmLogDataWithUser",
                        New Object() _
                        {5,
                         If(m_NodeOPCSystemsVersion < 311, ServiceUserName, If(m_RemoteSCADAHostName <> "", "", Nothing)),
                         If(m_NodeOPCSystemsVersion < 311, EncryptedServicePassword, If(m_RemoteSCADAHostName <> "", BrilaRel.ABFunctions.ComputeABAsString(ServiceUserName, EncryptedServicePassword), Nothing)),
                         SendInstanceGUID,
                         "NetworkNode",
                         m_IsLocalService}}

                    If m_IsLocalService Then
                        OASNetwork.SecureLocalOPCSystems(OPCObjectArray)
                    Else
                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray))
                    End If

                End If

            End If

        Catch ex As Exception
            ' With a remote host, the base connection and its version are kept, so the next tick
            ' only asks for the node version again. Without one, the connection is dropped and a
            ' full reconnect follows.
            If m_RemoteSCADAHostName = "" Then
                m_BaseOPCSystemsVersion = 0
                m_OPCWCF = Nothing
            End If
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
            m_SecureSyncRefreshAlarmLogDataWithUser = True

        End Try

    End Sub

    ''' <summary>
    ''' Discovers the versions and runs on the timer thread like every other step. When the base
    ''' version is below 1, it connects and reads both the base and the node version. When only the
    ''' node version is lost, it reads that again over the existing connection. Every failure leaves
    ''' versions at 0, so the next tick tries again.
    ''' </summary>
    Private Sub GetZalreZoAsync()

        Dim VersionNumber As Integer
        Dim ConnectionType As Integer

        Dim InitialStatus As Boolean = False
        If m_BaseOPCSystemsVersion < 1 Then InitialStatus = True

        If InitialStatus Then

            ' A local service needs no connection, and both versions come from
            ' OASVersion.VersionNumber.
            If m_IsLocalService Then

                m_BaseOPCSystemsVersion = OASVersion.VersionNumber
                m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion

            Else

                Try

                    If m_BaseOPCSystemsVersion < 1 Then

                        ' Drops any previous connection before a new one is chosen. If no
                        ' transport is picked below, m_OPCWCF stays Nothing and the version query
                        ' is skipped.
                        m_OPCWCF = Nothing

                        Dim BackendSessionId As String = Guid.NewGuid.ToString

                        Dim BlockConnection As Boolean = False

                        ' Both ports default apart, ClientTCPPortNumber as primary and 58724 as
                        ' backup, until a ":port" suffix overrides both.
                        Dim NetworkNodePortNumber As Integer = ClientTCPPortNumber
                        Dim NetworkNodeBackupPortNumber As Integer = 58724
                        Dim NetworkNodeName As String = NetworkNode

                        ' Example: "plant1:5000" gives host "plant1" and ports 5000 and 5000. With
                        ' "plant1:abc", the host is still "plant1" but both ports keep their
                        ' defaults, because the conversion error is swallowed.
                        Dim StringPosition As Integer = NetworkNode.LastIndexOf(":")

                        If StringPosition > -1 Then
                            Dim PortNumber As String = NetworkNode.Remove(0, StringPosition + 1)
                            NetworkNodeName = NetworkNode.Remove(StringPosition)
                            Try
                                NetworkNodePortNumber = Convert.ToInt32(PortNumber)
                                NetworkNodeBackupPortNumber = NetworkNodePortNumber
                            Catch
                            End Try
                        End If

                        ' The returned type picks the transport below, and a True BlockConnection
                        ' after the call abandons this attempt.
                        ConnectionType = OASNetwork.CheckPreferredNetwork(NetworkNodeName, NetworkNodePortNumber, NetworkNodeBackupPortNumber, BackendSessionId, False, BlockConnection)

                        ' Resets everything so the next tick starts a full reconnect, and requests
                        ' a refresh for after that reconnect.
                        If BlockConnection Then

                            m_OPCWCF = Nothing
                            m_BaseOPCSystemsVersion = 0
                            m_NodeOPCSystemsVersion = 0
                            m_RuntimeStatus = False
                            m_SecureSyncRefreshAlarmLogDataWithUser = True

                        Else

                            ' Type 1 connects to the primary port. Type 2 connects to
                            ' ClientBackupPortNumber, not the parsed backup port. Type 3, or any
                            ' other value, leaves m_OPCWCF as Nothing.
                            Select Case ConnectionType
                                Case 3
                                    Exit Select

                                Case 1
                                    Dim OPCTCPClient = New BrilaRel.OASTCP.OASTCPClient()
                                    Call OPCTCPClient.Connect(NetworkNodeName, NetworkNodePortNumber)
                                    m_OPCWCF = OPCTCPClient

                                Case 2

                                    Dim OPCTCPBackupClient = New BrilaRel.OASTCP.OASTCPClient()
                                    Call OPCTCPBackupClient.Connect(NetworkNodeName, ClientBackupPortNumber)
                                    m_OPCWCF = OPCTCPBackupClient

                            End Select

                        End If

                    End If

                    If m_OPCWCF IsNot Nothing Then

                        Dim BaseFailed As Boolean = False

                        Try

                            Try

                                Dim OutputStream As New MemoryStream
                                ' The version query sends the integer 6 as payload under command
                                ' 300 and expects Response_GetVersion_6. A reported version below
                                ' 1 counts as a failure, and so does an exception.
                                Dim OPCCommandArray As Integer = 6
                                Serializer.Serialize(Of Integer)(OutputStream, OPCCommandArray)
                                Dim Request() As Byte = OutputStream.ToArray

                                Dim SecurityArrayOutputStream As New MemoryStream
                                Dim SecurityArray As New BrilaRel.OASPacket
                                SecurityArray.Version = 1
                                SecurityArray.CommandNumber = 300
                                SecurityArray.DataAsBytes = Request
                                Serializer.Serialize(Of BrilaRel.OASPacket)(SecurityArrayOutputStream, SecurityArray)
                                Dim SecureRequest() As Byte = SecurityArrayOutputStream.ToArray

                                Dim OPCResult() As Byte = m_OPCWCF.SecureBrilaRel(SecureRequest, ServiceUserName, EncryptedServicePassword, False)
                                Dim SendObject As BrilaRel.Response_GetVersion_6 = Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New MemoryStream(OPCResult))

                                If SendObject.OASVersion < 1 Then
                                    BaseFailed = True
                                Else
                                    VersionNumber = SendObject.OASVersion
                                    m_BaseOPCSystemsVersion = VersionNumber
                                End If

                            Catch ex As Exception
                                BaseFailed = True
                            End Try

                            ' Falls back to the object-array GetVersion call, whose reply array
                            ' holds the version as its first element.
                            If BaseFailed Then

                                Try

                                    Dim OPCObjectArray() As Object = New Object() {1, "GetVersion", New Object() {1}}
                                    VersionNumber = CInt(ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray)))(0))
                                    m_BaseOPCSystemsVersion = VersionNumber

                                Catch ex As Exception

                                    ' If both queries fail on a primary connection, it tries once
                                    ' through the backup path. The name loses up to two ":"
                                    ' suffixes, so "plant1:5000" becomes "plant1" and "a:b:c"
                                    ' becomes "a".
                                    If ConnectionType = 1 Then

                                        Dim BackupSessionId As String = Guid.NewGuid.ToString
                                        Dim BackupBlockConnection As Boolean = False
                                        Dim BackupPortNumber As Integer = 58724
                                        Dim NetworkNodeBackupName As String = NetworkNode
                                        Dim BackupStringPosition As Integer = NetworkNode.LastIndexOf(":")
                                        If BackupStringPosition > -1 Then
                                            NetworkNodeBackupName = NetworkNode.Remove(BackupStringPosition)
                                            BackupStringPosition = NetworkNodeBackupName.LastIndexOf(":")
                                            If BackupStringPosition > -1 Then NetworkNodeBackupName = NetworkNodeBackupName.Remove(BackupStringPosition)
                                        End If

                                        ConnectionType = OASNetwork.CheckPreferredNetwork(NetworkNodeBackupName, ClientBackupPortNumber, BackupPortNumber, BackupSessionId, True, BackupBlockConnection)

                                        ' Only a type 2 answer connects here. Otherwise the base
                                        ' version stays 0, the node version is copied as 0 further
                                        ' down, and the next tick reconnects. An exception in this
                                        ' block reaches the outer Catch, which zeroes the node
                                        ' version.
                                        If ConnectionType = 2 Then

                                            Dim OPCTCPBackupClient = New BrilaRel.OASTCP.OASTCPClient()
                                            Call OPCTCPBackupClient.Connect(NetworkNodeBackupName, ClientBackupPortNumber)
                                            m_OPCWCF = OPCTCPBackupClient

                                            Dim OutputStream As New MemoryStream
                                            Dim OPCCommandArray As Integer = 6
                                            Serializer.Serialize(Of Integer)(OutputStream, OPCCommandArray)
                                            Dim Request() As Byte = OutputStream.ToArray

                                            Dim SecurityArrayOutputStream As New MemoryStream
                                            Dim SecurityArray As New BrilaRel.OASPacket
                                            SecurityArray.Version = 1
                                            SecurityArray.CommandNumber = 300
                                            SecurityArray.DataAsBytes = Request
                                            Serializer.Serialize(Of BrilaRel.OASPacket)(SecurityArrayOutputStream, SecurityArray)
                                            Dim SecureRequest() As Byte = SecurityArrayOutputStream.ToArray

                                            Dim OPCResult() As Byte = m_OPCWCF.SecureBrilaRel(SecureRequest, ServiceUserName, EncryptedServicePassword, False)
                                            Dim SendObject As BrilaRel.Response_GetVersion_6 = Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New MemoryStream(OPCResult))
                                            If SendObject.OASVersion < 1 Then
                                                BaseFailed = True
                                            Else
                                                VersionNumber = SendObject.OASVersion
                                                m_BaseOPCSystemsVersion = VersionNumber
                                            End If

                                        End If

                                    End If

                                End Try

                            End If

                            ' With a remote host, the node version must be read from that host.
                            ' The base version read above only decides whether a routed packet can
                            ' be used.
                            If m_RemoteSCADAHostName <> "" Then

                                ' Clears the base result so that only the remote query decides
                                ' whether the object-array fallback runs.
                                BaseFailed = False

                                ' Routed packets need a base service at version 300 or above.
                                ' Older services go straight to the object-array GetVersion call
                                ' addressed to the host.
                                If m_BaseOPCSystemsVersion >= 300 Then

                                    Try

                                        Dim OutputStream As New MemoryStream
                                        Dim OPCCommandArray As Integer = 6
                                        Serializer.Serialize(Of Integer)(OutputStream, OPCCommandArray)
                                        Dim Request() As Byte = OutputStream.ToArray

                                        Dim SecurityArrayOutputStream As New MemoryStream
                                        Dim SecurityArray As New BrilaRel.OASPacket
                                        SecurityArray.Version = 2
                                        SecurityArray.LDCMode = 1
                                        SecurityArray.LDCHost = m_RemoteSCADAHostName
                                        SecurityArray.CommandNumber = 300
                                        SecurityArray.DataAsBytes = Request
                                        Serializer.Serialize(Of BrilaRel.OASPacket)(SecurityArrayOutputStream, SecurityArray)
                                        Dim SecureRequest() As Byte = SecurityArrayOutputStream.ToArray

                                        Dim OPCResult() As Byte = m_OPCWCF.SecureBrilaRel(SecureRequest, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")
                                        Dim SendObject As BrilaRel.Response_GetVersion_6 = Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New MemoryStream(OPCResult))

                                        If SendObject.OASVersion < 1 Then
                                            BaseFailed = True
                                        Else
                                            VersionNumber = SendObject.OASVersion
                                            m_NodeOPCSystemsVersion = VersionNumber
                                        End If

                                    Catch ex As Exception
                                        BaseFailed = True
                                    End Try

                                Else

                                    BaseFailed = True

                                End If

                                If BaseFailed Then

                                    If m_RemoteSCADAHostName <> "" Then

                                        Dim OPCObjectArray() As Object = New Object() {2, 1, m_RemoteSCADAHostName, "", "GetVersion", New Object() {1}}
                                        ' If this call throws, the Catch below zeroes the node
                                        ' version, and the next tick retries it through the ElseIf
                                        ' branch.
                                        VersionNumber = CInt(ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray)))(0))
                                        m_NodeOPCSystemsVersion = VersionNumber

                                    Else

                                        m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion

                                    End If

                                End If

                            Else

                                ' Without a remote host, the connected service is the node, so
                                ' both versions match.
                                m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion

                            End If

                        Catch
                            m_NodeOPCSystemsVersion = 0
                            m_RuntimeStatus = False
                            m_SecureSyncRefreshAlarmLogDataWithUser = True
                        End Try

                    End If

                Catch
                    ' Any failure in connecting or querying resets everything, so the next tick
                    ' reconnects from scratch.
                    m_OPCWCF = Nothing
                    m_BaseOPCSystemsVersion = 0
                    m_NodeOPCSystemsVersion = 0
                    m_RuntimeStatus = False
                    m_SecureSyncRefreshAlarmLogDataWithUser = True
                End Try

            End If

        ElseIf m_NodeOPCSystemsVersion < 1 Then

            ' Reached when the base connection was kept but the node version was reset, for
            ' example by a failure while a remote host is set.
            If m_IsLocalService Then

                m_BaseOPCSystemsVersion = OASVersion.VersionNumber
                m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion

            Else

                Try

                    ' Reads the remote node version again over the existing connection, with the
                    ' same packet-then-object-array order as the first phase.
                    If m_RemoteSCADAHostName <> "" Then

                        Dim BaseFailed As Boolean = False

                        If m_BaseOPCSystemsVersion >= 300 Then

                            Try

                                Dim OutputStream As New MemoryStream
                                Dim OPCCommandArray As Integer = 6
                                Serializer.Serialize(Of Integer)(OutputStream, OPCCommandArray)
                                Dim Request() As Byte = OutputStream.ToArray

                                Dim SecurityArrayOutputStream As New MemoryStream
                                Dim SecurityArray As New BrilaRel.OASPacket
                                SecurityArray.Version = 2
                                SecurityArray.LDCMode = 1
                                SecurityArray.LDCHost = m_RemoteSCADAHostName
                                SecurityArray.CommandNumber = 300
                                SecurityArray.DataAsBytes = Request
                                Serializer.Serialize(Of BrilaRel.OASPacket)(SecurityArrayOutputStream, SecurityArray)
                                Dim SecureRequest() As Byte = SecurityArrayOutputStream.ToArray

                                Dim OPCResult() As Byte = m_OPCWCF.SecureBrilaRel(SecureRequest, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")
                                Dim SendObject As BrilaRel.Response_GetVersion_6 = Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New MemoryStream(OPCResult))

                                If SendObject.OASVersion < 1 Then
                                    BaseFailed = True
                                Else
                                    VersionNumber = SendObject.OASVersion
                                    m_NodeOPCSystemsVersion = VersionNumber
                                End If

                            Catch ex As Exception
                                BaseFailed = True
                            End Try

                        Else

                            BaseFailed = True

                        End If

                        If BaseFailed Then

                            Dim OPCObjectArray() As Object = New Object() {2, 1, m_RemoteSCADAHostName, "", "GetVersion", New Object() {1}}
                            VersionNumber = CInt(ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray)))(0))
                            m_NodeOPCSystemsVersion = VersionNumber

                        End If

                    Else

                        ' Without a remote host, the node version is copied from the base version,
                        ' which is 1 or more here.
                        m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion

                    End If

                Catch ex As Exception
                    ' When the node query fails, it checks whether the base service still answers,
                    ' first by packet and then by object array. If both fail, the connection and
                    ' base version are dropped and the next tick reconnects. If the base still
                    ' answers, only the node query is retried on the next tick.
                    m_NodeOPCSystemsVersion = 0
                    m_RuntimeStatus = False
                    m_SecureSyncRefreshAlarmLogDataWithUser = True

                    Dim BaseFailed As Boolean = False

                    Try

                        Dim OutputStream As New MemoryStream
                        Dim OPCCommandArray As Integer = 6
                        Serializer.Serialize(Of Integer)(OutputStream, OPCCommandArray)
                        Dim Request() As Byte = OutputStream.ToArray

                        Dim SecurityArrayOutputStream As New MemoryStream
                        Dim SecurityArray As New BrilaRel.OASPacket
                        SecurityArray.Version = 1
                        SecurityArray.CommandNumber = 300
                        SecurityArray.DataAsBytes = Request
                        Serializer.Serialize(Of BrilaRel.OASPacket)(SecurityArrayOutputStream, SecurityArray)
                        Dim SecureRequest() As Byte = SecurityArrayOutputStream.ToArray

                        Dim OPCResult() As Byte = m_OPCWCF.SecureBrilaRel(SecureRequest, ServiceUserName, EncryptedServicePassword, False)
                        Dim SendObject As BrilaRel.Response_GetVersion_6 = Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New MemoryStream(OPCResult))

                        If SendObject.OASVersion < 1 Then
                            BaseFailed = True
                        Else
                            VersionNumber = SendObject.OASVersion
                            m_BaseOPCSystemsVersion = VersionNumber
                        End If

                    Catch ex1 As Exception
                        BaseFailed = True
                    End Try

                    If BaseFailed Then

                        Try

                            Dim OPCObjectArray() As Object = New Object() {1, "GetVersion", New Object() {1}}
                            VersionNumber = CInt(ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray)))(0))
                            m_BaseOPCSystemsVersion = VersionNumber

                        Catch ex1 As Exception

                            m_OPCWCF = Nothing
                            m_BaseOPCSystemsVersion = 0

                        End Try

                    End If

                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Updates m_RuntimeStatus. A local service reads RuntimeStarted. Nodes at version 300 or above
    ''' get a command 310 packet with no payload and reply with a Boolean. Older nodes read the
    ''' "Started" object and reply {"Success", value}.
    ''' </summary>
    Private Sub CheckRuntimeStatus()

        ' Resetting here means another 11 empty fetches are needed before the counter forces this
        ' check again.
        m_NoValuesCount = 0

        Dim RuntimeStatus As Boolean = False

        ' While the node version is unknown, the node is treated as not running.
        If m_NodeOPCSystemsVersion < 1 Then
            m_RuntimeStatus = False
        Else
            Try

                If m_IsLocalService Then

                    RuntimeStatus = RuntimeStarted

                Else

                    If m_NodeOPCSystemsVersion >= 300 And Not (m_IsLocalService) Then

                        Dim OutputStream As New MemoryStream
                        Dim SecurityArray As New BrilaRel.OASPacket
                        If m_RemoteSCADAHostName <> "" Then
                            SecurityArray.Version = 2
                            SecurityArray.LDCMode = 1
                            SecurityArray.LDCHost = m_RemoteSCADAHostName
                        Else
                            SecurityArray.Version = 1
                        End If
                        SecurityArray.CommandNumber = 310
                        Serializer.Serialize(Of BrilaRel.OASPacket)(OutputStream, SecurityArray)
                        Dim SecureRequest() As Byte = OutputStream.ToArray

                        Dim SecureResponse() As Byte = m_OPCWCF.SecureBrilaRel(SecureRequest, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")

                        RuntimeStatus = Serializer.Deserialize(Of Boolean)(New MemoryStream(SecureResponse))

                    Else

                        Dim OPCResult As Object()

                        If m_RemoteSCADAHostName <> "" Then
                            Dim OPCObjectArray() As Object = New Object() {2, 1, m_RemoteSCADAHostName, "", "SecureGetOPCSystemsObject",
                                New Object() {1, "", "", "Started"}}
                            OPCResult = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray)))
                        Else
                            Dim OPCObjectArray() As Object = New Object() {1, "SecureGetOPCSystemsObject",
                                New Object() {1, "", "", "Started"}}
                            OPCResult = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray)))
                        End If

                        ' A Nothing reply counts as a lost node. The node version is zeroed, and
                        ' without a remote host the connection is dropped as well, while
                        ' RuntimeStatus stays False.
                        If OPCResult IsNot Nothing Then

                            ' A reply with fewer than two elements, or one not starting with
                            ' "Success", leaves RuntimeStatus False.
                            If OPCResult.GetLength(0) > 1 Then

                                If CStr(OPCResult(0)) = "Success" Then RuntimeStatus = CBool(OPCResult(1))

                            End If

                        Else

                            m_SecureSyncRefreshAlarmLogDataWithUser = True
                            m_NodeOPCSystemsVersion = 0

                            If m_RemoteSCADAHostName = "" Then
                                m_OPCWCF = Nothing
                                m_BaseOPCSystemsVersion = 0
                            End If

                        End If

                    End If

                End If

                ' This is the only place the checked status is stored. A reply handled above
                ' without a value stores False.
                m_RuntimeStatus = RuntimeStatus

            Catch ex As Exception
                m_OPCWCF = Nothing
                m_BaseOPCSystemsVersion = 0
                m_NodeOPCSystemsVersion = 0
                m_RuntimeStatus = False
                m_SecureSyncRefreshAlarmLogDataWithUser = True
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Set by StartRuntime and cleared by StopRuntime and Retire. It decides whether FailureString
    ''' reports anything and whether a pending refresh is sent.
    ''' </summary>
    Private m_InRuntime As Boolean

    Friend ReadOnly Property InRuntime As Boolean
        Get
            InRuntime = m_InRuntime
        End Get
    End Property

    ''' <summary>
    ''' The refresh flag makes the first tick after connecting and running request the full alarm
    ''' log.
    ''' </summary>
    Friend Sub StartRuntime()
        m_InRuntime = True
        m_SecureSyncRefreshAlarmLogDataWithUser = True
    End Sub

    ''' <summary>
    ''' Schedules a broadcast removal for the next tick. The timer keeps running, and
    ''' GetSyncValuesFromNode does not check m_InRuntime, so fetching continues.
    ''' </summary>
    Friend Sub StopRuntime()
        m_InRuntime = False
        m_RemoveService = True
    End Sub

    ''' <summary>
    ''' Stops further ticks, though one already running finishes. It does not set m_RemoveService,
    ''' so no removal request is sent.
    ''' </summary>
    Friend Sub Retire()
        m_InRuntime = False
        ProcessValuesTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
    End Sub

    Private m_RemoveService As Boolean = False
    Private SendInstanceGUID As String = ""
    ''' <summary>
    ''' Sends a one-time request to stop alarm log broadcasts for SendInstanceGUID. The flag is
    ''' cleared first and exceptions are swallowed, so a failed or skipped request is not retried.
    ''' </summary>
    Friend Sub RemoveServiceProcess()

        If m_RemoveService Then
            m_RemoveService = False

            ' If the node version is unknown, the request is dropped, because the flag is already
            ' cleared.
            If m_NodeOPCSystemsVersion < 1 Then Exit Sub

            Try

                ' Uses the same three-way routing as the refresh request. The packet goes under
                ' command 40, and the object arrays call RemoveAlarmLogBroadcasts.
                If m_NodeOPCSystemsVersion >= 300 And Not ((m_RemoteSCADAHostName <> "" And NetworkNode = "localhost")) And Not ((m_RemoteSCADAHostName = "" And m_IsLocalService)) Then

                    Dim OPCCommandArray As New BrilaRel.Remove_Alarm_Log_Broadcasts
                    OPCCommandArray.Version = 1
                    OPCCommandArray.InstanceGUID = SendInstanceGUID
                    ' CallRefresh and the object-array False argument both ask that no refresh
                    ' follow the removal.
                    OPCCommandArray.CallRefresh = False

                    Dim OutputStream As New MemoryStream
                    Serializer.Serialize(Of BrilaRel.Remove_Alarm_Log_Broadcasts)(OutputStream, OPCCommandArray)
                    Dim Request() As Byte = OutputStream.ToArray

                    Dim SecurityArrayOutputStream As New MemoryStream
                    Dim SecurityArray As New BrilaRel.OASPacket
                    If m_RemoteSCADAHostName <> "" Then
                        SecurityArray.Version = 2
                        SecurityArray.LDCMode = 1
                        SecurityArray.LDCHost = m_RemoteSCADAHostName
                    Else
                        SecurityArray.Version = 1
                    End If
                    SecurityArray.CommandNumber = 40
                    SecurityArray.DataAsBytes = Request
                    Serializer.Serialize(Of BrilaRel.OASPacket)(SecurityArrayOutputStream, SecurityArray)
                    Dim SecureRequest() As Byte = SecurityArrayOutputStream.ToArray

                    Call m_OPCWCF.SecureBrilaRel(SecureRequest, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")

                ElseIf m_RemoteSCADAHostName <> "" Then

                    Dim OPCObjectArray() As Object = New Object() {2, 1, m_RemoteSCADAHostName, "", "RemoveAlarmLogBroadcasts",
                            New Object() {1,
                                          SendInstanceGUID,
                                          False}}

                    If NetworkNode = "localhost" Then
                        OASNetwork.SecureLocalOPCSystems(OPCObjectArray)
                    Else
                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray))
                    End If

                Else

                    Dim OPCObjectArray() As Object = New Object() {1, "RemoveAlarmLogBroadcasts",
                            New Object() {1,
                                          SendInstanceGUID,
                                          False}}

                    If m_IsLocalService Then
                        OASNetwork.SecureLocalOPCSystems(OPCObjectArray)
                    Else
                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray))
                    End If

                End If

            Catch
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Fetches the alarm entries the node holds for SendInstanceGUID and enqueues them. An empty
    ''' reply leads to a runtime recheck and possibly a refresh request, and an exception resets the
    ''' connection state.
    ''' </summary>
    Private Sub GetSyncValuesFromNode()

        Try
            If m_NodeOPCSystemsVersion <= 0 Then Exit Sub

            Try

                Dim ObjectArray() As Object = Nothing
                Dim Alarm_Log_Master_Packets As BrilaRel.Alarm_Log_Master_Packet = Nothing
                Dim UseProtobuf As Boolean = False

                ' This packet condition excludes only a local service. Unlike the refresh and
                ' removal, a remote host reached through localhost is fetched by packet here.
                If m_NodeOPCSystemsVersion >= 300 And Not m_IsLocalService Then
                    UseProtobuf = True

                    Dim OutputStream As New MemoryStream
                    Dim OPCCommandArray As New BrilaRel.Get_Alarm_Log_Data
                    OPCCommandArray.Version = 5
                    OPCCommandArray.InstanceGUID = SendInstanceGUID
                    OPCCommandArray.LoggingGroup = "NetworkNode"
                    Serializer.Serialize(Of BrilaRel.Get_Alarm_Log_Data)(OutputStream, OPCCommandArray)
                    Dim Request() As Byte = OutputStream.ToArray

                    Dim SecurityArrayOutputStream As New MemoryStream
                    Dim SecurityArray As New BrilaRel.OASPacket
                    If m_RemoteSCADAHostName <> "" Then
                        SecurityArray.Version = 2
                        SecurityArray.LDCMode = 1
                        SecurityArray.LDCHost = m_RemoteSCADAHostName
                    Else
                        SecurityArray.Version = 1
                    End If
                    SecurityArray.CommandNumber = 369
                    SecurityArray.DataAsBytes = Request
                    Serializer.Serialize(Of BrilaRel.OASPacket)(SecurityArrayOutputStream, SecurityArray)
                    Dim SecureRequest() As Byte = SecurityArrayOutputStream.ToArray

                    Dim OPCResult() As Byte = m_OPCWCF.SecureBrilaRel(SecureRequest, ServiceUserName, EncryptedServicePassword, m_RemoteSCADAHostName <> "")
                    Alarm_Log_Master_Packets = Serializer.Deserialize(Of BrilaRel.Alarm_Log_Master_Packet)(New MemoryStream(OPCResult))

                Else

                    If m_RemoteSCADAHostName <> "" Then

                        Dim OPCObjectArray() As Object = New Object() _
                                                                {2, 1, m_RemoteSCADAHostName, "",
                                                                  "SyncGetAlarmLogData",
                                                                  New Object() _
                                                                {
                                                                    5,
                                                                    SendInstanceGUID,
                                                                    "NetworkNode"}}

                        If NetworkNode = "localhost" Then
                            ObjectArray = OASNetwork.SecureLocalOPCSystems(OPCObjectArray)
                        Else
                            ObjectArray = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray)))
                        End If

                    Else

                        Dim OPCObjectArray() As Object = New Object() _
                                                                {1, "SyncGetAlarmLogData",
                                                                  New Object() _
                                                                {5,
                                                                 SendInstanceGUID,
                                                                 "NetworkNode"}}

                        If m_IsLocalService Then
                            ObjectArray = OASNetwork.SecureLocalOPCSystems(OPCObjectArray)
                        Else
                            ObjectArray = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(OPCObjectArray)))
                        End If

                    End If

                End If

                ' VB And binds tighter than Or, so this means: no object array on the object-array
                ' route, or no master packet on the protobuf route.
                If Not (UseProtobuf) And ObjectArray Is Nothing Or
                    UseProtobuf And Alarm_Log_Master_Packets Is Nothing Then

                    ' With no reply, runtime is checked right away. A stopped node gets a refresh
                    ' queued for when it returns, and a running node that had sent data before
                    ' gets a single refresh.
                    Call CheckRuntimeStatus()
                    If Not (m_RuntimeStatus) Then
                        m_SecureSyncRefreshAlarmLogDataWithUser = True
                    Else
                        If m_ObjectValuesReceived Then
                            m_ObjectValuesReceived = False
                            m_SecureSyncRefreshAlarmLogDataWithUser = True
                        End If
                    End If

                ElseIf UseProtobuf Then

                    ' A null or empty Alarm_Packets array is ignored. Each packet becomes one
                    ' ClassAlarmData, built from the packet with the protobuf flag True.
                    If Not (Alarm_Log_Master_Packets.Alarm_Packets Is Nothing) Then

                        If Alarm_Log_Master_Packets.Alarm_Packets.Length > 0 Then

                            m_ObjectValuesReceived = True
                            Dim AlarmPacketVersion As Integer = Alarm_Log_Master_Packets.Version
                            Dim ArrayDimension As Integer = Alarm_Log_Master_Packets.Alarm_Packets.Length

                            If ArrayDimension > 0 Then
                                m_NoValuesCount = 0
                                ' The lock is held for the whole batch, so a drain sees all of
                                ' this reply's entries or none of them.
                                SyncLock alarmDataQueueLock
                                    For Counter As Integer = 0 To ArrayDimension - 1
                                        alarmDataQueue.Enqueue(New ClassAlarmData(Nothing, NetworkNode, m_RemoteSCADAHostName, m_NodeOPCSystemsVersion, Alarm_Log_Master_Packets.Alarm_Packets(Counter), True, Nothing, False))
                                    Next
                                End SyncLock
                            Else
                                m_NoValuesCount += 1
                            End If

                        End If

                    End If

                Else

                    ' Object-array reply layout: [0] a command value, [1] the entry count N, [2]
                    ' to [N+1] one Object() row each. Example: {x, 2, rowA, rowB} enqueues two
                    ' items. A count larger than the array throws, and the Catch resets the
                    ' connection state.
                    If ObjectArray.GetLength(0) > 0 Then

                        m_ObjectValuesReceived = True

                        Dim ArrayCommand As Integer = CInt(ObjectArray(0))

                        Dim ArrayDimension As Integer = CInt(ObjectArray(1))

                        If ArrayDimension > 0 Then
                            m_NoValuesCount = 0
                            SyncLock alarmDataQueueLock
                                For Counter As Integer = 0 To ArrayDimension - 1
                                    Dim ArrayOutput() As Object = CType(ObjectArray(Counter + 2), Object())
                                    alarmDataQueue.Enqueue(New ClassAlarmData(ArrayOutput, NetworkNode, m_RemoteSCADAHostName, m_NodeOPCSystemsVersion, Nothing, False, Nothing, False))
                                Next
                            End SyncLock
                        Else
                            m_NoValuesCount += 1
                        End If

                    End If

                End If

            Catch
                ' Uses the same reset as the other failures: the node version is zeroed, and
                ' without a remote host the connection and base version are dropped too.
                If m_RemoteSCADAHostName = "" Then
                    m_OPCWCF = Nothing
                    m_BaseOPCSystemsVersion = 0
                End If
                m_NodeOPCSystemsVersion = 0
                m_RuntimeStatus = False
                m_SecureSyncRefreshAlarmLogDataWithUser = True
            End Try

        Catch
            If m_RemoteSCADAHostName = "" Then
                m_OPCWCF = Nothing
                m_BaseOPCSystemsVersion = 0
            End If
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
            m_SecureSyncRefreshAlarmLogDataWithUser = True
        End Try

    End Sub
    ''' <summary>
    ''' Returns everything queued since the last call and starts an empty queue. When the count is
    ''' 0, Dim with upper bound -1 gives an empty array and the queue is kept.
    ''' </summary>
    Friend Function GetAlarmDataQueue() As ClassAlarmData()

        SyncLock alarmDataQueueLock

            Dim ArrayToReturn(alarmDataQueue.Count - 1) As ClassAlarmData
            If alarmDataQueue.Count > 0 Then
                alarmDataQueue.CopyTo(ArrayToReturn, 0)
                ' Replacing the queue inside the lock stops GetSyncValuesFromNode from adding
                ' items between the copy and the swap.
                alarmDataQueue = New Concurrent.ConcurrentQueue(Of Object)
            End If
            Return ArrayToReturn
        End SyncLock

    End Function
    ''' <summary>
    ''' Runs one timer tick, in an order that matters. The removal is sent while the old versions
    ''' are still known. Version recovery must come before the runtime check, which needs a node
    ''' version. The runtime check must come before the refresh, which needs m_RuntimeStatus.
    ''' </summary>
    Private Sub ProcessValuesMaster(ByVal state As Object)

        ' A slow network call makes later ticks return here, so calls never overlap and the shared
        ' fields are touched by one tick at a time.
        If Not Monitor.TryEnter(m_ProcessValuesLock) Then Exit Sub

        Try

        m_InProcessValuesMaster = True

        Call RemoveServiceProcess()

        If m_NodeOPCSystemsVersion < 1 Then Call GetZalreZoAsync()

        ' Example: after 11 consecutive empty object-array fetches the counter is 11, which is
        ' above 10, so runtime is checked even while marked running.
        If Not (m_RuntimeStatus) Or m_NoValuesCount > 10 Then CheckRuntimeStatus()

        ' The flag is cleared before sending. A failing send sets it again in its Catch, so only a
        ' successful send, or the early exits, consumes it.
        If m_SecureSyncRefreshAlarmLogDataWithUser And m_NodeOPCSystemsVersion > 0 And m_RuntimeStatus Then
            m_SecureSyncRefreshAlarmLogDataWithUser = False
            If m_InRuntime Then
                Call SecureSyncRefreshAlarmLogDataWithUser()
            Else
                ' When the runtime is off, the refresh is not sent. Instead 1 is added under
                ' AlarmLogRefreshes with the outcome "node-not-in-runtime", and the flag stays
                ' cleared.
                OASAlarmLog.AlarmLogRefreshes.Add(1, New KeyValuePair(Of String, Object)("outcome", "node-not-in-runtime"))
            End If
        End If

        ' Runs on every tick, even when the node is not running. It returns at once only while the
        ' node version is 0 or less.
        Call GetSyncValuesFromNode()

        m_InProcessValuesMaster = False

        Finally
            ' Releases the lock even if a step throws, so later ticks are not shut out.
            Monitor.Exit(m_ProcessValuesLock)
        End Try

    End Sub


End Class
