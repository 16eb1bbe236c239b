' Tracks whether a network node, or a SCADA host reached through that node, answers, what version
' it reports, and whether it is in runtime. A thread-pool timer calls ProcessCheckVersion every
' 100 ms. Once a version is known, that method polls the runtime flag, and every 20 seconds it
' calls GetZalreZo, which only acts while the version is still unknown. GetZalreZo opens a TCP
' client to the node on the primary or backup port chosen by OASNetwork.CheckPreferredNetwork. It
' then reads the node's own version and the hosted target's version, trying the protobuf packet
' format first and the object-array format second. Both methods share the client, the version
' fields and a reentrancy flag, and most failures set the target version back to 0 so that a later
' pass queries again.
Imports System.Text
Imports System.Threading
Imports BrilaRel.OASTCP

Public Class ClassNetworkNodeStatus

#Region "Internal Variables"
    Friend m_NetworkNodeAndRemoteSCADAHostingName As String
    ''' <summary>
    ''' Holds "localhost" (the constructor's substitute for an empty name), a host name, or
    ''' host:port. GetZalreZo splits it at the last colon to find a port.
    ''' </summary>
    Friend m_NetworkNode As String
    ''' <summary>
    ''' Empty means the node itself is the target. Otherwise every version and runtime query names
    ''' this host and is forwarded through the node.
    ''' </summary>
    Friend m_RemoteSCADAHostingName As String

    ''' <summary>
    ''' System.Threading.Timer that first fires 100 ms after construction and then repeats every 100
    ''' ms on thread-pool threads. Ticks that arrive while a check is running return at once because
    ''' of the flag below.
    ''' </summary>
    Private ProcessTimer As Timer = New Timer(AddressOf ProcessCheckVersion, Nothing, 100, 100)
    ''' <summary>
    ''' Reentrancy flag shared by the constructor and ProcessCheckVersion. While it is True, timer
    ''' ticks do nothing.
    ''' </summary>
    Private m_InProcessCheckVersion As Boolean = False

    ''' <summary>
    ''' TCP client to a remote node. It is Nothing until GetZalreZo connects and again after
    ''' failures that drop it. Localhost nodes never use it and go through OASNetwork instead.
    ''' </summary>
    Friend OPCWCF As BrilaRel.IOPCWCF

    ''' <summary>
    ''' Used only as a lock object in this class. Every send on OPCWCF and every assignment of a new
    ''' client happen inside SyncLock LockList, so concurrent callers can't interleave requests on
    ''' one client.
    ''' </summary>
    Friend LockList As New Collections.Generic.List(Of Object)
#End Region

#Region "Private Variables"
    Private m_GUID As String
    Private m_SendInstanceGUID As String
    ''' <summary>
    ''' Version of the target: the hosted name's version when a hosting name is set, otherwise the
    ''' node's own. 0 means unknown. ProcessCheckVersion polls only when it is above 0, and
    ''' GetZalreZo only does work while it is below 1.
    ''' </summary>
    Private m_OPCSystemsVersion As Integer = 0
    ''' <summary>
    ''' Runtime flag from the latest poll. It is forced to False on each failure and for localhost
    ''' without a hosting name.
    ''' </summary>
    Private m_InRuntime As Boolean = False
    ''' <summary>
    ''' Version reported by the directly connected node itself. While it is below 1, GetZalreZo
    ''' builds a new TCP client. At 300 or more, the protobuf packet is tried for the hosted
    ''' version.
    ''' </summary>
    Private m_WCFVersion As Integer = 0
#End Region

#Region "Read Only Properties"
    ''' <summary>
    ''' Stays 0 until GetZalreZo obtains a version, and returns to 0 after a failure reset.
    ''' </summary>
    Public ReadOnly Property VersionNumber As Integer
        Get
            Return m_OPCSystemsVersion
        End Get
    End Property
#End Region

#Region "Initialize/Destroy"
    ''' <summary>
    ''' Stores the names, then makes one synchronous connection attempt so VersionNumber can already
    ''' be set before polling starts. An empty NetworkNode becomes "localhost", which routes every
    ''' later query through OASNetwork instead of a TCP client.
    ''' </summary>
    Public Sub New(NetworkNodeAndRemoteSCADAHostingName As String, NetworkNode As String, RemoteSCADAHostingName As String)
        m_NetworkNodeAndRemoteSCADAHostingName = NetworkNodeAndRemoteSCADAHostingName
        If NetworkNode = "" Then NetworkNode = "localhost"
        m_NetworkNode = NetworkNode
        m_RemoteSCADAHostingName = RemoteSCADAHostingName

        m_GUID = System.Guid.NewGuid.ToString
        ' Label that appears only in log lines, to tell instances apart.
        m_SendInstanceGUID = $"NetworkNodeStatus_{m_NetworkNode}_{m_RemoteSCADAHostingName}{InstanceGUID}"

        ' The timer is already running from its field initializer, so raising the flag keeps ticks
        ' from starting a second check during this first attempt.
        m_InProcessCheckVersion = True
        GetZalreZo()
        m_InProcessCheckVersion = False

        If OASLogs.m_LogTransactionsNetworking Then
            Dim sb As New StringBuilder
            sb.AppendLine($"Instance: {m_SendInstanceGUID}")
            sb.AppendLine($" Constructor")
            OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Timer callback; the state argument is unused. When a version is known, it picks the polling
    ''' route from the node kind (local or remote), whether a hosting name is set, and the version,
    ''' then stores the runtime flag. Afterwards it calls GetZalreZo at most once per 20 seconds.
    ''' </summary>
    Friend Sub ProcessCheckVersion(state As Object)
        If m_InProcessCheckVersion Then Exit Sub
        m_InProcessCheckVersion = True
        If m_OPCSystemsVersion > 0 Then
            ' A local node with no hosting name always reports not in runtime. Its version
            ' also stays 0, because GetZalreZo returns True for this case without
            ' setting it.
            If m_NetworkNode = "localhost" And m_RemoteSCADAHostingName = "" Then
                m_InRuntime = False
            Else
                ' Local node with a hosting name: asks through OASNetwork using the object-array
                ' request that starts 2, 1, hosting name, "".
                If m_NetworkNode = "localhost" Then
                    Try
                        Dim rob() As Object = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostingName, "", "InRuntime", New Object() {1}}), False, False, False, "", "", ""))
                        ' rob(0) is converted to Boolean implicitly, so a reply that can't convert
                        ' lands in the Catch like a failed call.
                        m_InRuntime = rob(0)
                    Catch ex As Exception
                        If OASLogs.m_LogTransactionsNetworking Then
                            Dim sb As New StringBuilder
                            sb.AppendLine($"Instance: {m_SendInstanceGUID}")
                            sb.AppendLine($" ProcessCheckVersion: InRuntime Failure")
                            OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
                        End If
                        ' Setting the version to 0 stops polling, so the next 20-second pass calls
                        ' GetZalreZo for a fresh version query.
                        NeedsWebTrendRefresh = True
                        m_OPCSystemsVersion = 0
                        m_InRuntime = False
                    End Try
                Else
                    'Try to determine if we have a protobuf compatible networknode
                    'If so, is always getting the latest protobuf from the networknode
                    If m_OPCSystemsVersion >= 300 Then
                        ' Protobuf route using command 375. With a hosting name, the packet is
                        ' Version 2 with LDCMode 1 and LDCHost naming the target. Otherwise it is
                        ' a Version 1 packet for the node itself. The reply is read as a bare
                        ' Boolean.
                        Try
                            Dim obstreamp As New IO.MemoryStream
                            Dim p As New BrilaRel.OASPacket
                            If m_RemoteSCADAHostingName <> "" Then
                                p.Version = 2
                                p.LDCMode = 1
                                p.LDCHost = m_RemoteSCADAHostingName
                            Else
                                p.Version = 1
                            End If
                            p.CommandNumber = 375
                            ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(obstreamp, p)
                            Dim bytespacket() As Byte = obstreamp.ToArray
                            Dim reply() As Byte
                            SyncLock LockList
                                reply = OPCWCF.SecureBrilaRel(bytespacket, "", "", True)
                            End SyncLock

                            Dim instream As New IO.MemoryStream(reply)
                            m_InRuntime = ProtoBuf.Serializer.Deserialize(Of Boolean)(instream)
                        Catch ex As Exception
                            ' The version is always reset. With no hosting name the node itself
                            ' failed, so the client is dropped and m_WCFVersion is cleared, which
                            ' makes GetZalreZo build a new connection.
                            NeedsWebTrendRefresh = True
                            m_OPCSystemsVersion = 0
                            m_InRuntime = False
                            If m_RemoteSCADAHostingName = "" Then
                                OPCWCF = Nothing
                                m_WCFVersion = 0
                            Else
                                ' With a hosting name, the same command is sent to the node alone.
                                ' If the node answers, OPCWCF and m_WCFVersion are kept, so
                                ' GetZalreZo reuses the connection and only re-queries versions.
                                ' If it doesn't answer, the client is dropped as well.
                                Try
                                    Dim obstreamp As New IO.MemoryStream
                                    Dim p As New BrilaRel.OASPacket
                                    p.Version = 1
                                    p.CommandNumber = 375
                                    ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(obstreamp, p)
                                    Dim bytespacket() As Byte = obstreamp.ToArray
                                    Dim reply() As Byte
                                    SyncLock LockList
                                        reply = OPCWCF.SecureBrilaRel(bytespacket, "", "", True)
                                    End SyncLock

                                    Dim instream As New IO.MemoryStream(reply)
                                    ' The result is discarded; only whether the call throws
                                    ' matters.
                                    ProtoBuf.Serializer.Deserialize(Of Boolean)(instream)
                                Catch exb As Exception
                                    NeedsWebTrendRefresh = True
                                    m_OPCSystemsVersion = 0
                                    m_InRuntime = False
                                    OPCWCF = Nothing
                                    m_WCFVersion = 0
                                End Try
                            End If
                        End Try
                    Else
                        ' Nodes below version 300 use the object-array format through
                        ' SecureOPCSystems: {1, name, args} for the node itself, or {2, 1, host,
                        ' "", name, args} for a hosted target.
                        If m_RemoteSCADAHostingName = "" Then
                            Try
                                Dim rob() As Object
                                SyncLock LockList
                                    rob = ClassByteConvert.FromByte(OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte({1, "InRuntime", New Object() {1}})))
                                End SyncLock
                                m_InRuntime = rob(0)
                            Catch ex As Exception
                                If OASLogs.m_LogTransactionsNetworking Then
                                    Dim sb As New StringBuilder
                                    sb.AppendLine($"Instance: {m_SendInstanceGUID}")
                                    sb.AppendLine($" ProcessCheckVersion: InRuntime Failure")
                                    OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
                                End If
                                ' A failed poll of the node itself drops the client and both
                                ' versions, so the next GetZalreZo pass reconnects from scratch.
                                OPCWCF = Nothing
                                NeedsWebTrendRefresh = True
                                m_OPCSystemsVersion = 0
                                m_InRuntime = False
                                m_WCFVersion = 0
                            End Try
                        Else
                            Try
                                Dim rob() As Object
                                SyncLock LockList
                                    rob = ClassByteConvert.FromByte(OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostingName, "", "InRuntime", New Object() {1}})))
                                End SyncLock
                                m_InRuntime = rob(0)
                            Catch ex As Exception
                                If OASLogs.m_LogTransactionsNetworking Then
                                    Dim sb As New StringBuilder
                                    sb.AppendLine($"Instance: {m_SendInstanceGUID}")
                                    sb.AppendLine($" ProcessCheckVersion: InRuntime Failure")
                                    OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
                                End If
                                ' A failed hosted poll keeps OPCWCF but clears m_WCFVersion, so
                                ' GetZalreZo opens a replacement client on its next pass.
                                NeedsWebTrendRefresh = True
                                m_OPCSystemsVersion = 0
                                m_InRuntime = False
                                m_WCFVersion = 0
                            End Try
                        End If
                    End If
                End If
            End If
        End If

        Try
            'Reset the WCF every 20 seconds
            Dim utcnow As DateTime = DateTime.UtcNow
            ' The first condition also triggers the call when the clock has moved behind
            ' m_LastReconnectTime, so a clock set back doesn't postpone retries. GetZalreZo
            ' returns at once while the version is 1 or more, so this only retries after a
            ' failure.
            If utcnow < m_LastReconnectTime Or utcnow > m_LastReconnectTime.AddSeconds(20) Then
                m_LastReconnectTime = utcnow
                GetZalreZo()
            End If
        Catch ex As Exception
            If OASLogs.m_LogTransactionsNetworking Then
                Dim sb As New StringBuilder
                sb.AppendLine($"Instance: {m_SendInstanceGUID}")
                sb.AppendLine($" ProcessCheckVersion: Main Exception: {ex.Message}")
                OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
            End If
            ' An exception escaping GetZalreZo resets the whole state, matching GetZalreZo's own
            ' Catch blocks.
            OPCWCF = Nothing
            NeedsWebTrendRefresh = True
            m_OPCSystemsVersion = 0
            m_WCFVersion = 0
            m_InRuntime = False

            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassNetworkNodeStatus: ProcessCheckVersion: Main Exception: " & ex.Message)
        End Try
        ' Clearing the flag lets the next 100 ms tick start a check.
        m_InProcessCheckVersion = False
    End Sub

#Region "Connect/Reconnect Network Node"
    ''' <summary>
    ''' Fills m_WCFVersion and m_OPCSystemsVersion while the target version is unknown, building the
    ''' TCP client first if needed. Returns True if the version was already known, for localhost
    ''' without a hosting name, or when the queries complete; m_OPCSystemsVersion can still be 0 on
    ''' a True return if the node reported 0. Returns False after a failure, having reset the state.
    ''' </summary>
    Private Function GetZalreZo() As Boolean
        Try

            If m_OPCSystemsVersion < 1 Then
                ' The local node itself has nothing to query, so this returns without the success
                ' log.
                If m_NetworkNode = "localhost" And m_RemoteSCADAHostingName = "" Then
                    Return True
                Else
                    If m_NetworkNode = "localhost" Then
                        ' An exception from this call itself, as opposed to the conversion below,
                        ' falls to the outermost Catch, which also sets OPCWCF to Nothing.
                        Dim rob() As Object = ClassByteConvert.FromByte(OASNetwork.SecureWCFOPCSystems(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostingName, "", "GetVersion", New Object() {1}}), False, False, False, "", "", ""))
                        Try
                            m_OPCSystemsVersion = rob(0)
                        Catch ex As Exception
                            If OASLogs.m_LogTransactionsNetworking Then
                                Dim sb As New StringBuilder
                                sb.AppendLine($"Instance: {m_SendInstanceGUID}")
                                sb.AppendLine($" GetZalreZo Exception: {ex.Message}")
                                OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
                            End If
                            NeedsWebTrendRefresh = True
                            m_OPCSystemsVersion = 0
                            m_InRuntime = False
                            Return False
                        End Try
                    Else
                        Dim CheckPreferred As Integer

                        Try
                            ' A client is built only while no node version is held. Otherwise the
                            ' existing OPCWCF is reused and CheckPreferred stays 0.
                            If m_WCFVersion < 1 Then
                                Dim NetworkNode As String = m_NetworkNode
                                Try

                                    'Dark Launch, test connection
                                    Dim TestInstanceGUID As String = Guid.NewGuid.ToString
                                    Dim TestError As Boolean = False
                                    Dim TestPortNumber As Integer = ClientTCPPortNumber
                                    Dim TestBackupPortNumber As Integer = 58724
                                    Dim TestNetworkNode As String = NetworkNode
                                    ' Splits host:port at the last colon. "plant:58800" tests host
                                    ' "plant" with 58800 as both the primary and backup port.
                                    ' "plant" keeps ClientTCPPortNumber and backup 58724.
                                    ' "plant:abc" keeps those defaults but still tests host
                                    ' "plant".
                                    Dim lastpos1 As Integer = NetworkNode.LastIndexOf(":")
                                    If lastpos1 > -1 Then
                                        Dim TestPortNumberString As String = NetworkNode.Remove(0, lastpos1 + 1)
                                        TestNetworkNode = NetworkNode.Remove(lastpos1)
                                        Try
                                            TestPortNumber = Convert.ToInt32(TestPortNumberString)
                                            TestBackupPortNumber = TestPortNumber
                                        Catch
                                        End Try
                                    End If
                                    ' The Select below treats 1 as primary and 2 as secondary, and
                                    ' any other value creates no client. TestError aborts the
                                    ' attempt before any client is made.
                                    CheckPreferred = OASNetwork.CheckPreferredNetwork(TestNetworkNode, TestPortNumber, TestBackupPortNumber, TestInstanceGUID, False, TestError)
                                    If TestError Then
                                        m_InRuntime = False
                                        Return False
                                    End If

                                    Select Case CheckPreferred
                                        Case 1
                                            'Try to Create OPCWCF for Primary Connection
                                            Dim newOPCWCF As New OASTCPClient
                                            newOPCWCF.Connect(TestNetworkNode, TestPortNumber)
                                            SyncLock LockList
                                                OPCWCF = newOPCWCF
                                            End SyncLock
                                        Case 2
                                            'Try To Create OPCWCF for Secondary
                                            Dim newOPCWCF As New OASTCPClient
                                            ' The secondary client connects on
                                            ' ClientBackupPortNumber, whatever port was parsed
                                            ' from the node name.
                                            newOPCWCF.Connect(TestNetworkNode, ClientBackupPortNumber)
                                            SyncLock LockList
                                                OPCWCF = newOPCWCF
                                            End SyncLock
                                        ' Any other result leaves OPCWCF as it was, so the Nothing
                                        ' check below fails the attempt unless an earlier client
                                        ' is still set.
                                        Case Else
                                    End Select
                                Catch ex As Exception
                                    m_InRuntime = False
                                    Return False
                                End Try

                                If OPCWCF Is Nothing Then
                                    m_InRuntime = False
                                    Return False
                                End If
                            End If

                            ' Node version query: protobuf command 300 carrying the integer 6,
                            ' answered with Response_GetVersion_6. An OASVersion below 1, or any
                            ' exception, falls back to the object-array GetVersion request.
                            Dim DoProcessWCFVersion As Boolean = False
                            Try

                                Dim outstreamp As New IO.MemoryStream
                                Dim foobar As Integer = 6
                                ProtoBuf.Serializer.Serialize(Of Integer)(outstreamp, foobar)
                                Dim MyProto() As Byte = outstreamp.ToArray

                                Dim outstream As New IO.MemoryStream
                                Dim p As New BrilaRel.OASPacket
                                p.Version = 1
                                p.CommandNumber = 300
                                p.DataAsBytes = MyProto
                                ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(outstream, p)
                                Dim bytespacket() As Byte = outstream.ToArray
                                Dim reply() As Byte
                                SyncLock LockList
                                    reply = OPCWCF.SecureBrilaRel(bytespacket, "", "", True)
                                End SyncLock

                                Dim instream As New IO.MemoryStream(reply)
                                Dim MyVersion As BrilaRel.Response_GetVersion_6
                                MyVersion = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(instream)
                                If MyVersion.OASVersion < 1 Then
                                    DoProcessWCFVersion = True
                                    m_WCFVersion = 0
                                Else
                                    m_WCFVersion = MyVersion.OASVersion
                                End If
                            Catch
                                DoProcessWCFVersion = True
                            End Try

                            If DoProcessWCFVersion Then
                                Try
                                    Dim rob() As Object
                                    SyncLock LockList
                                        rob = ClassByteConvert.FromByte(OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte({1, "GetVersion", New Object() {1}})))
                                    End SyncLock
                                    m_WCFVersion = rob(0)
                                Catch exa As Exception
                                    ' Failover to the backup happens only when this same call has
                                    ' just connected on the primary. When the connection was
                                    ' reused, CheckPreferred is 0 and m_WCFVersion keeps its
                                    ' current value.
                                    If CheckPreferred = 1 Then
                                        'Try To Create OPCWCF for Secondary
                                        Dim TestNetworkNode As String = m_NetworkNode
                                        Dim TestInstanceGUID As String = Guid.NewGuid.ToString
                                        Dim TestError As Boolean = False
                                        Dim TestBackupPortNumber As Integer = 58724
                                        Dim TestNetworkNode2 As String = TestNetworkNode
                                        Dim lastpos1 As Integer = TestNetworkNode.LastIndexOf(":")
                                        ' Here only the backup port comes from the node name. The
                                        ' primary argument passed below is ClientBackupPortNumber.
                                        If lastpos1 > -1 Then
                                            Dim TestPortNumberString As String = TestNetworkNode.Remove(0, lastpos1 + 1)
                                            TestNetworkNode2 = TestNetworkNode.Remove(lastpos1)
                                            Try
                                                TestBackupPortNumber = Convert.ToInt32(TestPortNumberString)
                                            Catch
                                            End Try
                                        End If
                                        ' TestError is not checked. Any result other than 2 leaves
                                        ' m_WCFVersion unchanged. An exception in this block
                                        ' reaches the Catch around the whole remote branch, which
                                        ' resets everything and returns False.
                                        CheckPreferred = OASNetwork.CheckPreferredNetwork(TestNetworkNode2, ClientBackupPortNumber, TestBackupPortNumber, TestInstanceGUID, True, TestError)
                                        If CheckPreferred = 2 Then
                                            'Try To Create OPCWCF for Secondary
                                            Dim newOPCWCF As New OASTCPClient
                                            newOPCWCF.Connect(TestNetworkNode2, ClientBackupPortNumber)
                                            SyncLock LockList
                                                OPCWCF = newOPCWCF
                                            End SyncLock

                                            Dim outstreamp As New IO.MemoryStream
                                            Dim foobar As Integer = 6
                                            ProtoBuf.Serializer.Serialize(Of Integer)(outstreamp, foobar)
                                            Dim MyProto() As Byte = outstreamp.ToArray

                                            Dim outstream As New IO.MemoryStream
                                            Dim p As New BrilaRel.OASPacket
                                            p.Version = 1
                                            p.CommandNumber = 300
                                            p.DataAsBytes = MyProto
                                            ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(outstream, p)
                                            Dim bytespacket() As Byte = outstream.ToArray
                                            Dim reply() As Byte
                                            SyncLock LockList
                                                reply = OPCWCF.SecureBrilaRel(bytespacket, "", "", True)
                                            End SyncLock

                                            Dim instream As New IO.MemoryStream(reply)
                                            Dim MyVersion As BrilaRel.Response_GetVersion_6
                                            MyVersion = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(instream)
                                            If MyVersion.OASVersion < 1 Then
                                                DoProcessWCFVersion = True
                                                m_WCFVersion = 0
                                            Else
                                                m_WCFVersion = MyVersion.OASVersion
                                            End If
                                        End If
                                    End If
                                End Try
                            End If

                            ' Without a hosting name the node is the target, so its version
                            ' becomes the result, even when it is 0.
                            If m_RemoteSCADAHostingName = "" Then
                                m_OPCSystemsVersion = m_WCFVersion
                            Else
                                ' The flag is reused here to mean the hosted version still needs
                                ' the object-array fallback.
                                DoProcessWCFVersion = False
                                ' A node at 300 or more is asked for the hosted version with a
                                ' Version 2 packet whose LDCHost names the target. A failure, or a
                                ' version below 1, falls back to the object-array request.
                                If m_WCFVersion >= 300 Then
                                    'Try to determine if we have a protobuf compatible networknode
                                    'If so, is always getting the latest protobuf from the networknode
                                    Try
                                        Dim outstreamp As New IO.MemoryStream
                                        Dim foobar As Integer = 6
                                        ProtoBuf.Serializer.Serialize(Of Integer)(outstreamp, foobar)
                                        Dim MyProto() As Byte = outstreamp.ToArray

                                        Dim outstream As New IO.MemoryStream
                                        Dim p As New BrilaRel.OASPacket
                                        p.Version = 2
                                        p.LDCMode = 1
                                        p.LDCHost = m_RemoteSCADAHostingName
                                        p.CommandNumber = 300
                                        p.DataAsBytes = MyProto
                                        ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(outstream, p)
                                        Dim bytespacket() As Byte = outstream.ToArray
                                        Dim reply() As Byte
                                        SyncLock LockList
                                            reply = OPCWCF.SecureBrilaRel(bytespacket, "", "", True)
                                        End SyncLock

                                        Dim instream As New IO.MemoryStream(reply)
                                        Dim MyVersion As BrilaRel.Response_GetVersion_6
                                        MyVersion = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(instream)
                                        If MyVersion.OASVersion < 1 Then
                                            DoProcessWCFVersion = True
                                        Else
                                            m_OPCSystemsVersion = MyVersion.OASVersion
                                        End If
                                    Catch ex As Exception
                                        DoProcessWCFVersion = True
                                    End Try
                                Else
                                    DoProcessWCFVersion = True
                                End If
                                If DoProcessWCFVersion Then
                                    Dim rob() As Object
                                    SyncLock LockList
                                        ' This call sits outside the Try below, so a send failure
                                        ' goes to the Catch for the whole remote branch, which
                                        ' also drops OPCWCF. The inner Try only covers a reply
                                        ' that can't convert to Integer.
                                        rob = ClassByteConvert.FromByte(OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostingName, "", "GetVersion", New Object() {1}})))
                                    End SyncLock
                                    Try
                                        m_OPCSystemsVersion = rob(0)
                                    Catch ex As Exception
                                        If OASLogs.m_LogTransactionsNetworking Then
                                            Dim sb As New StringBuilder
                                            sb.AppendLine($"Instance: {m_SendInstanceGUID}")
                                            sb.AppendLine($" GetZalreZo Exception: {ex.Message}")
                                            OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
                                        End If
                                        NeedsWebTrendRefresh = True
                                        m_OPCSystemsVersion = 0
                                        m_InRuntime = False
                                        Return False
                                    End Try
                                End If
                            End If
                        Catch ex As Exception
                            If OASLogs.m_LogTransactionsNetworking Then
                                Dim sb As New StringBuilder
                                sb.AppendLine($"Instance: {m_SendInstanceGUID}")
                                sb.AppendLine($" GetZalreZo Exception: {ex.Message}")
                                OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
                            End If

                            ' Clears the client and both versions, so the next pass rebuilds the
                            ' connection from scratch.
                            OPCWCF = Nothing
                            NeedsWebTrendRefresh = True
                            m_OPCSystemsVersion = 0
                            m_InRuntime = False
                            m_WCFVersion = 0
                            Return False
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            If OASLogs.m_LogTransactionsNetworking Then
                Dim sb As New StringBuilder
                sb.AppendLine($"Instance: {m_SendInstanceGUID}")
                sb.AppendLine($" GetZalreZo Exception: {ex.Message}")
                OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
            End If

            ' Catches exceptions from the localhost OASNetwork call, which has no inner Try of its
            ' own. Unlike the remote branch's Catch, this one leaves m_WCFVersion as it was.
            OPCWCF = Nothing
            NeedsWebTrendRefresh = True
            m_OPCSystemsVersion = 0
            m_InRuntime = False
            Return False
        End Try

        ' Logged for every True return except localhost without a hosting name, including returns
        ' where the version was already known.
        If OASLogs.m_LogTransactionsNetworking Then
            Dim sb As New StringBuilder
            sb.AppendLine($"Instance: {m_SendInstanceGUID}")
            sb.AppendLine($" GetZalreZo Success")
            OASLogs.LogCustomString("NetworkNodeStatus", sb.ToString)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Starting point for the 20-second comparison in ProcessCheckVersion. The first tick compares
    ''' the current time against this value to decide whether GetZalreZo is due.
    ''' </summary>
    Private m_LastReconnectTime As DateTime = OASTime.m_DateAs1000YearsOld
#End Region

    ''' <summary>
    ''' Starts True, and this class only ever sets it to True, together with most of its state
    ''' resets.
    ''' </summary>
    Friend NeedsWebTrendRefresh As Boolean = True
    Friend WaitGetWebTrendDataCount As Integer = 0
End Class
