Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading
Imports Lextm.SharpSnmpLib
Imports Lextm.SharpSnmpLib.Messaging
Imports Lextm.SharpSnmpLib.Security

''' <summary>One subscription to incoming SNMP traps.</summary>
Friend NotInheritable Class SNMPTrapSubscription

    ''' <summary>The channel of the listening driver - it receives the traps.</summary>
    Friend Channel As ClassSNMPChannel

    ''' <summary>Name of the listening driver (for the warning messages).</summary>
    Friend DriverName As String = ""

    ''' <summary>UDP port the traps are sent to.</summary>
    Friend Port As Integer = 162

    ''' <summary>The agent addresses whose traps are forwarded to the driver.</summary>
    Friend Addresses As List(Of IPAddress) = New List(Of IPAddress)()

    ''' <summary>Expected protocol version of the incoming traps.</summary>
    Friend Version As ClassFENREVELProperties.SNMPVersions = ClassFENREVELProperties.SNMPVersions.v2c

    ''' <summary>Read community expected for SNMPv1/v2c traps.</summary>
    Friend ReadCommunity As String = ""

    ''' <summary>USM user name expected for SNMPv3 traps.</summary>
    Friend V3User As String = ""

    ''' <summary>USM privacy provider expected for SNMPv3 traps.</summary>
    Friend V3Privacy As IPrivacyProvider

    ''' <summary>Authentication protocol expected for SNMPv3 traps.</summary>
    Friend V3Auth As ClassFENREVELProperties.SNMPAuthProtocols = ClassFENREVELProperties.SNMPAuthProtocols.None

    ''' <summary>Authentication password expected for SNMPv3 traps.</summary>
    Friend V3AuthPassword As String = ""

    ''' <summary>Privacy protocol expected for SNMPv3 traps.</summary>
    Friend V3Priv As ClassFENREVELProperties.SNMPPrivProtocols = ClassFENREVELProperties.SNMPPrivProtocols.None

    ''' <summary>True if a trap originating from <paramref name="sender" /> may be
    ''' forwarded to this subscriber's driver.</summary>
    Friend Function Accepts(sender As IPAddress, agentAddress As IPAddress) As Boolean
        ' An empty address list accepts no sender.
        For Each address In Addresses
            If address.Equals(sender) OrElse (agentAddress IsNot Nothing AndAlso address.Equals(agentAddress)) Then Return True
        Next
        Return False
    End Function

End Class

''' <summary>A trap to be reported to the driver on its channel.</summary>
Friend NotInheritable Class SNMPTrapEvent

    ''' <summary>"v1 trap", "v2c inform", "v3 trap", ...</summary>
    Friend Kind As String = ""

    ''' <summary>The sender's IP address.</summary>
    Friend Sender As String = ""

    ''' <summary>Trap OID - enterprise OID with generic and specific code of an SNMPv1 trap,
    ''' snmpTrapOID of an SNMPv2c/v3 trap or inform.</summary>
    Friend TrapOid As String = ""

    ''' <summary>The variable bindings of the trap.</summary>
    Friend Variables As IList(Of Variable)

End Class

