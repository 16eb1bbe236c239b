' Runs a TCP server, with optional TLS, that accepts clients on one port, reads length-framed
' requests from each, and writes framed replies back. StartListening creates a listener and starts
' the accept loop. Each accepted TcpClient is tracked, optionally wrapped by
' SecureHandshakeAndRead, and then read by ReadClientAsync. ReadClientAsync parses the first chunk
' of each message for its framing (a classic 8-byte length, or a versioned header in protobuf or
' hybrid form) and collects bytes until the content length is reached. ProcessData then handles
' the request on a pool task and writes a reply framed the same way as the request. Every
' connection failure ends in UntrackClient.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports BrilaRel.OASTCP

Imports System.Threading

Namespace OASTCP
Friend Class OASTCPServer

    ''' <summary>
    ''' Backlog passed to the listener's Start: how many pending connections may wait before they
    ''' are accepted.
    ''' </summary>
    Protected Const connectionQueue As Integer = 100
    ''' <summary>
    ''' Used as both the minimum worker and minimum I/O thread count, because every reply and every
    ''' read continuation runs on the pool.
    ''' </summary>
    Protected Const threadPoolMin As Integer = 500

    ''' <summary>
    ''' StartListening adds one address per call: the given one, or IPAddress.Any when none is
    ''' given.
    ''' </summary>
    Protected nics As New List(Of System.Net.IPAddress)
    Protected listeners As New List(Of OASTCPListener)
    ''' <summary>
    ''' Used as a thread-safe set of open clients. The Boolean value is never read. Entries are
    ''' added on accept and removed by UntrackClient or CloseActiveConnections.
    ''' </summary>
    Private ReadOnly m_activeClients As New ConcurrentDictionary(Of TcpClient, Boolean)

    Protected m_tempRnd As New System.Random


    ''' <summary>
    ''' 8-byte Double encodings of 1 and 2, filled by StartListening. ProcessData copies them into
    ''' the first 8 bytes of protobuf and hybrid replies, so StartListening must run before any
    ''' client is served.
    ''' </summary>
    Protected PacketVersionInBytes As Byte()
    Protected HybridPacketVersionInBytes As Byte()
    Protected OASVersionInBytes As Byte()

    ''' <summary>
    ''' Selects which start and failure flags and logs StartListening uses. In ReadClientAsync it
    ''' also disables classic-framed clients.
    ''' </summary>
    Protected IsBackup As Boolean = False

    ''' <summary>
    ''' Set only by StartSecureListening. It makes AcceptConnection route each client through a TLS
    ''' handshake.
    ''' </summary>
    Protected m_IsSecure As Boolean = False
    Protected m_serverCert As X509Certificate2 = Nothing
    Protected m_requireClientCert As Boolean = False


    Private Sub LogThreads()  '2024.02.12
    End Sub

    Public Sub StartListening(ByVal port As Integer, ByVal backup As Boolean)
        IsBackup = backup
        StartListening(Nothing, port)
    End Sub

    ''' <summary>
    ''' Stores the TLS settings before delegating, so they are in place before the first accept
    ''' completes.
    ''' </summary>
    Public Sub StartSecureListening(ByVal port As Integer, ByVal backup As Boolean, ByVal serverCert As X509Certificate2, ByVal Optional requireClientCert As Boolean = False)
        IsBackup = backup
        m_IsSecure = True
        m_serverCert = serverCert
        m_requireClientCert = requireClientCert
        StartListening(Nothing, port)
    End Sub

    Public Sub StartListening(ByVal ipaddr As IPAddress, ByVal port As Integer)

        Try
            ' Computed on every start, so a restart refreshes them before clients connect.
            PacketVersionInBytes = BitConverter.GetBytes(CDbl(1))
            HybridPacketVersionInBytes = BitConverter.GetBytes(CDbl(2))
            OASVersionInBytes = BitConverter.GetBytes(CShort(OASVersion.VersionNumber))

            ' Raising the pool minimum lets many concurrent connections get threads at once
            ' instead of waiting for the pool to grow slowly.
            ThreadPool.SetMinThreads(threadPoolMin, threadPoolMin)
            If ipaddr Is Nothing Then
                nics.Add(Net.IPAddress.Any)
            Else
                nics.Add(ipaddr)
            End If

            For Each nicAddress As System.Net.IPAddress In nics
                Dim iep As New Net.IPEndPoint(nicAddress, port)
                Dim ipl As New OASTCPListener(iep)
                listeners.Add(ipl)
                ipl.Start(connectionQueue)
                ' Starts the asynchronous accept loop without awaiting it, so StartListening
                ' returns while connections keep being accepted.
                AcceptConnection(ipl)
            Next

            ' The error flags are set in the Catch below. A successful start after a failure logs
            ' a recovery once and clears the flag, so repeated good starts do not log again.
            If IsBackup Then
                If OASNetwork.SystemErrorBackupServerStart Then
                    OASNetwork.SystemErrorBackupServerStart = False
                    OASLogs.LogSystemError(0, False, "Network", "Server", "Backup", 1, "Backup TCP Server Started.", False, False, "")
                End If
                If OASLogs.m_LogErrors Then OASLogs.LogError("Backup TCP service was started successfully")
            Else
                If OASNetwork.SystemErrorPrimaryServerStart Then
                    OASNetwork.SystemErrorPrimaryServerStart = False
                    OASLogs.LogSystemError(0, False, "Network", "Server", "Primary", 1, "Primary TCP Server Started.", False, False, "")
                End If
                If OASLogs.m_LogErrors Then OASLogs.LogError("Primary TCP service was started successfully")
            End If


        Catch ex As Exception
            ' On failure the flag and message are kept for the backup or primary role, and a
            ' system error with the stack frame is logged. The exception is not rethrown.
            If IsBackup Then
                OASNetwork.SystemErrorBackupServerStart = True
                OASNetwork.SystemErrorBackupServerStartMsg = ex.Message
                OASLogs.LogSystemErrorWithStack(0, True, "Network", "Server", "Backup", 1, "Backup TCP Server Failed to Start." + vbCrLf + OASNetwork.SystemErrorBackupServerStartMsg, False, False, "", New StackFrame(0, True))
            Else
                OASNetwork.SystemErrorPrimaryServerStart = True
                OASNetwork.SystemErrorPrimaryServerStartMsg = ex.Message
                OASLogs.LogSystemErrorWithStack(0, True, "Network", "Server", "Primary", 1, "Primary TCP Server Failed to Start." + vbCrLf + OASNetwork.SystemErrorPrimaryServerStartMsg, False, False, "", New StackFrame(0, True))
            End If
        End Try

    End Sub

    Public Sub StopListening()  '2024.02.12

        ' Each listener is stopped separately and its errors are swallowed, so one failing Stop
        ' does not leave the rest running or skip closing the clients.
        For Each ipl As OASTCPListener In listeners

            Try
                ipl.Stop()

            Catch ex As Exception

            End Try
        Next ipl

        CloseActiveConnections()

    End Sub

    ''' <summary>
    ''' Called only when client certificates are required. The node id falls back to "client" when
    ''' there is no certificate or reading Subject fails. The decision is left to NodeTrustStore,
    ''' which also gets the SSL policy errors.
    ''' </summary>
    Private Function ValidateClientCert(sender As Object, cert As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
        Dim nodeId As String = "client"
        Try
            If cert IsNot Nothing Then nodeId = "client:" & cert.Subject
        Catch
        End Try
        Return NodeTrustStore.IsTrusted(nodeId, cert, errors)
    End Function

    ''' <summary>
    ''' Can be reached from several failure paths for one client. A null client is ignored, removal
    ''' of an untracked client does nothing, and Close errors are swallowed, so repeated calls are
    ''' harmless.
    ''' </summary>
    Private Sub UntrackClient(ByVal tc As TcpClient)
        If tc Is Nothing Then Return
        Dim v As Boolean
        m_activeClients.TryRemove(tc, v)
        Try
            tc.Close()
        Catch
        End Try
    End Sub

    Public Sub CloseActiveConnections()
        ' Closing each client makes pending reads on it fail, and ReadClientAsync then ends
        ' through its Catch.
        For Each tc As TcpClient In m_activeClients.Keys
            Try
                tc.Close()
            Catch
            End Try
        Next
        m_activeClients.Clear()
    End Sub

    ''' <summary>
    ''' Runs on a pool task so ReadClientAsync can keep reading the next message while this one is
    ''' handled. Several replies for one connection may therefore be built at the same time.
    ''' </summary>
    Private Sub ProcessData(ByVal requestData As Byte(), ByVal state As OASTCPState)

        Task.Run(
            Sub()
                Try

                    ' When the server's AB list id has changed since this connection last derived
                    ' A and B, new values are fetched from the current B. This keeps a long-lived
                    ' connection in step with list changes.
                    If state.UseAB Then
                        If Not state.LastABListID = "" AndAlso state.LastABListID <> OASSecurity.Securities.ABListID Then
                            Dim ab As ABHashed = OASSecurity.Securities.GetAB(state.B)
                            state.A = ab.A
                            state.B = ab.B
                            state.LastABListID = OASSecurity.Securities.ABListID
                        End If
                    End If

                    ' The variable stays Nothing when the connection is disabled or invalid, and
                    ' such requests still get an empty framed reply below.
                    Dim responseData As Byte()
                    If state.InvalidPacket = False And state.Disable = False Then

                        ' A single byte of value 10 starts the AB setup. The reply is a protobuf
                        ' string array of a fresh GUID seed and the instance id, and the next
                        ' message on the connection is treated as the AB answer.
                        If requestData.Length = 1 AndAlso requestData(0) = 10 Then
                            'Setup AB on Client
                            state.ExpectingAB = True
                            state.ABSeed = Guid.NewGuid.ToString
                            Dim seedstream As New MemoryStream()
                            Dim seedstring(1) As String
                            seedstring(0) = state.ABSeed
                            seedstring(1) = state.InstanceID
                            ProtoBuf.Serializer.Serialize(Of String())(seedstream, seedstring)
                            responseData = seedstream.ToArray

                        ElseIf state.ExpectingAB Then
                            'Set AB on Client
                            state.ExpectingAB = False
                            Dim abdata As Byte() = Nothing
                            ' The answer must be exactly 36 bytes: four marker bytes of 1, then 32
                            ' bytes decoded as UTF-16 (16 characters) naming the list. Anything
                            ' else leaves abdata Nothing, and the reply body is empty.
                            If requestData.Length = 36 Then
                                If requestData(0) = 1 AndAlso requestData(1) = 1 AndAlso requestData(2) = 1 AndAlso requestData(3) = 1 Then
                                    state.UseAB = True
                                    Dim listIdBytes(31) As Byte
                                    Array.Copy(requestData, 4, listIdBytes, 0, 32)
                                    Dim listId As String = System.Text.Encoding.Unicode.GetString(listIdBytes)
                                    state.LastABListID = OASSecurity.Securities.ABListID
                                    Dim ab As ABHashed = OASSecurity.Securities.GetABWithSeed(listId, state.ABSeed)
                                    state.A = ab.A
                                    state.B = ab.B
                                    abdata = New Byte(3) {1, 1, 1, 1}
                                End If
                            End If
                            responseData = abdata
                        Else
                            '2024.09.03 - Set IP for auditing in TCP context
                            Try
                                ' The remote IP is recorded for auditing only for the length of
                                ' the call. The Finally clears it even if the call throws, so a
                                ' pool thread does not carry it into the next request.
                                Dim clientEndPoint = TryCast(state.Client?.Client?.RemoteEndPoint, System.Net.IPEndPoint)
                                If clientEndPoint IsNot Nothing Then OASConfig.AuditContext.SetTcp(clientEndPoint.Address.ToString())
                            Catch
                            End Try

                            Try
                                responseData = OASNetwork.SecureWCFOPCSystems(requestData, state.UseProtobuf, state.HandShakeIsZero, state.UseAB, state.A, state.B, state.InstanceID)
                            Finally
                                Try
                                    OASConfig.AuditContext.ClearIfNotRest()
                                Catch
                                End Try
                            End Try
                        End If
                    End If

                    ' An empty result on the first, zero-handshake request disables the
                    ' connection, and later requests get empty replies. Any non-empty reply ends
                    ' the zero-handshake phase.
                    If responseData Is Nothing Then
                        If state.HandShakeIsZero Then state.Disable = True
                        responseData = {}
                    Else
                        If state.HandShakeIsZero Then state.HandShakeIsZero = False
                    End If

                    ' Classic framing is an 8-byte Double length followed by the body. The 22 is
                    ' replaced below by the real header size once the header is built.
                    Dim dataOffset As Integer = 8
                    If state.UseProtobuf Or state.UseHybrid Then dataOffset = 22
                    If state.UseProtobuf Or state.UseHybrid Then
                        Dim offset As Int16 = 0
                        ' HandShakeOffset is chosen once per connection, and 0 means not chosen
                        ' yet. A random 0 is replaced by 4813 so the offset is never drawn again.
                        ' Only this first reply carries a non-zero Offset; for example, a draw of
                        ' 7 sends 4818. The maximum draw of 9999 gives 14810, which fits in Int16.
                        If state.HandShakeOffset = 0 Then
                            state.HandShakeOffset = RandomNumberGenerator.GetInt32(10000)
                            If state.HandShakeOffset = 0 Then state.HandShakeOffset = 4813
                            offset = state.HandShakeOffset + 4811
                        End If

                        ' A new handshake value is drawn for every reply, and 0 is replaced by 1.
                        ' The client's next header key must be 0 or this value plus 2184, or
                        ' ReadClientAsync marks the packet invalid.
                        state.HandShake = RandomNumberGenerator.GetInt32(1073736821)

                        If state.HandShake = 0 Then state.HandShake = 1

                        Dim hs As BrilaRel.Server_Send
                        Dim protoheader As Byte()


                        If state.UseProtobuf Then

                            Dim hsstream As New MemoryStream()
                            hs = New BrilaRel.Server_Send
                            hs.Version = 1
                            hs.OASVersion = CShort(OASVersion.VersionNumber)
                            hs.Handshake = state.HandShake + state.ClientHandshake - state.HandShakeOffset
                            hs.Offset = offset
                            hs.Length = responseData.Length
                            ProtoBuf.Serializer.Serialize(Of BrilaRel.Server_Send)(hsstream, hs)
                            protoheader = hsstream.ToArray


                        ElseIf state.UseHybrid Then

                            ' The hybrid header carries the same five fields as the protobuf one,
                            ' in the order version, OAS version, handshake, offset, length,
                            ' converted by ClassByteConvert.
                            protoheader = ClassByteConvert.ToByte({1, OASVersion.VersionNumber, state.HandShake + state.ClientHandshake - state.HandShakeOffset, offset, responseData.Length})

                        End If

                        ' Layout: 8-byte packet version, 4-byte Int32 header length, header, body.
                        ' For example, a 10-byte header and a 100-byte body give a 122-byte frame
                        ' with the body at byte 22.
                        dataOffset = protoheader.Length + 12

                        Dim protoResponse(responseData.Length + dataOffset - 1) As Byte

                        If state.UseProtobuf Then
                            Array.Copy(PacketVersionInBytes, protoResponse, 8)
                        ElseIf state.UseHybrid Then
                            Array.Copy(HybridPacketVersionInBytes, protoResponse, 8)
                        End If
                        Array.Copy(BitConverter.GetBytes(protoheader.Length), 0, protoResponse, 8, 4)
                        Array.Copy(protoheader, 0, protoResponse, 12, protoheader.Length)
                        Array.Copy(responseData, 0, protoResponse, dataOffset, responseData.Length)

                        ' Replies for one connection can be written from several tasks at once.
                        ' The lock keeps each frame's bytes together on the stream.
                        SyncLock state.WriteLock
                            state.Stream.Write(protoResponse, 0, protoResponse.Length)
                            state.Stream.Flush()
                        End SyncLock

                    Else

                        Dim classicResponse(responseData.Length + dataOffset - 1) As Byte

                        ' dataOffset is still 8 here, so the length prefix goes at byte 0.
                        Array.Copy(BitConverter.GetBytes(CDbl(responseData.Length)), 0, classicResponse, dataOffset - 8, 8)
                        Array.Copy(responseData, 0, classicResponse, dataOffset, responseData.Length)

                        SyncLock state.WriteLock
                            state.Stream.Write(classicResponse, 0, classicResponse.Length)
                            state.Stream.Flush()
                        End SyncLock

                    End If

                    LogThreads() '2024.02.12

                Catch
                    UntrackClient(state.Client)
                End Try
            End Sub)

    End Sub

    Private Async Function AcceptConnection(ByVal listener As OASTCPListener) As Task
        If listener IsNot Nothing AndAlso listener.IsActive Then
            Dim tc As TcpClient = Nothing
            Try
                ' The next accept is started before this client is set up, so a slow TLS handshake
                ' or setup never holds up new connections. Without it only one client would be
                ' accepted.
                tc = Await listener.AcceptTcpClientAsync()
                Try
                    ' Nagle's algorithm is turned off for non-loopback peers unless the variable
                    ' is "0" or "false" in any case. An unset variable compares unequal to both,
                    ' so the default is on.
                    Dim rawTcpNoDelay As String = Environment.GetEnvironmentVariable("OAS_TCP_NODELAY_REMOTE")
                    If rawTcpNoDelay <> "0" AndAlso Not String.Equals(rawTcpNoDelay, "false", StringComparison.OrdinalIgnoreCase) Then
                        Dim remoteIPEndPoint As IPEndPoint = TryCast(tc.Client.RemoteEndPoint, IPEndPoint)
                        If remoteIPEndPoint IsNot Nothing AndAlso Not Net.IPAddress.IsLoopback(remoteIPEndPoint.Address) Then tc.NoDelay = True
                    End If
                Catch
                End Try
                AcceptConnection(listener)

                'Watch this variable.  

                m_activeClients.TryAdd(tc, True)
                If m_IsSecure Then
                    SecureHandshakeAndRead(tc)
                Else
                    ReadClientAsync(New OASTCPState(tc))
                End If

            Catch ex As Exception
                '2024.02.12 Resume accepting if the accept itself failed
                If tc Is Nothing Then Task.Delay(100).ContinueWith(Sub(t) AcceptConnection(listener))
            End Try
        End If
    End Function

    Private Async Function SecureHandshakeAndRead(ByVal tc As TcpClient) As Task
        Dim secureStream As SslStream = Nothing
        Try
            Dim validationCallback As RemoteCertificateValidationCallback = Nothing
            If m_requireClientCert Then
                validationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateClientCert)
            End If
            ' The validation callback is supplied only when client certificates are required.
            ' Otherwise SslStream applies its default checks. The false argument makes disposing
            ' the SslStream also close the TCP stream.
            secureStream = New SslStream(tc.GetStream(), False, validationCallback)
            ' Offers only TLS 1.2 and 1.3, without checking certificate revocation. Reading starts
            ' only after authentication succeeds, and any failure disposes the stream and untracks
            ' the client.
            Await secureStream.AuthenticateAsServerAsync(
                m_serverCert,
                m_requireClientCert,
                SslProtocols.Tls13 Or SslProtocols.Tls12,
                False)
            ReadClientAsync(New OASTCPState(tc, secureStream))
        Catch
            Try
                If secureStream IsNot Nothing Then secureStream.Dispose()
            Catch
            End Try
            UntrackClient(tc)
        End Try
    End Function

    ''' <summary>
    ''' Each call performs one read and then starts the next call without awaiting it, so a
    ''' connection is read in a chain that ends only on zero bytes or an error.
    ''' </summary>
    Private Async Function ReadClientAsync(ByVal state As OASTCPState) As Task
        Try
            Dim bytesRead As Integer = Await state.Stream.ReadAsync(state.Buffer, 0, state.Buffer.Length)
            Try

                Dim offset As Integer = 0
                Dim dataoffset As Integer = 0

                If bytesRead > 0 Then
                    Dim invalidPacketVersion As Boolean = False
                    ' Only the first chunk of a message, when nothing is accumulated yet, is
                    ' parsed for framing. Later chunks are appended whole, starting at offset 0.
                    If state.BytesRead = 0 Then
                        Dim packetVersion As Double = BitConverter.ToDouble(state.Buffer, 0)
                        ' The first 8 bytes, read as a Double, are 1 for protobuf or 2 for hybrid.
                        ' Any other value is treated as a classic length prefix.
                        If packetVersion > 0 And packetVersion < 3 Then 'Using ProtoBuf
                            Dim hslength As Integer = BitConverter.ToInt32(state.Buffer, 8)
                            ' The header must lie wholly inside this first chunk after the 12-byte
                            ' prefix. Otherwise the connection is dropped through the Catch.
                            If hslength < 0 OrElse hslength > bytesRead - 12 Then
                                Throw New InvalidDataException("Invalid header length.")
                            End If
                            Dim hs(hslength - 1) As Byte
                            For i As Integer = 0 To hslength - 1
                                hs(i) = state.Buffer(12 + i)
                            Next
                            Dim hskey As Integer
                            If packetVersion = 1 Then
                                Dim desclient As BrilaRel.Client_Send = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Client_Send)(New System.IO.MemoryStream(hs))
                                state.ClientHandshake = desclient.ClientHandshake
                                hskey = desclient.Handshake
                                state.ContentLength = desclient.Length
                            ElseIf packetVersion = 2 Then
                                Dim obj As Object() = ClassByteConvert.FromByte(hs)
                                state.ClientHandshake = obj(1)
                                hskey = obj(2)
                                state.ContentLength = obj(3)
                            End If
                            ' A key of 0 marks a first or reset handshake. Any other key must
                            ' match the last server handshake plus 2184, or the message is read to
                            ' its end and then dropped without a reply.
                            If hskey <> 0 AndAlso hskey <> (state.HandShake + 2184) Then
                                invalidPacketVersion = True
                            End If
                            offset = 12 + hslength
                            If packetVersion = 1 Then
                                state.UseProtobuf = True
                            ElseIf packetVersion = 2 Then
                                state.UseHybrid = True
                            End If
                            If hskey = 0 Then state.HandShakeIsZero = True
                            If invalidPacketVersion Then state.InvalidPacket = True

                        Else
                            ' Classic clients are disabled when classic TCP is off or this is a
                            ' backup server. Their messages are still read, but ProcessData
                            ' answers them with empty replies. The shared flag makes the disabled
                            ' and enabled messages log only on a change.
                            If Not ModuleCommon.EnableClassicTCP Or IsBackup Then
                                state.Disable = True
                                If OASNetwork.m_SystemErrorClassicTCPCommDisabled = False Then
                                    OASNetwork.m_SystemErrorClassicTCPCommDisabled = True
                                    OASLogs.LogSystemErrorWithStack(0, True, "Network", "Classic TCP", "Legacy Disabled", 1, "Classic TCP is disabled while a legacy .NET assembly or configure app is trying to communicate with this " + OEMSettings.OEM_Engine_Service + vbCrLf + "Update the .NET application(s) with the latest version of the assemblies.", False, False, "", New StackFrame(0, True))
                                End If
                            Else
                                If OASNetwork.m_SystemErrorClassicTCPCommDisabled = True Then
                                    OASNetwork.m_SystemErrorClassicTCPCommDisabled = False
                                    OASLogs.LogSystemError(0, False, "Network", "Classic TCP", "Legacy Disabled", 1, "Classic TCP is enabled while a legacy .NET assembly or configure app is trying to communicate with this " + OEMSettings.OEM_Engine_Service + vbCrLf + "Update the .NET application(s) with the latest version of the assemblies.", False, False, "")
                                End If
                            End If
                            OASNetwork.m_SystemErrorClassicTCPResetCount = 0
                            If OASNetwork.m_SystemErrorClassicTCPComm = False Then
                                OASNetwork.m_SystemErrorClassicTCPComm = True
                                OASLogs.LogSystemErrorWithStack(0, True, "Network", "Classic TCP", "Legacy Client", 1, "A legacy .NET assembly or configure app is trying to communicate with this " + OEMSettings.OEM_Engine_Service + vbCrLf + "Update the .NET application(s) with the latest version of the assemblies.", False, False, "", New StackFrame(0, True))
                            End If

                            state.UseProtobuf = False
                            state.UseHybrid = False
                            ' In classic framing the first Double is itself the body length, and
                            ' the body starts at byte 8.
                            state.ContentLength = packetVersion
                            offset = 8
                        End If

                        Dim contentLength As Double = CDbl(state.ContentLength)
                        ' A NaN, negative or larger-than-Int32 length ends the connection through
                        ' the Catch instead of overflowing CInt.
                        If Double.IsNaN(contentLength) OrElse contentLength < 0 OrElse contentLength > Integer.MaxValue Then
                            Throw New InvalidDataException("Invalid content length.")
                        End If
                        state.ReceiveBufferSize = CInt(state.ContentLength)
                    End If
                    ' The bytes after the header are kept. For example, 1000 bytes read with a
                    ' 30-byte header (12 + 18) keep 970.
                    dataoffset = bytesRead - offset
                    Dim data(dataoffset - 1) As Byte
                    Array.Copy(state.Buffer, offset, data, 0, dataoffset)

                    state.ResetBuffer()
                    state.Data.AddRange(data)
                    state.BytesRead += data.Length

                    'Watch this variable. 
                    If Not state.HasBufferedData() AndAlso state.BytesRead >= state.ContentLength Then
                        Dim requestData As Byte() = state.Data.ToArray
                        state.Reset()
                        If Not state.InvalidPacket Then
                            ProcessData(requestData, state)
                        End If
                    End If

                    ReadClientAsync(state)
                End If

                ' A read of zero bytes means the peer closed, so the client is untracked and the
                ' read chain stops.
                If bytesRead <= 0 Then UntrackClient(state.Client)
                LogThreads()    '2024.02.12

            Catch
                UntrackClient(state.Client) '2024.02.12
                LogThreads()    '2024.02.12
            End Try
        Catch '2024.02.12 
            UntrackClient(state.Client) '2024.02.12
        End Try
    End Function

End Class
End Namespace
