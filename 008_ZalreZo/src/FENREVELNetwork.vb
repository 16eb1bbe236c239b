' Sends command messages to a local or remote server, first finding and caching a working client
' connection for each network node. GetWCFZalreZo is the hub: under one shared lock it reuses the
' cached client for the node, checks it with a version request, and opens a new TCP client on the
' main or backup port when needed. SecureDirectWCFOPCSystems gets a client from it and either
' wraps the caller's bytes in a protobuf packet or passes them through unchanged.
' SecureLocalOPCSystems handles the local case without any network client.
Imports System.Net.Security
Imports System.Net.Sockets
Imports clsOPCUAClientNET
Imports BrateRa
Imports BrilaRel
Imports BrilaRel.OASTCP
Imports ZalreZo.ModuleCommon
Imports opcToolbox
Imports ProtoBuf

Partial Class OASNetwork

    ''' <summary>
    ''' Shared cache of open clients, keyed by the NetworkNode text as passed ("localhost" when
    ''' empty), so "plc1" and "plc1:58724" are separate entries.
    ''' </summary>
    Private Shared colOPCWCF As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Returns a client for NetworkNode that has just answered a version request, or Nothing when
    ''' no reachable client could be confirmed. A cached client is checked on every call.
    ''' RefreshExistingConnection=True, or a failed check, makes it reconnect through
    ''' CheckPreferredNetwork and then probe again. RemoteSCADAHostingName is put into every probe
    ''' packet, so the same cached client is checked against that remote host.
    ''' </summary>
    Friend Shared Function GetWCFZalreZo(NetworkNode As String, RemoteSCADAHostingName As String, RefreshExistingConnection As Boolean) As BrilaRel.IOPCWCF
        Dim aIdent As String
        Dim currPreferredNetwork As Integer
        Dim ExceptionThrown As Boolean = False
        ' Mapping empty to "localhost" means callers that pass "" and callers that pass
        ' "localhost" share one cache entry.
        If NetworkNode = "" Then
            'Step 1: Bypass if on same computer:
            NetworkNode = "localhost"
        End If

        Dim tOPCWCF As BrilaRel.IOPCWCF = Nothing

        ' The whole lookup, connect and probe sequence runs inside this lock. Concurrent calls for
        ' any node wait for each other, and two callers can never add the same key twice.
        SyncLock colOPCWCF
            'Step 2:  If NetworkNode already exists, check to see if it's still valid or if we need to refresh it.
            If colOPCWCF.ContainsKey(NetworkNode) Then
                tOPCWCF = colOPCWCF(NetworkNode)
                Try
                    Dim failed As Boolean = False
                    ' The inner Try turns a failed or unreadable modern version reply into
                    ' failed=True, so the legacy probe still gets a chance before the connection
                    ' is treated as broken.
                    Try
                        Dim nmem As New IO.MemoryStream

                        ' The payload is the integer 6 serialized with protobuf, and the reply is
                        ' read as Response_GetVersion_6. Request and reply types must stay paired
                        ' if this number changes.
                        Dim nVer As Integer = 6
                        Serializer.Serialize(nmem, nVer)
                        Dim nbyte() As Byte = nmem.ToArray

                        Dim memStream As New IO.MemoryStream

                        Dim tPacket As New BrilaRel.OASPacket()
                        ' Packet version 2 carries LDCMode 1 and LDCHost so the server forwards
                        ' the request to the named remote host. Version 1 is handled by the node
                        ' itself.
                        If RemoteSCADAHostingName <> "" Then
                            tPacket.Version = 2
                            tPacket.LDCMode = 1
                            tPacket.LDCHost = RemoteSCADAHostingName
                        Else
                            tPacket.Version = 1
                        End If
                        tPacket.CommandNumber = FENREVELCommands.GetVersion
                        tPacket.DataAsBytes = nbyte

                        Serializer.Serialize(memStream, tPacket)
                        Dim byteValues() As Byte = memStream.ToArray

                        ' The fourth argument is True only when a remote host is named, matching
                        ' the packet version chosen above.
                        Dim resp() As Byte = tOPCWCF.SecureBrilaRel(byteValues, ServiceUserName, EncryptedServicePassword, (RemoteSCADAHostingName <> ""))
                        Dim rVer As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(resp))
                        ' A reported version below 1 counts as a failed probe in the same way as
                        ' an exception.
                        If rVer.OASVersion < 1 Then
                            failed = True
                        Else
                            Dim sNum As Integer = rVer.OASVersion
                        End If
                    Catch ex As Exception
                        failed = True
                    End Try
                    ' The legacy probe sends an object array through SecureOPCSystems. Layout {1,
                    ' "GetVersion", args} is for the node itself; {2, 1, host, "", "GetVersion",
                    ' args} is for a remote host. Only the absence of an exception matters; the
                    ' returned value is not examined.
                    If failed Then
                        'Try a legacy check:
                        Dim resp As Integer
                        If RemoteSCADAHostingName <> "" Then
                            resp = ClassByteConvert.FromByte(tOPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, RemoteSCADAHostingName, "", "GetVersion", New Object() {ServerFunctions.GetVersion}})))(0)
                        Else
                            resp = ClassByteConvert.FromByte(tOPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "GetVersion", New Object() {ServerFunctions.GetVersion}})))(0)
                        End If
                    End If
                Catch ex As Exception
                    ' Reached only when the legacy probe also throws. This is what marks the
                    ' cached client as dead and forces the reconnect below.
                    ExceptionThrown = True
                End Try
                ' ExceptionThrown is cleared first, so a failed probe of the old client does not
                ' by itself make the reconnect attempt return Nothing.
                If RefreshExistingConnection Or ExceptionThrown Then
                    ExceptionThrown = False
                    'Need to refresh the connection:
                    Dim aIdleTimeout As New TimeSpan(1, 0, 0)
                    Try
                        'Cache should be stale, try to connect to WCF Service:

                        aIdent = Guid.NewGuid.ToString
                        Dim PreferredUsed As Boolean = False

                        Dim defaultPort As Integer = ClientTCPPortNumber
                        Dim MinPort As Integer = 58724

                        Dim nIPAddress As String = NetworkNode
                        ' Splits an optional port off the last colon. "plc1:58725" gives host
                        ' "plc1", with defaultPort and MinPort both 58725. "plc1" keeps
                        ' ClientTCPPortNumber and MinPort 58724. A non-numeric suffix such as
                        ' "plc1:x" still strips the host, but the conversion error is swallowed
                        ' and the default ports stay.
                        Dim PortIndex As Integer = NetworkNode.LastIndexOf(":")
                        If PortIndex > -1 Then
                            Dim portStr As String = NetworkNode.Remove(0, PortIndex + 1)
                            nIPAddress = NetworkNode.Remove(PortIndex)
                            Try
                                defaultPort = Convert.ToInt32(portStr)
                                MinPort = defaultPort
                            Catch ex As Exception
                            End Try
                        End If

                        ' CheckPreferredNetwork decides which network to use: 1 means the main
                        ' port, 2 the backup port, and 3 keeps the current client. If it reports
                        ' PreferredUsed, this call is marked failed and will return Nothing, even
                        ' if a client is connected just below.
                        currPreferredNetwork = CheckPreferredNetwork(nIPAddress, defaultPort, MinPort, aIdent, False, PreferredUsed)
                        If PreferredUsed Then
                            tOPCWCF = Nothing
                            ExceptionThrown = True
                        End If


                        ' With case 3 the previous client stays in tOPCWCF. For a cached node that
                        ' is the old client; for a new node it is Nothing. Any other value also
                        ' leaves tOPCWCF unchanged.
                        Select Case currPreferredNetwork
                            Case 1, 2
                                'Main network.
                                'Backup network
                                Dim mClient As New OASTCPClient
                                If currPreferredNetwork = 1 Then
                                    mClient.Connect(nIPAddress, defaultPort)
                                Else
                                    'backup client
                                    mClient.Connect(nIPAddress, ClientBackupPortNumber)
                                End If
                                tOPCWCF = mClient
                            Case 3
                                'else use previous network, if exists.
                        End Select
                    Catch ex As Exception
                        tOPCWCF = Nothing
                        ExceptionThrown = True
                    End Try

                    ' The new client is probed the same way before being cached. With And, both
                    ' sides are evaluated, but the block only runs when a client exists and
                    ' nothing has failed so far.
                    If tOPCWCF IsNot Nothing And ExceptionThrown = False Then
                        Try
                            Dim mFailed As Boolean = False
                            Try
                                Dim nmem As New IO.MemoryStream

                                Dim nVer As Integer = 6
                                Serializer.Serialize(nmem, nVer)
                                Dim nbyte() As Byte = nmem.ToArray

                                Dim memStream As New IO.MemoryStream

                                Dim tPacket As New BrilaRel.OASPacket()
                                If RemoteSCADAHostingName <> "" Then
                                    tPacket.Version = 2
                                    tPacket.LDCMode = 1
                                    tPacket.LDCHost = RemoteSCADAHostingName
                                Else
                                    tPacket.Version = 1
                                End If
                                tPacket.CommandNumber = FENREVELCommands.GetVersion
                                tPacket.DataAsBytes = nbyte

                                Serializer.Serialize(memStream, tPacket)
                                Dim byteValues() As Byte = memStream.ToArray

                                Dim resp() As Byte = tOPCWCF.SecureBrilaRel(byteValues, ServiceUserName, EncryptedServicePassword, (RemoteSCADAHostingName <> ""))
                                Dim rVer As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(resp))
                                If rVer.OASVersion < 1 Then
                                    mFailed = True
                                Else
                                    Dim sNum As Integer = rVer.OASVersion
                                End If
                            Catch ex As Exception
                                mFailed = True
                            End Try
                            If mFailed Then
                                'Try a legacy check:
                                Try
                                    Dim resp As Integer
                                    If RemoteSCADAHostingName <> "" Then
                                        resp = ClassByteConvert.FromByte(tOPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, RemoteSCADAHostingName, "", "GetVersion", New Object() {ServerFunctions.GetVersion}})))(0)
                                    Else
                                        resp = ClassByteConvert.FromByte(tOPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "GetVersion", New Object() {ServerFunctions.GetVersion}})))(0)
                                    End If
                                Catch ex As Exception
                                    ' Only a main-network client (1) that fails both probes falls
                                    ' back here. Any other network value leaves tOPCWCF unchanged,
                                    ' and it is still written to the cache below.
                                    If currPreferredNetwork = 1 Then
                                        'Check with Primary to see which network to utilize.
                                        Dim tIdent As String = Guid.NewGuid.ToString
                                        Dim PreferredUsed As Boolean = False


                                        Dim defaultPort As Integer = ClientTCPPortNumber
                                        Dim MinPort As Integer = 58724

                                        Dim nIPAddress As String = NetworkNode
                                        Dim PortIndex As Integer = NetworkNode.LastIndexOf(":")
                                        If PortIndex > -1 Then
                                            Dim portStr As String = NetworkNode.Remove(0, PortIndex + 1)
                                            nIPAddress = NetworkNode.Remove(PortIndex)
                                            Try
                                                MinPort = Convert.ToInt32(portStr)
                                            Catch ex2 As Exception
                                            End Try
                                        End If

                                        ' Unlike the first check, this passes the backup port and
                                        ' True, and the parsed port only updates MinPort. A result
                                        ' of 2 forces a new client on ClientBackupPortNumber.
                                        currPreferredNetwork = CheckPreferredNetwork(nIPAddress, ClientBackupPortNumber, MinPort, tIdent, True, PreferredUsed)

                                        ' The backup client is probed once with the modern
                                        ' request. If that throws, the outer Catch sets
                                        ' ExceptionThrown and nothing is cached.
                                        If currPreferredNetwork = 2 Then
                                            'Force backup
                                            Dim aClient As New OASTCPClient
                                            aClient.Connect(nIPAddress, ClientBackupPortNumber)
                                            tOPCWCF = aClient

                                            Dim nmem1 As New IO.MemoryStream

                                            Dim nVer1 As Integer = 6
                                            Serializer.Serialize(nmem1, nVer1)
                                            Dim nbyte1() As Byte = nmem1.ToArray

                                            Dim memStream1 As New IO.MemoryStream

                                            Dim tPacket1 As New BrilaRel.OASPacket()
                                            If RemoteSCADAHostingName <> "" Then
                                                tPacket1.Version = 2
                                                tPacket1.LDCMode = 1
                                                tPacket1.LDCHost = RemoteSCADAHostingName
                                            Else
                                                tPacket1.Version = 1
                                            End If
                                            tPacket1.CommandNumber = FENREVELCommands.GetVersion
                                            tPacket1.DataAsBytes = nbyte1

                                            Serializer.Serialize(memStream1, tPacket1)
                                            Dim byteValues1() As Byte = memStream1.ToArray

                                            Dim resp1() As Byte = tOPCWCF.SecureBrilaRel(byteValues1, ServiceUserName, EncryptedServicePassword, (RemoteSCADAHostingName <> ""))
                                            Dim rVer1 As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(resp1))
                                            If rVer1.OASVersion < 1 Then
                                                mFailed = True
                                            Else
                                                Dim sNum1 As Integer = rVer1.OASVersion
                                            End If

                                        End If
                                    End If
                                End Try
                            End If
                            ' This overwrites the cache entry with whichever client survived,
                            ' including the original one when network 3 was chosen. If the
                            ' reconnect threw earlier, this line is never reached and the old
                            ' entry stays in the cache.
                            colOPCWCF(NetworkNode) = tOPCWCF
                        Catch ex As Exception
                            'Can't connect
                            ExceptionThrown = True
                        End Try
                    End If
                End If

            Else
                'Need to check for the network and store the node if possible.
                Try
                    ' This is the first lookup for this node string. The connect and probe steps
                    ' are the same as the refresh path above, but the result is only added to the
                    ' cache if it succeeds.
                    Dim aIdleTimeout As New TimeSpan(1, 0, 0)

                    Try
                        'Cache should be stale, try to connect to WCF Service:

                        aIdent = Guid.NewGuid.ToString
                        Dim PreferredUsed As Boolean = False


                        Dim defaultPort As Integer = ClientTCPPortNumber
                        Dim MinPort As Integer = 58724

                        Dim nIPAddress As String = NetworkNode
                        Dim PortIndex As Integer = NetworkNode.LastIndexOf(":")
                        If PortIndex > -1 Then
                            Dim portStr As String = NetworkNode.Remove(0, PortIndex + 1)
                            nIPAddress = NetworkNode.Remove(PortIndex)
                            Try
                                defaultPort = Convert.ToInt32(portStr)
                                MinPort = defaultPort
                            Catch ex As Exception
                            End Try
                        End If
                        currPreferredNetwork = CheckPreferredNetwork(nIPAddress, defaultPort, MinPort, aIdent, False, PreferredUsed)
                        If PreferredUsed Then
                            tOPCWCF = Nothing
                            ExceptionThrown = True
                        End If


                        Select Case currPreferredNetwork
                            Case 1, 2
                                'Main network.
                                'Backup network
                                Dim mClient As New OASTCPClient
                                If currPreferredNetwork = 1 Then
                                    mClient.Connect(nIPAddress, defaultPort)
                                Else
                                    'backup client
                                    mClient.Connect(nIPAddress, ClientBackupPortNumber)
                                End If
                                tOPCWCF = mClient
                            Case 3
                                'else use previous network, if exists.
                        End Select
                    Catch ex As Exception
                        tOPCWCF = Nothing
                        ExceptionThrown = True
                    End Try

                    ' This probe runs even when no client was created. A Nothing client makes both
                    ' probes throw, so it ends with tOPCWCF still Nothing and nothing cached.
                    Try
                        Dim mFailed As Boolean = False
                        Try
                            Dim nmem As New IO.MemoryStream

                            Dim nVer As Integer = 6
                            Serializer.Serialize(nmem, nVer)
                            Dim nbyte() As Byte = nmem.ToArray

                            Dim memStream As New IO.MemoryStream

                            Dim tPacket As New BrilaRel.OASPacket()
                            If RemoteSCADAHostingName <> "" Then
                                tPacket.Version = 2
                                tPacket.LDCMode = 1
                                tPacket.LDCHost = RemoteSCADAHostingName
                            Else
                                tPacket.Version = 1
                            End If
                            tPacket.CommandNumber = FENREVELCommands.GetVersion
                            tPacket.DataAsBytes = nbyte

                            Serializer.Serialize(memStream, tPacket)
                            Dim byteValues() As Byte = memStream.ToArray

                            Dim resp() As Byte = tOPCWCF.SecureBrilaRel(byteValues, ServiceUserName, EncryptedServicePassword, (RemoteSCADAHostingName <> ""))
                            Dim rVer As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(resp))
                            If rVer.OASVersion < 1 Then
                                mFailed = True
                            Else
                                Dim sNum As Integer = rVer.OASVersion
                            End If
                        Catch ex As Exception
                            mFailed = True
                        End Try
                        If mFailed Then
                            'Try a legacy check:
                            Try
                                Dim resp As Integer
                                If RemoteSCADAHostingName <> "" Then
                                    resp = ClassByteConvert.FromByte(tOPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, RemoteSCADAHostingName, "", "GetVersion", New Object() {ServerFunctions.GetVersion}})))(0)
                                Else
                                    resp = ClassByteConvert.FromByte(tOPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "GetVersion", New Object() {ServerFunctions.GetVersion}})))(0)
                                End If
                            Catch ex As Exception
                                ' Same main-to-backup fallback as in the refresh path: only
                                ' network 1 can switch here, to a new client on
                                ' ClientBackupPortNumber.
                                If currPreferredNetwork = 1 Then
                                    'Check with Primary to see which network to utilize.
                                    Dim tIdent As String = Guid.NewGuid.ToString
                                    Dim PreferredUsed As Boolean = False

                                    Dim defaultPort As Integer = ClientTCPPortNumber
                                    Dim MinPort As Integer = 58724

                                    Dim nIPAddress As String = NetworkNode
                                    Dim PortIndex As Integer = NetworkNode.LastIndexOf(":")
                                    If PortIndex > -1 Then
                                        Dim portStr As String = NetworkNode.Remove(0, PortIndex + 1)
                                        nIPAddress = NetworkNode.Remove(PortIndex)
                                        Try
                                            MinPort = Convert.ToInt32(portStr)
                                        Catch ex2 As Exception
                                        End Try
                                    End If
                                    currPreferredNetwork = CheckPreferredNetwork(nIPAddress, ClientBackupPortNumber, MinPort, tIdent, True, PreferredUsed)

                                    If currPreferredNetwork = 2 Then
                                        'Force backup
                                        Dim aClient As New OASTCPClient
                                        aClient.Connect(nIPAddress, ClientBackupPortNumber)
                                        tOPCWCF = aClient


                                        Dim nmem1 As New IO.MemoryStream

                                        Dim nVer1 As Integer = 6
                                        Serializer.Serialize(nmem1, nVer1)
                                        Dim nbyte1() As Byte = nmem1.ToArray

                                        Dim memStream1 As New IO.MemoryStream

                                        Dim tPacket1 As New BrilaRel.OASPacket()
                                        If RemoteSCADAHostingName <> "" Then
                                            tPacket1.Version = 2
                                            tPacket1.LDCMode = 1
                                            tPacket1.LDCHost = RemoteSCADAHostingName
                                        Else
                                            tPacket1.Version = 1
                                        End If
                                        tPacket1.CommandNumber = FENREVELCommands.GetVersion
                                        tPacket1.DataAsBytes = nbyte1

                                        Serializer.Serialize(memStream1, tPacket1)
                                        Dim byteValues1() As Byte = memStream1.ToArray

                                        Dim resp1() As Byte = tOPCWCF.SecureBrilaRel(byteValues1, ServiceUserName, EncryptedServicePassword, (RemoteSCADAHostingName <> ""))
                                        Dim rVer1 As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(resp1))
                                        If rVer1.OASVersion < 1 Then
                                            mFailed = True
                                        Else
                                            Dim sNum1 As Integer = rVer1.OASVersion
                                        End If
                                    End If
                                End If
                            End Try
                        End If
                    Catch ex As Exception
                        'Can't connect
                        ExceptionThrown = True
                    End Try

                    'Add node:
                    If tOPCWCF IsNot Nothing And ExceptionThrown = False Then
                        ' Add cannot collide, because ContainsKey was False for this key under the
                        ' same lock. A node that failed is not cached, so the next call will try
                        ' to find it again.
                        colOPCWCF.Add(NetworkNode, tOPCWCF)
                    End If
                Catch ex As Exception
                    'Can't find node, just abort.
                    ExceptionThrown = True
                End Try
            End If
        End SyncLock
        ' A failed call returns Nothing even though tOPCWCF may still hold a client. A successful
        ' call can also return Nothing, for example a new node where CheckPreferredNetwork
        ' returned 3.
        If ExceptionThrown Then
            GetWCFZalreZo = Nothing
        Else
            GetWCFZalreZo = tOPCWCF
        End If
    End Function
    ''' <summary>
    ''' Runs a classic object-array message locally, without any network client. It returns Nothing
    ''' for a null array, for any message whose first element is 2 or more, and for any exception.
    ''' </summary>
    Friend Shared Function SecureLocalOPCSystems(objectArray() As Object) As Object()
        Dim aCode As String
        Dim nIndex As Integer = 0
        Dim mS As Integer = 0
        Dim aKey As String = ""
        If objectArray Is Nothing Then
            Return Nothing
        End If
        Try
            ' Element 0 is the message version. Version 1 uses {1, code, args...}, so the code
            ' sits at index 1. The version 2 layout {2, 1, host, "", code, ...} targets a remote
            ' host and is refused here.
            If CInt(objectArray(0)) >= 2 Then
                'not supported.
                Return Nothing
            End If
            aCode = objectArray(1 + nIndex)
            ' With nIndex 0, aCode comes from objectArray(1), and the whole array is passed on so
            ' the handler can read the arguments after it. The fixed flags and empty strings
            ' select the local call path.
            Return localSecureWCFOPCSystems(nIndex, aCode, objectArray, mS, aKey, False, Nothing, False, False, "", "", "", True)
        Catch ex As Exception
            If m_LogErrors Then LogError("SecureLocalOPCSystems: Invalid message received: Exception: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends an already serialized classic byte message to NetworkNode, optionally forwarded to
    ''' RemoteSCADAHost, and returns the reply bytes. It returns Nothing when the input is null, the
    ''' node cannot be reached, or the call throws, and in those cases it logs if m_LogErrors is
    ''' set.
    ''' </summary>
    Friend Shared Function SecureDirectWCFOPCSystems(NetworkNode As String, RemoteSCADAHost As String, byteArray() As Byte) As Byte()
        Dim nIndex As Integer = 0
        Dim aCode As Byte
        If byteArray Is Nothing Then
            Return Nothing
        End If
        Try

            ' Passing False reuses the cached client. GetWCFZalreZo still probes it and reconnects
            ' if the probe fails.
            Dim cOPCWCF As BrilaRel.IOPCWCF = GetWCFZalreZo(NetworkNode, RemoteSCADAHost, False)
            If cOPCWCF IsNot Nothing Then
                Try
                    ' Protobuf clients get the bytes wrapped in Classic_Wrapped version 1 inside a
                    ' FENREVELPacket. Other clients get the raw bytes.
                    If cOPCWCF.UseProtobuf Then
                        Dim mWrap As New BrilaRel.Classic_Wrapped
                        mWrap.Version = 1
                        mWrap.DataBytes = byteArray
                        Dim stream7 As New IO.MemoryStream()
                        Serializer.Serialize(Of BrilaRel.Classic_Wrapped)(stream7, mWrap)
                        Dim bytes7() As Byte = stream7.ToArray()

                        Dim stream2 As New IO.MemoryStream()
                        Dim packet As New BrilaRel.OASPacket()
                        If RemoteSCADAHost <> "" Then
                            packet.Version = 2
                            packet.LDCMode = 1
                            packet.LDCHost = RemoteSCADAHost
                        Else
                            packet.Version = 1
                        End If
                        ' Only a direct connection to a server reporting version 311 or higher
                        ' gets ClassicWrap, with the payload packed using a key computed from the
                        ' service credentials and the client's BaseInstanceID. A server at 310, or
                        ' any remote-host call, gets DirectClassic with the unpacked payload.
                        If cOPCWCF.OASVersion >= 311 AndAlso RemoteSCADAHost = "" Then
                            packet.CommandNumber = FENREVELCommands.ClassicWrap
                            bytes7 = BrilaRel.ABFunctions.ConfigPack(BrilaRel.ABFunctions.ComputeABAsString(ServiceUserName, EncryptedServicePassword), cOPCWCF.BaseInstanceID, bytes7)
                        Else
                            packet.CommandNumber = FENREVELCommands.DirectClassic
                        End If
                        packet.DataAsBytes = bytes7
                        Serializer.Serialize(stream2, packet)
                        Dim bytesv2() As Byte = stream2.ToArray

                        ' The reply is unpacked under exactly the same condition as the request
                        ' was packed. Both checks must change together, or the reply cannot be
                        ' read.
                        Dim wrappedReturn() As Byte = cOPCWCF.SecureBrilaRel(bytesv2, ServiceUserName, EncryptedServicePassword, (RemoteSCADAHost <> ""))
                        If cOPCWCF.OASVersion >= 311 AndAlso RemoteSCADAHost = "" Then
                            wrappedReturn = BrilaRel.ABFunctions.ConfigUnPack(BrilaRel.ABFunctions.ComputeABAsString(ServiceUserName, EncryptedServicePassword), cOPCWCF.BaseInstanceID, wrappedReturn)
                        End If
                        Return wrappedReturn
                    Else
                        'Else use WCF Direct
                        Return cOPCWCF.SecureOPCSystems(byteArray)
                    End If
                Catch ex As Exception
                    ' Any exception inside the call, including a packing or unpacking error,
                    ' returns Nothing. The cached client stays in the cache, and the next lookup
                    ' probes it again.
                    If m_LogErrors Then LogError("SecureDirectWCFOPCSystems: Had to abort a remote service call.  Network Node: " & NetworkNode & " call failed.")
                    Return Nothing
                End Try
            Else
                If m_LogErrors Then LogError("SecureDirectWCFOPCSystems: Had to abort a remote service.  Network Node: " & NetworkNode & " was not reachable.")
                Return Nothing
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("SecureDirectWCFOPCSystems: Invalid message received: Exception: " & ex.Message)
            Return Nothing
        End Try
    End Function
End Class