''' <summary>Singleton receiver of SNMP traps (TRAPs and informs).
''' One listener per UDP port; the traps are forwarded to the subscribed driver(s) matching
''' the sender's IP address. An SNMPv2c INFORM is answered with a response.
''' In SNMPv3 the traps must be authenticated against the USM user of the subscribed
''' driver, and the inform is answered with an authenticated response.</summary>
Friend NotInheritable Class SNMPTrapHub

    ''' <summary>Number of discovery reports sent (usmStatsUnknownEngineIDs).</summary>
    Private Shared s_UnknownEngineIds As Integer = 0

    ''' <summary>Number of informs refused outside the time window (usmStatsNotInTimeWindows).</summary>
    Private Shared s_NotInTimeWindows As Integer = 0

    ''' <summary>One listener per UDP port, access only while holding <see cref="s_Lock" />.</summary>
    Private Shared ReadOnly s_Listeners As Dictionary(Of Integer, Listener) = New Dictionary(Of Integer, Listener)()

    ''' <summary>Synchronizes the access to <see cref="s_Listeners" />.</summary>
    Private Shared ReadOnly s_Lock As Object = New Object()

    ''' <summary>Authoritative engine ID of the SNMPv3 trap receiver - the senders must
    ''' address the informs to this engine ID.</summary>
    Private Shared ReadOnly s_EngineId As OctetString = MakeEngineId()

    ''' <summary>Engine boots of the SNMPv3 trap receiver - minutes since 2024, so that it
    ''' grows with every start.</summary>
    Private Shared ReadOnly s_EngineBoots As Integer = CInt(Math.Max(1, Math.Min(Integer.MaxValue - 1, (DateTime.UtcNow - New DateTime(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMinutes)))

    ''' <summary>Engine time of the SNMPv3 trap receiver - seconds since it has been started.</summary>
    Private Shared ReadOnly s_EngineClock As Stopwatch = Stopwatch.StartNew()

    ''' <summary>An RFC 3411 engine ID (format 5, octets) derived from the machine name - it is
    ''' the same on every run on the same machine.</summary>
    Private Shared Function MakeEngineId() As OctetString
        ' The ID is 0x80 0x00 0x00 0x00 (enterprise bit set, number 0), format 5, then the
        ' first 8 bytes of the SHA-256: 13 octets in all. Changing the hashed text changes the
        ' ID, and senders configured with the old one must discover it again.
        Dim digest = SHA256.HashData(Text.Encoding.UTF8.GetBytes(Environment.MachineName & "|FENREVEL SNMP trap receiver"))
        Dim idb = New List(Of Byte) From {&H80, &H0, &H0, &H0, 5}
        idb.AddRange(digest.Take(8))
        Return New OctetString(idb.ToArray())
    End Function

    Friend Shared ReadOnly Property EngineId As OctetString
        Get
            Return s_EngineId
        End Get
    End Property

    Private Shared ReadOnly Property EngineTime As Integer
        Get
            ' CInt rounds the seconds, e.g. 90.6 s gives 91. The value is capped at
            ' Integer.MaxValue.
            Return CInt(Math.Min(Integer.MaxValue, s_EngineClock.Elapsed.TotalSeconds))
        End Get
    End Property

    ''' <summary>Registers the subscriber. The first subscriber of the port starts the
    ''' port listener; returns False with an error message if the port cannot be listened on.</summary>
    Friend Shared Function Subscribe([sub] As SNMPTrapSubscription, ByRef err As String) As Boolean
        err = ""
        SyncLock s_Lock
            Dim l As Listener = Nothing
            If Not s_Listeners.TryGetValue([sub].Port, l) Then
                Try
                    ' The listener enters the dictionary only after the socket is bound, so a
                    ' failed port leaves no entry and the next Subscribe tries again.
                    l = New Listener([sub].Port)
                Catch ex As SocketException
                    err = "cannot listen for traps on UDP port " & [sub].Port.ToString() & " (" & ex.Message & ")" &
                          If(ex.SocketErrorCode = SocketError.AddressAlreadyInUse, " - another program (often the Windows SNMP Trap service) is using it", "") &
                          If(ex.SocketErrorCode = SocketError.AccessDenied, " - ports below 1024 need elevated rights", "")
                    Return False
                Catch ex As Exception
                    err = "cannot listen for traps on UDP port " & [sub].Port.ToString() & " (" & ex.Message & ")"
                    Return False
                End Try
                s_Listeners([sub].Port) = l
            End If
            l.Add([sub])
        End SyncLock
        Return True
    End Function

    ''' <summary>Forgets the subscriber, stops the port listener with the last subscriber.</summary>
    Friend Shared Sub Unsubscribe(channel As ClassSNMPChannel)
        SyncLock s_Lock
            ' A copy of the keys, since listeners are removed from the dictionary inside the
            ' loop.
            For Each p In s_Listeners.Keys.ToList()
                Dim l = s_Listeners(p)
                ' A stored listener always has at least one subscriber, so zero means this
                ' channel was the last and the port is released.
                If l.Remove(channel) = 0 Then
                    l.Close()
                    s_Listeners.Remove(p)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>The receive loop of one UDP port. The subscribers are read lock-free
    ''' during the message handling, they are modified only by replacing the array with
    ''' a new one under the lock.</summary>
    Private NotInheritable Class Listener

        Private ReadOnly m_Port As Integer
        Private ReadOnly m_Udp As UdpClient
        Private ReadOnly m_Thread As Thread
        Private m_Subs() As SNMPTrapSubscription = System.Array.Empty(Of SNMPTrapSubscription)()

        ''' <summary>The USMs of the subscribers - replaced together with the subscribers.</summary>
        Private m_Registry As UserRegistry = New UserRegistry()

        Private m_Closed As Boolean

        ''' <summary>Keys of the warnings already logged - each is logged once.</summary>
        Private ReadOnly m_Warned As ConcurrentDictionary(Of String, Byte) = New ConcurrentDictionary(Of String, Byte)(StringComparer.Ordinal)

        ''' <summary>Boots, latest time and local clock second of each authenticated remote
        ''' engine, access only while holding <see cref="s_RemoteLock" />.</summary>
        Private Shared ReadOnly s_RemoteEngines As Dictionary(Of String, Tuple(Of Integer, Integer, Long)) = New Dictionary(Of String, Tuple(Of Integer, Integer, Long))(StringComparer.Ordinal)

        Private Shared ReadOnly s_RemoteLock As Object = New Object()

        ''' <summary>True if the authenticated message lies in the time window of its
        ''' authoritative engine.</summary>
        Private Shared Function InTimeWindow(msg As ISnmpMessage) As Boolean
            Dim boots = msg.Parameters.EngineBoots.ToInt32()
            Dim time = msg.Parameters.EngineTime.ToInt32()
            If TypeOf msg Is InformRequestMessage Then
                ' This receiver is authoritative for an inform.
                Return boots = s_EngineBoots AndAlso Math.Abs(CLng(time) - EngineTime) <= 150
            End If
            Dim key = Convert.ToHexString(msg.Parameters.EngineId.GetRaw())
            Dim now = CLng(s_EngineClock.Elapsed.TotalSeconds)
            SyncLock s_RemoteLock
                Dim c As Tuple(Of Integer, Integer, Long) = Nothing
                If s_RemoteEngines.TryGetValue(key, c) Then
                    Dim cachedTime = c.Item2 + (now - c.Item3)
                    If boots = Integer.MaxValue OrElse boots < c.Item1 OrElse (boots = c.Item1 AndAlso time < cachedTime - 150) Then Return False
                    If boots = c.Item1 AndAlso time <= cachedTime Then Return True
                End If
                s_RemoteEngines(key) = Tuple.Create(boots, time, now)
            End SyncLock
            Return True
        End Function

        Friend Sub New(port As Integer)
            m_Port = port
            ' IPv4 only. Handle still maps an IPv4-mapped IPv6 source.
            m_Udp = New UdpClient(AddressFamily.InterNetwork)
            Try
                ' Without address reuse, a port held by another program makes Bind fail with
                ' AddressAlreadyInUse, which Subscribe turns into its message.
                m_Udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
                m_Udp.Client.Bind(New IPEndPoint(IPAddress.Any, port))
            Catch
                m_Udp.Close()
                Throw
            End Try
            If OperatingSystem.IsWindows() Then
                Try
                    ' Stops Windows from reporting ICMP port unreachable as a receive error
                    ' after a reply to a closed port. A failure here is ignored.
                    m_Udp.Client.IOControl(&H9800000C, New Byte(3) {}, Nothing) ' SIO_UDP_CONNRESET
                Catch
                End Try
            End If
            m_Thread = New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "SNMP-Traps-" & port.ToString()}
            m_Thread.Start()
        End Sub

        ''' <summary>Adds the subscriber, replacing the one of the same channel.</summary>
        Friend Sub Add([sub] As SNMPTrapSubscription)
            ' Subscribers are matched by channel reference, so subscribing the same channel
            ' again replaces its entry.
            Dim list = m_Subs.Where(Function(s) Not ReferenceEquals(s.Channel, [sub].Channel)).ToList()
            list.Add([sub])
            Publish(list)
        End Sub

        ''' <summary>The number of subscribers remained after the removal.</summary>
        Friend Function Remove(channel As ClassSNMPChannel) As Integer
            Dim list = m_Subs.Where(Function(s) Not ReferenceEquals(s.Channel, channel)).ToList()
            If list.Count <> m_Subs.Length Then Publish(list)
            Return list.Count
        End Function

        ''' <summary>Publishes the new subscriber list: the USM registry first, the array
        ''' holding the subscribers (the synchronization point) last. Called only
        ''' while the class lock is held.</summary>
        Private Sub Publish(list As List(Of SNMPTrapSubscription))
            Dim reg = New UserRegistry()
            Dim users = New HashSet(Of String)(StringComparer.Ordinal)
            For Each s In list
                ' When several subscribers share a V3User, only the first one's privacy
                ' provider enters the registry, and messages of that user are parsed with it.
                If s.V3Privacy IsNot Nothing AndAlso s.V3User <> "" AndAlso users.Add(s.V3User) Then
                    reg.Add(New OctetString(s.V3User), s.V3Privacy)
                End If
            Next
            ' The registry is written before the array, and Handle reads the array before the
            ' registry. So a handler never sees a registry older than its subscriber array.
            Volatile.Write(m_Registry, reg)
            Volatile.Write(m_Subs, list.ToArray())
        End Sub

        Friend Sub Close()
            ' Set before the socket is closed, so the SocketException raised in Receive ends
            ' the loop instead of continuing it.
            m_Closed = True
            Try
                m_Udp.Close()
            Catch
            End Try
        End Sub

        Private Sub ReceiveLoop()
            Do While Not m_Closed
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Dim bytes As Byte()
                Try
                    bytes = m_Udp.Receive(remote)
                Catch ex As ObjectDisposedException
                    Exit Do
                Catch ex As SocketException
                    If m_Closed Then Exit Do
                    Continue Do
                End Try
                Try
                    Handle(bytes, remote)
                Catch ex As Exception
                    ' Decoding errors are logged once per sender address; later failures from
                    ' that address stay silent.
                    WarnOnce("parse " & remote.Address.ToString(),
                            "Trap from " & remote.ToString() & " on UDP " & m_Port.ToString() & " could not be decoded: " & ex.Message)
                End Try
            Loop
        End Sub

        Private Sub Handle(bytes As Byte(), remote As IPEndPoint)
            ' One snapshot serves the whole datagram, even if Add or Remove publish a new
            ' array meanwhile.
            Dim subs = Volatile.Read(m_Subs)
            ' Without subscribers, datagrams are dropped unparsed.
            If subs.Length = 0 Then Return

            Dim sender = If(remote.Address.IsIPv4MappedToIPv6, remote.Address.MapToIPv4(), remote.Address)

            ' the registry is read once - the subscribers may change while the messages are parsed
            Dim reg = Volatile.Read(m_Registry)
            ' One datagram may hold several messages; each is handled on its own.
            For Each msg In MessageFactory.ParseMessages(bytes, reg)

                ' an SNMPv3 message without engine ID is a discovery request -
                ' it is answered with the engine ID of this receiver
                If msg.Version = VersionCode.V3 AndAlso msg.Parameters.EngineId.GetRaw().Length = 0 Then
                    ' Only the source address counts, since a discovery request has no agent
                    ' address. A sender that no v3 subscriber lists gets no reply.
                    If subs.Any(Function(s) s.Version = ClassFENREVELProperties.SNMPVersions.v3 AndAlso s.Accepts(sender, Nothing)) Then
                        SendDiscoveryReport(msg, remote)
                    End If
                    Continue For
                End If

                Dim e = New SNMPTrapEvent() With {.Sender = sender.ToString(), .Variables = msg.Variables()}
                Dim addr As IPAddress = Nothing
                Dim inform = False
                Select Case True
                    Case TypeOf msg Is TrapV1Message
                        Dim t = CType(msg, TrapV1Message)
                        ' The v1 agent address is matched too, so a v1 trap relayed by another
                        ' host is forwarded when its agent address is listed.
                        addr = t.AgentAddress
                        e.Kind = "v1 trap"
                        e.TrapOid = t.Enterprise.ToString() & " generic=" & t.Generic.ToString() & " specific=" & t.Specific.ToString()
                    Case TypeOf msg Is TrapV2Message
                        e.Kind = If(msg.Version = VersionCode.V3, "v3 trap", "v2c trap")
                        e.TrapOid = CType(msg, TrapV2Message).Enterprise.ToString()
                    Case TypeOf msg Is InformRequestMessage
                        inform = True
                        ' an SNMPv3 inform must be addressed to the engine ID of this receiver -
                        ' otherwise the sender is told the engine ID first
                        If msg.Version = VersionCode.V3 AndAlso Not msg.Parameters.EngineId.Equals(s_EngineId) Then
                            SendDiscoveryReport(msg, remote)
                            Continue For
                        End If
                        e.Kind = If(msg.Version = VersionCode.V3, "v3 inform", "v2c inform")
                        e.TrapOid = CType(msg, InformRequestMessage).Enterprise.ToString()
                    ' Any other PDU type is dropped without an answer.
                    Case Else
                        Continue For
                End Select

                ' An inform is answered only if at least one subscriber accepted it with
                ' matching credentials. Otherwise the sender gets no response.
                Dim acknowledged = False
                Dim outOfWindow = False
                For Each s In subs
                    If s.Accepts(sender, addr) Then
                        If Not CredentialsMatch(s, msg, bytes, outOfWindow) Then
                            ' Logged once per driver and sender, whatever the reason of the
                            ' failure.
                            WarnOnce("cred " & s.DriverName & " " & sender.ToString(),
                                    "Driver """ & s.DriverName & """: a " & e.Kind & " from " & sender.ToString() & " was ignored - " &
                                    If(msg.Version = VersionCode.V3, "it failed SNMPv3 authentication (V3 User, passwords or security level do not match the driver's).",
                                       If(s.Version = ClassFENREVELProperties.SNMPVersions.v3, "the driver is SNMPv3 and accepts only authenticated v3 traps - set the device's trap version to 3.",
                                          "its community does not match the driver's Read Community.")))
                            ' Skips only this subscriber; the others listing the sender are
                            ' still checked.
                            Continue For
                        End If
                        s.Channel.DeliverTrap(e)
                        acknowledged = True
                    End If
                Next

                ' An authenticated inform outside the time window gets an authenticated report of
                ' the boots and time of this receiver, so a sender that missed a restart can
                ' send it again.
                If inform AndAlso Not acknowledged AndAlso outOfWindow Then SendNotInTimeWindowReport(msg, remote, reg)

                If inform AndAlso acknowledged Then
                    Dim response As Byte()
                    If msg.Version <> VersionCode.V3 Then
                        ' The response echoes the request ID, community and variable bindings
                        ' of the inform.
                        response = New ResponseMessage(msg.RequestId(), msg.Version, msg.Community(), ErrorCode.NoError, 0, msg.Variables()).ToBytes()
                    Else
                        ' authenticated response with the engine ID, boots and time of this receiver
                        Dim userPair = reg.Find(msg.Parameters.UserName)
                        response = New ResponseMessage(VersionCode.V3,
                            New Header(New Integer32(msg.MessageId), New Integer32(Messenger.MaxMessageSize), userPair.ToSecurityLevel()),
                            New SecurityParameters(s_EngineId, New Integer32(s_EngineBoots), New Integer32(EngineTime), msg.Parameters.UserName, userPair.AuthenticationProvider.CleanDigest, userPair.Salt),
                            New Scope(s_EngineId, msg.Scope.ContextName, New ResponsePdu(msg.RequestId(), ErrorCode.NoError, 0, msg.Variables())),
                            userPair, True, Nothing).ToBytes()
                    End If
                    m_Udp.Send(response, response.Length, remote)
                End If

            Next
        End Sub

        ''' <summary>Tells an SNMPv3 sender the engine ID, boots and time of this receiver.</summary>
        Private Sub SendDiscoveryReport(request As ISnmpMessage, remote As IPEndPoint)
            ' Each report counts one more unknown engine ID. The running total goes into the
            ' usmStatsUnknownEngineIDs binding.
            Dim unknown = Interlocked.Increment(s_UnknownEngineIds)
            ' Sent without authentication and with an empty user, so a sender that does not
            ' know this engine ID yet can read it.
            Dim response = New ReportMessage(VersionCode.V3,
                New Header(New Integer32(request.MessageId), New Integer32(Messenger.MaxMessageSize), Levels.None),
                New SecurityParameters(s_EngineId, New Integer32(s_EngineBoots), New Integer32(EngineTime), OctetString.Empty, OctetString.Empty, OctetString.Empty),
                New Scope(s_EngineId, OctetString.Empty,
                    New ReportPdu(request.RequestId(), ErrorCode.NoError, 0, New List(Of Variable) From {
                        New Variable(Messenger.UnknownEngineId, New Counter32(CUInt(unknown)))})),
                DefaultPrivacyProvider.DefaultPair, Nothing).ToBytes()
            m_Udp.Send(response, response.Length, remote)
        End Sub

        ''' <summary>Tells an SNMPv3 inform sender, authenticated, the boots and time of this receiver.</summary>
        Private Sub SendNotInTimeWindowReport(request As ISnmpMessage, remote As IPEndPoint, reg As UserRegistry)
            Dim userPair = reg.Find(request.Parameters.UserName)
            If userPair Is Nothing Then Return
            Dim count = Interlocked.Increment(s_NotInTimeWindows)
            Dim response = New ReportMessage(VersionCode.V3,
                New Header(New Integer32(request.MessageId), New Integer32(Messenger.MaxMessageSize), Levels.Authentication),
                New SecurityParameters(s_EngineId, New Integer32(s_EngineBoots), New Integer32(EngineTime), request.Parameters.UserName, userPair.AuthenticationProvider.CleanDigest, OctetString.Empty),
                New Scope(s_EngineId, request.Scope.ContextName,
                    New ReportPdu(request.RequestId(), ErrorCode.NoError, 0, New List(Of Variable) From {
                        New Variable(Messenger.NotInTimeWindow, New Counter32(CUInt(count)))})),
                userPair, Nothing).ToBytes()
            m_Udp.Send(response, response.Length, remote)
        End Sub

        ''' <summary>True if the message credentials are correct against the subscriber.
        ''' <paramref name="outOfWindow" /> is set when only the time window fails.</summary>
        Private Shared Function CredentialsMatch(s As SNMPTrapSubscription, msg As ISnmpMessage, raw As Byte(), ByRef outOfWindow As Boolean) As Boolean
            If msg.Version = VersionCode.V3 Then
                ' The message's user name must equal V3User exactly. A v1/v2c subscriber
                ' refuses every v3 message.
                If s.Version <> ClassFENREVELProperties.SNMPVersions.v3 OrElse msg.Parameters.UserName.ToString() <> s.V3User Then Return False
                Dim l = msg.Header.SecurityLevel
                ' A subscriber with authentication refuses noAuth messages. Privacy is
                ' demanded only when both authentication and privacy are configured.
                If s.V3Auth <> ClassFENREVELProperties.SNMPAuthProtocols.None AndAlso (l And Levels.Authentication) = Levels.None Then Return False
                If s.V3Auth <> ClassFENREVELProperties.SNMPAuthProtocols.None AndAlso s.V3Priv <> ClassFENREVELProperties.SNMPPrivProtocols.None AndAlso (l And Levels.Privacy) = Levels.None Then Return False
                ' The digest is checked whenever the message claims authentication, even if
                ' the subscriber requires none. With no protocol configured, DigestValid
                ' returns False, so such messages are refused.
                If (l And Levels.Authentication) <> Levels.None AndAlso Not DigestValid(raw, msg, s) Then Return False
                If (l And Levels.Authentication) <> Levels.None AndAlso Not InTimeWindow(msg) Then
                    outOfWindow = True
                    Return False
                End If
                Return True
            End If
            ' A v3 subscriber refuses v1/v2c messages whatever their community.
            If s.Version = ClassFENREVELProperties.SNMPVersions.v3 Then Return False
            Return msg.Community().ToString() = s.ReadCommunity
        End Function

        ''' <summary>Checks the authentication digest of the message against the
        ''' subscriber's authentication password.</summary>
        Private Shared Function DigestValid(raw As Byte(), msg As ISnmpMessage, s As SNMPTrapSubscription) As Boolean
            Try
                ' A subscriber without a privacy provider or without an authentication
                ' protocol fails every authenticated message.
                If s.V3Privacy Is Nothing OrElse s.V3Auth = ClassFENREVELProperties.SNMPAuthProtocols.None Then Return False
                Dim digest = msg.Parameters.AuthenticationParameters.GetRaw()
                ' A digest under 12 octets is refused, so an empty or very short value can
                ' never match a prefix of the HMAC.
                If digest.Length < 12 Then Return False
                ' the first appearance of the digest value in the sender's wire data
                Dim offset = -1
                ' Looks for an OCTET STRING header (tag 0x04, one length byte equal to the
                ' digest length) followed by the digest bytes. The upper bound keeps raw(i + 2
                ' + j) inside the array. Only the first match is used.
                For i = 0 To raw.Length - digest.Length - 2
                    If raw(i) = &H4 AndAlso raw(i + 1) = digest.Length Then
                        Dim same = True
                        For j = 0 To digest.Length - 1
                            If raw(i + 2 + j) <> digest(j) Then
                                same = False
                                Exit For
                            End If
                        Next
                        If same Then
                            offset = i + 2
                            Exit For
                        End If
                    End If
                Next
                If offset < 0 Then Return False
                ' the digest has to be recalculated with the zeroed digest field
                Dim data = CType(raw.Clone(), Byte())
                Array.Clear(data, offset, digest.Length)
                ' The password is localized with the engine ID the message carries, so one
                ' password yields a different key for each sending engine.
                Dim key = s.V3Privacy.AuthenticationProvider.PasswordToKey(New OctetString(s.V3AuthPassword).GetRaw(), msg.Parameters.EngineId.GetRaw())
                Dim calculated() As Byte
                Select Case s.V3Auth
                    Case ClassFENREVELProperties.SNMPAuthProtocols.MD5
                        calculated = HMACMD5.HashData(key, data)
                    Case ClassFENREVELProperties.SNMPAuthProtocols.SHA256
                        calculated = HMACSHA256.HashData(key, data)
                    Case ClassFENREVELProperties.SNMPAuthProtocols.SHA384
                        calculated = HMACSHA384.HashData(key, data)
                    Case ClassFENREVELProperties.SNMPAuthProtocols.SHA512
                        calculated = HMACSHA512.HashData(key, data)
                    ' Any other authentication value is checked with HMAC-SHA1.
                    Case Else
                        calculated = HMACSHA1.HashData(key, data)
                End Select
                ' The received digest may be a truncated HMAC, so only as many leading bytes
                ' as it has are compared. A calculated hash shorter than the digest is
                ' refused.
                If calculated.Length < digest.Length Then Return False
                Return CryptographicOperations.FixedTimeEquals(calculated.AsSpan(0, digest.Length), digest)
            Catch
                Return False
            End Try
        End Function

        Private Sub WarnOnce(key As String, text As String)
            ' The key is stored even while logging is off, so a warning skipped then is never
            ' logged later.
            If m_Warned.TryAdd(key, 0) Then
                Try
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("SNMP traps: " & text)
                Catch
                End Try
            End If
        End Sub

    End Class

End Class
