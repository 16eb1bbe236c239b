' Runs the engine's binary TCP listeners, both the plaintext primary and backup pair and the
' TLS-wrapped secure pair, and chooses which pair may run from stored flags plus
' environment-variable overrides. It also writes port numbers to files, returns network node lists
' after a user check, and runs a timer-driven queue of socket reachability probes. For a probe,
' CheckNetworkConnection registers an event for a GUID, queues the node and port through
' AddSocketNodeToCheck and waits. ProcessSocketCheck, fired by a 100 ms timer, takes the
' lowest-priority queued entry, resolves and connects, stores the Boolean outcome for each waiting
' GUID and signals the events. CheckForSocketResult then turns that outcome into 1, -1 or 0.
Imports System.IO
Imports BrilaRel
Imports System.Collections.Concurrent
Imports BrateRa
Imports ToolboxVB

Partial Class OASNetwork

    ''' <summary>
    ''' These port numbers are shared and writable, so each Start method uses whatever value is
    ''' current when it runs; WriteTCPPortNumberToFile persists TCPPortNumber.
    ''' </summary>
    Friend Shared TCPPortNumber As Integer = 58727 'default primary port
    Friend Shared BackupPortNumber As Integer = 58737 'default backup port that a client can use if the primary port is blocked
    Friend Shared SecureTCPPortNumber As Integer = 58732 'default secure binary port
    Friend Shared SecureBackupPortNumber As Integer = 58733
    Friend Shared SecureBinaryEnabled As Boolean = False 'true when the TLS-wrapped binary listener is enabled, see ReadSecureBinaryConfig
    Friend Shared SecureBinaryMTLS As Boolean = False 'when true the secure binary listener also requires client certificates (mTLS)
    'when set AND the secure binary listener is enabled, the plaintext primary/backup ports are not started
    Friend Shared RequireSecureBinary As Boolean = False
    ''' <summary>
    ''' PlaintextMcpDisabled reads this flag together with RequireSecureMCP; unlike the binary
    ''' flags, no environment override is applied to it in this class.
    ''' </summary>
    Friend Shared SecureMcpEnabled As Boolean = False
    'when set AND the secure MCP listener is enabled, the plaintext MCP listener is disabled
    Friend Shared RequireSecureMCP As Boolean = False
    Friend Shared RequireSecureREST As Boolean = False
    ''' <summary>
    ''' StartTCP replaces this with a new server instance on every call, and StopTCP only stops it
    ''' without clearing the reference.
    ''' </summary>
    Private Shared tcpServer As OASTCP.OASTCPServer
    Private Shared backupServer As OASTCP.OASTCPServer
    Private Shared secureServer As OASTCP.OASTCPServer 'TLS-wrapped binary listener (Nothing when disabled)
    ''' <summary>
    ''' StopSecureTCP clears this together with secureServer, but SecureBinaryRunning and
    ''' RestartSecureTCP look only at secureServer.
    ''' </summary>
    Private Shared secureBackupServer As OASTCP.OASTCPServer
    ''' <summary>
    ''' This starts as an empty array (upper bound -1), so the host-list functions return only their
    ''' status entry until it is filled.
    ''' </summary>
    Friend Shared BrowseNetworkNodes(-1) As String

    ''' <summary>
    ''' Re-entry guard for ProcessSocketCheck: the timer fires every 100 ms while one probe can
    ''' block on DNS plus up to 5 s of connect, so ticks that arrive while it is set exit
    ''' immediately.
    ''' </summary>
    Private Shared m_InProcessSocketCheck As Boolean
    Private Shared TestLargePacket() As Object
    ''' <summary>
    ''' The timer first fires 100 ms after the type is initialized and then every 100 ms, taking at
    ''' most one queued probe per run.
    ''' </summary>
    Private Shared ProcessSocketCheckTimer As New Threading.Timer(AddressOf ProcessSocketCheck, Nothing, 100, 100)
    ''' <summary>
    ''' Pending probes are keyed by "node|port", and each value is a ClassSocketNode carrying its
    ''' priority and the GUIDs waiting on it; every access is inside a SyncLock on this dictionary.
    ''' </summary>
    Private Shared m_SocketNodesToCheck As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds the probe outcome per GUID as a Boolean; CheckForSocketResult removes an entry the
    ''' first time it reads it.
    ''' </summary>
    Private Shared m_SocketNodesResults As New Dictionary(Of String, Object)
    'GUIDs whose waiter stopped waiting before the probe finished; guarded by the m_SocketNodesResults lock
    Private Shared m_SocketNodesAbandoned As New HashSet(Of String)
    ''' <summary>
    ''' Holds one event per GUID that is waiting in CheckNetworkConnection; ProcessSocketCheck sets
    ''' it after storing the result, and the waiter removes it once it has stopped waiting.
    ''' </summary>
    Private Shared m_SocketNodesMREs As New Dictionary(Of String, System.Threading.ManualResetEventSlim)
    Private Shared m_RemoteSCADAMREs As New Dictionary(Of String, System.Threading.ManualResetEventSlim)
    Friend Shared m_ChartInstanceMREs As New Dictionary(Of String, System.Threading.ManualResetEventSlim)
    Friend Shared m_AlarmInstanceMREs As New Dictionary(Of String, System.Threading.ManualResetEventSlim)
    Private Shared m_DoNotAllowRemoteSCADAToItself As Boolean = False


    ''' <summary>
    ''' Concurrent queues let producers enqueue without locking; each is paired with a timer below
    ''' that calls its Process method every 30 ms.
    ''' </summary>
    Private Shared m_ValuesFromOASFramework45 As New ConcurrentQueue(Of Object)
    Private Shared m_ValuesFromLocalOPCSystemsDatabase As New ConcurrentQueue(Of Object)
    Private Shared ProcessValuesFromOASFramework45Timer As New System.Threading.Timer(AddressOf ProcessValuesFromOASFramework45, Nothing, 30, 30)
    Private Shared m_InProcessValuesFromOASFramework45 As Boolean = False
    Private Shared ProcessValuesFromLocalOPCSystemsDatabaseTimer As New System.Threading.Timer(AddressOf ProcessValuesFromLocalOPCSystemsDatabase, Nothing, 30, 30)
    Private Shared m_InProcessValuesFromLocalOPCSystemsDatabase As Boolean = False

    Friend Shared m_SystemErrorClassicTCPComm As Boolean = False 'old 1.4 comm internal error
    Friend Shared m_SystemErrorClassicTCPCommDisabled As Boolean = False
    Friend Shared m_SystemErrorClassicTCPResetCount As Integer = 0

    ''' <summary>
    ''' StartTCP reads this flag and its message right after StartListening returns to choose
    ''' between the failure and the listening console lines.
    ''' </summary>
    Friend Shared SystemErrorPrimaryServerStart As Boolean = False
    Friend Shared SystemErrorPrimaryServerStartMsg As String = ""
    Friend Shared SystemErrorBackupServerStart As Boolean = False
    Friend Shared SystemErrorBackupServerStartMsg As String = ""
    Private Shared m_SystemErrorService45Comm1 As Boolean
    Friend Shared m_IncrementalRefreshClientTagDataHashtable As New Dictionary(Of String, Object)

    Friend Shared NeedTCPRestart As Boolean = False
    Friend Shared NeedBackupRestart As Boolean = False
    Friend Shared NeedRESTWebRestart As Boolean = False

    'True when the plaintext binary listeners (primary/backup) must not run - the secure binary
    '  transport is enabled AND required
    Friend Shared Function PlaintextBinaryDisabled() As Boolean
        ' This uses the effective enabled flag, including the OAS_SECURE_BINARY override, rather
        ' than SecureBinaryEnabled itself; mtls is fetched only because the call fills both out
        ' parameters. Example: RequireSecureBinary True, SecureBinaryEnabled False and
        ' OAS_SECURE_BINARY=1 give True, so both plaintext ports stay down.
        Dim enabled As Boolean
        Dim mtls As Boolean
        ReadSecureBinaryConfig(enabled, mtls)
        Return RequireSecureBinary AndAlso enabled
    End Function

    'True when the plaintext MCP listener must not run (secure MCP enabled AND required)
    Friend Shared Function PlaintextMcpDisabled() As Boolean
        ' Only the stored flags are consulted here; no environment variable is read.
        Return RequireSecureMCP AndAlso SecureMcpEnabled
    End Function

    'stop the plaintext binary listeners when secure binary is required, otherwise (re)start them
    Friend Shared Sub ApplyPlaintextBinaryState()
        ' The condition is re-evaluated on each call, so this follows later changes to
        ' RequireSecureBinary or the OAS_SECURE_BINARY variable.
        If PlaintextBinaryDisabled() Then
            StopTCP()
            StopBackup()
        Else
            StartTCP()
            StartBackup()
        End If
    End Sub

    Friend Shared Sub StartTCP()
        'the plaintext primary listener is not started when secure binary is enabled AND required
        If PlaintextBinaryDisabled() Then
            Console.WriteLine(OEMSettings.OEM_Engine_Service & " plaintext primary port " & TCPPortNumber.ToString & " not started - secure-only binary is required")
            Return
        End If

        ' The second StartListening argument is False here and True in StartBackup; that argument
        ' is the only difference between the primary and backup start calls.
        Try
            tcpServer = New OASTCP.OASTCPServer
            tcpServer.StartListening(TCPPortNumber, False)
            ' The outcome comes from the shared error flag and message after the call returns, not
            ' from a return value; an exception skips the console output and goes to the error log
            ' instead.
            If SystemErrorPrimaryServerStart = True Then
                Console.WriteLine("*** " & OEMSettings.OEM_Engine_Service & " failed to start primary port " & TCPPortNumber.ToString)
                Console.WriteLine(" " & SystemErrorPrimaryServerStartMsg)
            Else
                Console.WriteLine(OEMSettings.OEM_Engine_Service & " listening on primary port " & TCPPortNumber.ToString)
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("TCP service was not able to start. Exception: " & ex.Message)
        End Try
    End Sub

    Friend Shared Sub StartBackup()
        'the plaintext backup listener is not started when secure binary is enabled AND required
        If PlaintextBinaryDisabled() Then
            Console.WriteLine(OEMSettings.OEM_Engine_Service & " plaintext backup port " & BackupPortNumber.ToString & " not started - secure-only binary is required")
            Return
        End If

        Try
            backupServer = New OASTCP.OASTCPServer
            ' The backup listener is started with True, matching the backup flag that the secure
            ' backup listener also uses.
            backupServer.StartListening(BackupPortNumber, True)
            If SystemErrorBackupServerStart = True Then
                Console.WriteLine("*** " & OEMSettings.OEM_Engine_Service & " failed to start backup port " & BackupPortNumber.ToString)
                Console.WriteLine(" " & SystemErrorBackupServerStartMsg)
            Else
                Console.WriteLine(OEMSettings.OEM_Engine_Service & " listening on backup port " & BackupPortNumber.ToString)
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Backkup service was not able to start. Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Start the TLS-wrapped secure binary listeners on the secure primary and backup ports.
    ''' Nothing is started unless ReadSecureBinaryConfig reports the transport as enabled.
    ''' The server certificate is the node's server certificate.
    ''' </summary>
    Friend Shared Sub StartSecureTCP()
        Try
            Dim secureEnabled As Boolean
            Dim secureMtls As Boolean
            ReadSecureBinaryConfig(secureEnabled, secureMtls)
            ' Only the mTLS flag is written back, and this happens even when the transport turns
            ' out disabled. SecureBinaryEnabled keeps its stored value; PlaintextBinaryDisabled
            ' reads the OAS_SECURE_BINARY override itself.
            SecureBinaryMTLS = secureMtls
            If secureEnabled = False Then
                Return 'secure binary transport is not enabled
            End If

            'without a server certificate the secure port cannot serve a handshake
            Dim serverCert As System.Security.Cryptography.X509Certificates.X509Certificate2 = CalraRen.RESTAPI.GetNodeServerCert
            If serverCert Is Nothing Then
                Console.WriteLine(OEMSettings.OEM_Engine_Service & " secure binary port not started - no certificate available")
                Return
            End If

            secureServer = New OASTCP.OASTCPServer
            ' The primary and backup secure listeners share one certificate and one mTLS setting,
            ' so a client certificate accepted on one port is accepted on the other.
            secureServer.StartSecureListening(SecureTCPPortNumber, False, serverCert, secureMtls)
            Console.WriteLine(OEMSettings.OEM_Engine_Service & " listening on SECURE primary port " & SecureTCPPortNumber.ToString & If(secureMtls, " (mTLS)", ""))

            ' If the primary secure start throws, the catch skips this block, so
            ' secureBackupServer stays unset while secureServer may already hold the new instance.
            secureBackupServer = New OASTCP.OASTCPServer
            secureBackupServer.StartSecureListening(SecureBackupPortNumber, True, serverCert, secureMtls)
            Console.WriteLine(OEMSettings.OEM_Engine_Service & " listening on SECURE backup port " & SecureBackupPortNumber.ToString & If(secureMtls, " (mTLS)", ""))
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Secure TCP service was not able to start. Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Stop the secure binary listener ports.</summary>
    Friend Shared Sub StopSecureTCP()
        ' Each StopListening call has its own empty Try, so a failure on the primary does not
        ' prevent stopping the backup; both references are cleared either way, and
        ' SecureBinaryRunning checks exactly that.
        Try
            If secureServer IsNot Nothing Then secureServer.StopListening()
        Catch
        End Try
        Try
            If secureBackupServer IsNot Nothing Then secureBackupServer.StopListening()
        Catch
        End Try
        secureServer = Nothing
        secureBackupServer = Nothing
    End Sub

    ''' <summary>
    ''' Restart the secure binary listener: stops it, then starts it again via StartSecureTCP,
    ''' which re-reads the secure binary configuration.
    ''' </summary>
    ''' <returns>True when the secure listener is running again.</returns>
    Friend Shared Function RestartSecureTCP() As Boolean
        ' This returns False when the transport is disabled, no certificate exists, or an
        ' exception came before secureServer was assigned; an exception thrown by
        ' StartSecureListening after the assignment still leaves it non-Nothing.
        StopSecureTCP()
        StartSecureTCP()
        Return secureServer IsNot Nothing
    End Function

    ''' <summary>
    ''' This only reports that a secure server object exists, not that its port is actually bound.
    ''' </summary>
    Friend Shared Function SecureBinaryRunning() As Boolean
        Return secureServer IsNot Nothing
    End Function

    ''' <summary>
    ''' Resolve the effective secure-binary settings on this node: both flags start from the stored values
    ''' and can be overridden by the OAS_SECURE_BINARY and OAS_SECURE_BINARY_MTLS environment variables
    ''' ("0" or "false" turns a flag off, any other non-empty value turns it on).
    ''' </summary>
    Friend Shared Sub ReadSecureBinaryConfig(ByRef enabled As Boolean, ByRef mtls As Boolean)
        ' The flags start from the stored values. Example: OAS_SECURE_BINARY set to "FALSE" or "0"
        ' gives False (the word is compared case-insensitively, "0" exactly), while "1", "yes" or
        ' " 0" gives True; an unset or empty variable keeps SecureBinaryEnabled.
        enabled = SecureBinaryEnabled
        mtls = SecureBinaryMTLS
        Dim env As String = Environment.GetEnvironmentVariable("OAS_SECURE_BINARY")
        Dim envMtls As String = Environment.GetEnvironmentVariable("OAS_SECURE_BINARY_MTLS")
        If Not String.IsNullOrEmpty(env) Then enabled = (env <> "0" AndAlso Not String.Equals(env, "false", StringComparison.OrdinalIgnoreCase))
        If Not String.IsNullOrEmpty(envMtls) Then mtls = (envMtls <> "0" AndAlso Not String.Equals(envMtls, "false", StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>
    ''' Self-test of the secure binary listener: connect to this node's own secure binary port presenting
    ''' the node's certificate, issue a version request, and report success or the failure message.
    ''' </summary>
    Friend Shared Function SecureBinarySelfTest() As String
        Return SecureBinarySelfTest(True)
    End Function

    ''' <summary>
    ''' presentClientCert: when true this node presents its own certificate as the client certificate;
    ''' when false no client certificate is presented and only the server is authenticated.
    ''' </summary>
    ''' <returns>"OK - ..." on success, "FAIL ..." with the reason otherwise.</returns>
    Friend Shared Function SecureBinarySelfTest(ByVal presentClientCert As Boolean) As String
        Dim result As String
        Dim oclient As New BrilaRel.OASTCP.OASTCPClient
        ' The tag reflects SecureBinaryMTLS as last written by StartSecureTCP, not a fresh read of
        ' the environment variables.
        Dim tag As String = If(SecureBinaryMTLS, " [server requires mTLS]", " [server-auth only]") & ", clientCert=" & presentClientCert.ToString
        Try
            If presentClientCert = True Then
                ' The node's server certificate is reused as the client certificate and passed to
                ' Connect as it is returned.
                Dim localCert As System.Security.Cryptography.X509Certificates.X509Certificate2 = CalraRen.RESTAPI.GetNodeServerCert
                oclient.Connect("localhost", SecureTCPPortNumber, True, localCert)
            Else
                'no client certificate, only the server is validated
                oclient.Connect("localhost", SecureTCPPortNumber, True)
            End If

            ' protobuf-serialize the argument
            Dim argStream As New MemoryStream
            ' The request body is this serialized integer wrapped in an OASPacket, and the reply
            ' is deserialized as Response_GetVersion_6.
            ProtoBuf.Serializer.Serialize(argStream, 6)

            ' package into an OASPacket with command number 300
            Dim requestPacket As New BrilaRel.OASPacket
            requestPacket.Version = 1
            requestPacket.CommandNumber = 300
            requestPacket.DataAsBytes = argStream.ToArray()

            ' protobuf-serialize the packet, send it and capture the serialized reply
            Dim requestStream As New MemoryStream
            ProtoBuf.Serializer.Serialize(requestStream, requestPacket)
            ' The request carries the service account's user name and encrypted password.
            Dim replyBytes() As Byte = oclient.SecureBrilaRel(requestStream.ToArray(), ModuleCommon.ServiceUserName, ModuleCommon.EncryptedServicePassword, False)

            ' deserialize the version response
            If replyBytes Is Nothing OrElse replyBytes.Length = 0 Then
                result = "FAIL: empty response over secure binary port " & SecureTCPPortNumber.ToString
            Else
                Dim ret As BrilaRel.Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New MemoryStream(replyBytes))
                result = "OK - secure binary RPC to port " & SecureTCPPortNumber.ToString & " succeeded (TLS + node trust" & tag & "); server OAS version " & ret.OASVersion.ToString
            End If
        Catch ex As Exception
            ' Connect, serialization and deserialization failures all land here; Trim drops the
            ' leading space, giving for example "FAIL ([server requires mTLS], clientCert=True):
            ' ...".
            result = "FAIL (" & tag.Trim & "): " & ex.Message
        Finally
            ' Close has its own Try so that a failure while closing cannot replace the computed
            ' result with an exception.
            Try
                oclient.Close()
            Catch
            End Try
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The stop is recorded through LogError, so it appears only when error logging is enabled;
    ''' tcpServer keeps its reference afterwards.
    ''' </summary>
    Friend Shared Sub StopTCP()
        If tcpServer IsNot Nothing Then
            tcpServer.StopListening()
            If OASLogs.m_LogErrors Then OASLogs.LogError("TCP service was stopped.")
        End If
    End Sub

    Friend Shared Sub StopBackup()
        If backupServer IsNot Nothing Then
            backupServer.StopListening()
            If OASLogs.m_LogErrors Then OASLogs.LogError("Backup service was stopped.")
        End If
    End Sub

    ''' <summary>
    ''' The resulting file is named TCPPortNumber.txt and holds the port on a single line.
    ''' </summary>
    Friend Shared Sub WriteTCPPortNumberToFile()
        WritePortNumberToFile(TCPPortNumber, "TCP")
    End Sub

    ''' <summary>
    ''' On Windows, the first write goes to baseDir and a second copy goes to configFilesDir only if
    ''' that directory exists or could be created. On other systems only configFilesDir is written,
    ''' because writePortToSecondLocation stays False.
    ''' </summary>
    Private Shared Sub WritePortNumberToFile(ByVal port As Integer, ByVal prefix As String)
        Try
            Dim writePortToSecondLocation As Boolean = False
            If OASSystem.WinOS Then
                If Directory.Exists(OASSystem.configFilesDir) = False Then
                    Try
                        Directory.CreateDirectory(OASSystem.configFilesDir)
                        If Directory.Exists(OASSystem.configFilesDir) = True Then
                            writePortToSecondLocation = True
                        End If
                    Catch
                    End Try
                Else
                    writePortToSecondLocation = True
                End If
            Else
                If Directory.Exists(OASSystem.configFilesDir) = False Then
                    Try
                        Directory.CreateDirectory(OASSystem.configFilesDir)
                    Catch
                    End Try
                End If
            End If
            Dim tcpPortStreamWriter As StreamWriter = Nothing
            ' Pass 0 writes the primary location and pass 1 the config directory. A write failure
            ' is swallowed within its pass, so a failed first write does not stop the second.
            For x = 0 To 1
                Try
                    If x = 0 Then
                        If OASSystem.WinOS Then
                            ' Append is False, so an existing file is overwritten rather than
                            ' extended.
                            tcpPortStreamWriter = New StreamWriter(OASSystem.baseDir & prefix & "PortNumber.txt", False)
                        Else
                            tcpPortStreamWriter = New StreamWriter(OASSystem.configFilesDir & IO.Path.DirectorySeparatorChar & prefix & "PortNumber.txt", False)
                        End If
                    Else
                        tcpPortStreamWriter = New StreamWriter(OASSystem.configFilesDir & IO.Path.DirectorySeparatorChar & prefix & "PortNumber.txt", False)
                    End If
                    tcpPortStreamWriter.WriteLine(port.ToString)
                    tcpPortStreamWriter.Close()
                Catch ex As Exception
                    Try
                        If tcpPortStreamWriter IsNot Nothing Then tcpPortStreamWriter.Close()
                    Catch
                    End Try
                End Try
                If writePortToSecondLocation = False Then Exit For
            Next
        Catch e As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: Write" & prefix & "PortNumberToFile: Exception: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Invalid credentials give an empty array, which looks the same as an empty node list; valid
    ''' credentials return the shared BrowseNetworkNodes array reference itself.
    ''' </summary>
    Private Shared Function ReturnHosts(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String) As String()
        Try
            Dim Msg As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetNetworkNodeNames", Msg, False) = False Then
                Return {}
            End If
            Return BrowseNetworkNodes
        Catch e As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ReturnHosts: Main Exception: " & e.Message)
        End Try
        Return {}
    End Function

    Friend Shared Function SecureReturnHosts(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String) As String()
        ' The status goes in element 0 and the nodes follow from index 1. ReDim to an upper bound
        ' equal to the node count gives that extra slot; for example, two nodes give {"Success",
        ' n0, n1}.
        Dim array(1) As String
        Try
            Dim Msg As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetNetworkNodeNames", Msg, False) = False Then
                array(0) = "Error"
                array(1) = "Invalid Security Access for Obtaining Network Node Names" & vbCrLf & vbCrLf & Msg
                Return array
            End If

            ReDim array(BrowseNetworkNodes.GetLength(0))
            array(0) = "Success"
            For x As Integer = 0 To BrowseNetworkNodes.GetLength(0) - 1
                array(x + 1) = BrowseNetworkNodes(x)
            Next
            Return array
        Catch e As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureReturnHosts: Main Exception: " & e.Message)
        End Try
        array(0) = "Error"
        array(1) = "Cannot access List of Network Nodes"
        Return array
    End Function

    Friend Shared Function SecureGetListOfNetworkNodes(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String) As String()
        ' Credentials are checked here and again inside ReturnHosts; on success the result has the
        ' same "Success"-first shape as SecureReturnHosts.
        Dim array(1) As String

        Try
            Dim Msg As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetNetworkNodeNames", Msg, False) = False Then
                array(0) = "Error"
                array(1) = "Invalid Security Access for Obtaining Network Node Names" & vbCrLf & vbCrLf & Msg
                Return array
            End If

            Return localGetListOfNetworkNodes(SecUserName, SecPasswordEncrypted)

        Catch e As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetListOfNetworkNodes: Main Exception: " & e.Message)
            array(0) = "Error"
            array(1) = "Error Obtaining Network Node Names"
            Return array
        End Try
    End Function

    ''' <summary>
    ''' Because VB array sizes are upper bounds, arr2 is one slot longer than arr; CopyTo at offset
    ''' 1 leaves slot 0 for the status, and an empty host list gives {"Success"}.
    ''' </summary>
    Private Shared Function localGetListOfNetworkNodes(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String) As String()
        Dim arr() As String = ReturnHosts(SecUserName, SecPasswordEncrypted)
        Dim arr2(arr.GetLength(0)) As String
        arr.CopyTo(arr2, 1)
        arr2(0) = "Success"
        Return arr2
    End Function

    'performs a socket check to see if it can connect
    Private Shared Function CheckNetworkConnection(ByVal NetworkNode As String, ByVal port As Integer, ByVal guid As String) As Integer
        ' Returns 1 when the connect succeeded, -1 when it failed, and 0 when no result arrived in
        ' time. The event is registered before the node is queued so that ProcessSocketCheck can
        ' find it when it signals.
        Dim guidMREs As New Threading.ManualResetEventSlim(False)
        SyncLock m_SocketNodesMREs
            m_SocketNodesMREs(guid) = guidMREs
        End SyncLock
        AddSocketNodeToCheck(NetworkNode, port, guid, True)
        ' Wait returns after 10 s even without a signal; the probe itself can use DNS time plus up
        ' to 5 s of connect, after any queued probes ahead of it.
        guidMREs.Wait(10000)
        Dim Result As Integer
        ' Reading the result and marking the GUID abandoned happen under the same lock
        ' ProcessSocketCheck holds while storing results, so a late result is dropped instead of
        ' staying in m_SocketNodesResults. CheckForSocketResult re-enters this lock, which
        ' SyncLock allows on the same thread.
        SyncLock m_SocketNodesResults
            Result = CheckForSocketResult(guid)
            If Result = 0 Then m_SocketNodesAbandoned.Add(guid)
        End SyncLock
        SyncLock m_SocketNodesMREs
            m_SocketNodesMREs.Remove(guid)
        End SyncLock
        Return Result
    End Function

    ''' <summary>
    ''' Returns 1 when the primary port answers and 2 when the backup port answers; otherwise it
    ''' returns 0 with allFailed set. allFailed is only ever set to True, so the caller's initial
    ''' value stands on success. Example: with Auto, if the primary gives -1 and the backup gives 1,
    ''' the result is 2.
    ''' </summary>
    Friend Shared Function CheckPreferredNetwork(ByVal NetworkNode As String, ByVal localTCPPortNumber As Integer, ByVal localWCFPortNumber As Integer, ByVal guid As String,
        ByVal backuponly As Boolean, ByRef allFailed As Boolean) As Integer
        Dim tryWCF As Boolean = False  '4.0.1.6866
        Dim tryTCP As Boolean = (ModuleCommon.CommChannel = ModuleCommon.CommunicationsChannel.Auto Or ModuleCommon.CommChannel = ModuleCommon.CommunicationsChannel.ForceTCP)
        Dim Result As Integer = 0
        If tryTCP Or backuponly Then
            ' backuponly skips the primary probe by treating it as having failed with -1.
            If backuponly Then
                Result = -1
            Else
                Result = CheckNetworkConnection(NetworkNode, localTCPPortNumber, guid)
            End If
            If Result = -1 Then
                Result = CheckNetworkConnection(NetworkNode, ModuleCommon.ClientBackupPortNumber, guid)
                If Result = 1 Then
                    Return 2
                End If
                ' With ForceTCP a failed backup ends here; with Auto, or when a probe timed out
                ' with 0, control continues to the checks below, which also return 0 with
                ' allFailed set.
                If backuponly Or (Result = -1 AndAlso ModuleCommon.CommChannel = ModuleCommon.CommunicationsChannel.ForceTCP) Then
                    allFailed = True    ' 4.0.0.5662
                    Return 0
                End If
            ElseIf Result = 1 Then
                Return 1
            End If
        End If

        If tryWCF = False Then
            allFailed = True    ' 4.0.0.5662
            Return 0
        End If

        Result = CheckNetworkConnection(NetworkNode, localWCFPortNumber, guid)
        If Result = -1 Then
            allFailed = True    ' 4.0.0.5662
            Return 0
        End If
        Return 3
    End Function

    ''' <summary>
    ''' The result is consumed: the entry is removed when read, so a second call for the same GUID
    ''' returns 0.
    ''' </summary>
    Friend Shared Function CheckForSocketResult(ByVal GUID As String) As Integer
        SyncLock m_SocketNodesResults
            If m_SocketNodesResults.ContainsKey(GUID) Then
                Dim internalResult As Boolean = CBool(m_SocketNodesResults(GUID))
                m_SocketNodesResults.Remove(GUID)
                If internalResult Then Return 1 Else Return -1
            Else
                Return 0
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Keyed by node name and port, so concurrent checks of one node on one port share a single
    ''' probe. Each caller's GUID is added to the entry and all of them get the same result. A later
    ''' request for a queued node and port only adds its GUID and replaces the priority.
    ''' </summary>
    Friend Shared Sub AddSocketNodeToCheck(ByVal NodeName As String, ByVal PortNumber As Integer, ByVal GUID As String, ByVal ImmediateProcess As Boolean)
        ' An empty name is probed as localhost, and its key becomes "localhost|port", so it merges
        ' with explicit localhost requests.
        If NodeName = "" Then NodeName = "localhost"
        SyncLock m_SocketNodesToCheck
            Dim nextPriority As Integer
            Dim sn2 As ClassSocketNode
            ' Immediate requests get negative priorities, one above the highest negative priority
            ' queued, so they run before any normal entry and in arrival order among themselves.
            ' Example: with -100000 and -99999 queued, the new request gets -99998.
            If ImmediateProcess Then
                nextPriority = -100000
                If m_SocketNodesToCheck.Count > 0 Then
                    For Each sn2 In m_SocketNodesToCheck.Values
                        If sn2.Priority < 0 Then
                            ' Finding the same node and port stops the scan and reuses that
                            ' entry's priority, so joining an existing probe does not push it
                            ' back.
                            If sn2.NetworkNode = NodeName AndAlso sn2.PortNumber = PortNumber Then
                                nextPriority = sn2.Priority
                                Exit For
                            End If
                            If nextPriority <= sn2.Priority Then nextPriority = sn2.Priority + 1
                        End If
                    Next
                End If
                ' If the count climbs above zero it restarts at -100000, so immediate entries
                ' never take a positive priority.
                If nextPriority > 0 Then nextPriority = -100000
            Else
                ' Normal requests start at 100000 and take one above the highest priority queued.
                ' Example: with 100000 and -100000 queued, the new request gets 100001; a matching
                ' node and port takes that entry's priority instead.
                nextPriority = 100000
                If m_SocketNodesToCheck.Count > 0 Then
                    For Each sn2 In m_SocketNodesToCheck.Values
                        If sn2.NetworkNode = NodeName AndAlso sn2.PortNumber = PortNumber Then
                            nextPriority = sn2.Priority
                            Exit For
                        End If
                        If nextPriority <= sn2.Priority Then nextPriority = sn2.Priority + 1
                    Next
                End If
                ' Near Int32.MaxValue the counter falls back to 100000, so later additions of one
                ' stay in range.
                If nextPriority + 1 = Int32.MaxValue Then nextPriority = 100000
            End If
            Dim nodeKey As String = NodeName & "|" & PortNumber.ToString
            ' Merging means one connect attempt answers every GUID waiting on the same node and
            ' port.
            If m_SocketNodesToCheck.ContainsKey(nodeKey) Then
                sn2 = CType(m_SocketNodesToCheck(nodeKey), ClassSocketNode)
                sn2.GUIDs.Add(GUID)
                sn2.Priority = nextPriority
            Else
                m_SocketNodesToCheck.Add(nodeKey, New ClassSocketNode(NodeName, PortNumber, GUID, nextPriority))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each run removes the entry with the lowest priority while holding the lock, then does DNS
    ''' and connect outside it so new requests can queue in the meantime.
    ''' </summary>
    Private Shared Sub ProcessSocketCheck(ByVal state As Object)
        If m_InProcessSocketCheck Then Exit Sub
        m_InProcessSocketCheck = True
        OASProcess.ThreadCountProcessSocketCheck += 1
        Dim GotANodeToProcess As Boolean = False
        Dim sn As ClassSocketNode
        Dim NodeToProcess As String = Nothing
        Dim KeyToProcess As String = Nothing
        Dim portNumber As Integer = 58724

        Dim GUIDs() As String
        SyncLock m_SocketNodesToCheck
            If m_SocketNodesToCheck.Count > 0 Then
                GotANodeToProcess = True
                Dim nextPriority As Integer = Int32.MaxValue
                For Each kvp As KeyValuePair(Of String, Object) In m_SocketNodesToCheck
                    sn = CType(kvp.Value, ClassSocketNode)
                    ' Strict less-than keeps the first of equal priorities in enumeration order.
                    ' The GUIDs are copied under the lock because the entry is removed right
                    ' after, and later requests for the same node create a fresh entry.
                    If sn.Priority < nextPriority Then
                        nextPriority = sn.Priority
                        KeyToProcess = kvp.Key
                        NodeToProcess = sn.NetworkNode
                        portNumber = sn.PortNumber
                        ReDim GUIDs(sn.GUIDs.Count - 1)
                        sn.GUIDs.CopyTo(GUIDs, 0)
                    End If
                Next
                m_SocketNodesToCheck.Remove(KeyToProcess)
            End If
        End SyncLock
        If GotANodeToProcess Then
            Dim Result As Boolean = False
            Dim lookupSucceeded As Boolean = False
            Dim targetAddress As System.Net.IPAddress = Nothing
            Try
                ' Only the first IPv4 address is used; a lookup error, or a name with no IPv4
                ' address, leaves Result False with no connect attempt.
                Dim ipHostEntry As System.Net.IPAddress() = System.Net.Dns.GetHostAddresses(NodeToProcess)
                For Each ipAddress2 As System.Net.IPAddress In ipHostEntry
                    If ipAddress2.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        targetAddress = ipAddress2
                        lookupSucceeded = True
                        Exit For
                    End If
                Next

            Catch ex As Exception
            End Try
            If lookupSucceeded = True Then
                Dim socket2 As System.Net.Sockets.Socket = Nothing
                Try
                    socket2 = (New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp))
                    ' The connect waits at most 5 s, then Connected is checked, so a timeout and a
                    ' refusal both yield False.
                    Dim ar As IAsyncResult = socket2.BeginConnect(targetAddress, portNumber, Nothing, Nothing)
                    ar.AsyncWaitHandle.WaitOne(5000, True)
                    If socket2.Connected Then
                        socket2.Close()
                        Result = True
                    Else
                        socket2.Close()
                    End If
                Catch socketEx As System.Net.Sockets.SocketException
                    Try
                        If socket2 IsNot Nothing Then socket2.Close()
                    Catch
                    End Try
                End Try
            End If

            ' An abandoned GUID is removed from the set and its result is dropped, so each GUID
            ' ends with either a stored result or an abandonment mark, never both.
            SyncLock m_SocketNodesResults
                For Each GUID As String In GUIDs
                    If Not m_SocketNodesAbandoned.Remove(GUID) Then m_SocketNodesResults.Add(GUID, Result)
                Next
            End SyncLock

            ' Events are set only after all results are stored, so a woken waiter finds its
            ' result; a GUID whose waiter already removed its event is skipped.
            SyncLock m_SocketNodesMREs
                For Each GUID As String In GUIDs
                    Dim GUIDMres As Threading.ManualResetEventSlim = Nothing
                    If m_SocketNodesMREs.TryGetValue(GUID, GUIDMres) Then
                        GUIDMres.Set()
                    End If
                Next
            End SyncLock
        End If

        ' The flag is cleared only at the end, so the next 100 ms tick can take the next queued
        ' probe.
        m_InProcessSocketCheck = False
    End Sub

End Class
