Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
Public Class SecureCommsControllerCore

    '****************************************************************************
    'Returns the current secure-communications status across every OAS channel, so
    'the Configure Options -> Security panel can show cert management and lets the
    'user see at a glance what is still plaintext. Read-only; secure-port
    'enable/disable and certificate management are on the other endpoints (they
    'mutate state, so they live in their own transport-neutral methods).
    '****************************************************************************
    Public Shared Function Status(ByVal session As WebRESTSession) As IActionResult

        ' An empty user name is treated the same as no session.
        If session Is Nothing OrElse session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        Dim s As New SecureCommsStatus()
        ' ok is set before any probe and never cleared, so a failed cert read or audit still
        ' returns ok = True.
        s.ok = True

        s.restUseSsl = ModuleCommon.RESTWebUseSSL
        s.restPort = ModuleCommon.RESTWebPortNumber
        s.secureConfigPort = ModuleCommon.RESTWebConfigSecurePort

        'Where the node certificate comes from: a Windows store thumbprint, a
        'certificate file, or a self-signed certificate.
        If Not String.IsNullOrWhiteSpace(ModuleCommon.RESTWebCertWin) Then
            s.nodeCertSource = "thumbprint"
            s.nodeCertRef = ModuleCommon.RESTWebCertWin
        ElseIf Not String.IsNullOrWhiteSpace(ModuleCommon.RESTWebCertFile) Then
            s.nodeCertSource = "file"
            s.nodeCertRef = ModuleCommon.RESTWebCertFile
        Else
            s.nodeCertSource = "self-signed"
            s.nodeCertRef = ""
        End If
        ' Integer.MaxValue stays when there is no node cert or reading it throws, so a days-left
        ' threshold never flags it. nodeCertNotAfter is then left unset.
        s.nodeCertDaysToExpiry = Integer.MaxValue
        Try
            Dim nodeCert As Security.Cryptography.X509Certificates.X509Certificate2 = RESTAPI.GetNodeServerCert()
            If nodeCert IsNot Nothing Then
                s.nodeCertNotAfter = nodeCert.NotAfter.ToString("yyyy-MM-dd")
                ' Fix truncates toward zero. 2.9 days left gives 2, and a cert that expired 0.5
                ' days ago gives 0, not -1. Only a cert expired a full day or more goes negative.
                s.nodeCertDaysToExpiry = CInt(Fix((nodeCert.NotAfter - DateTime.Now).TotalDays))
            End If
        Catch
        End Try

        'mTLS for the binary channels - mTLS strengthens the SECURE channel, not a
        'separate one.
        Dim binEnabled As Boolean, mtlsEnabled As Boolean
        OASNetwork.ReadSecureBinaryConfig(binEnabled, mtlsEnabled)
        s.mtlsAvailable = True
        s.mtlsEnabled = mtlsEnabled

        '****************************************************************************
        'INTERFACE 1/4: REST API / UI Engine / WebSocket. The main REST port is
        'secure when RESTWebUseSSL is set or secure-only REST is on; the dedicated
        'secure config port is always HTTPS.
        '****************************************************************************
        Dim secureOnly As Boolean = (ModuleCommon.RESTWebUseSSL OrElse OASNetwork.RequireSecureREST)
        Dim secConnDistinct As New List(Of Integer)
        ' The secure config port is always counted. The main port joins it only when it is HTTPS
        ' itself.
        secConnDistinct.Add(ModuleCommon.RESTWebConfigSecurePort)
        If ModuleCommon.RESTWebUseSSL Then secConnDistinct.Add(ModuleCommon.RESTWebPortNumber)
        Dim secConnections As Integer = CountDistinctRemoteHosts(secConnDistinct.ToArray())
        ' Plaintext hosts are counted only when neither SSL nor secure-only REST is on. Otherwise
        ' the count is 0 without probing.
        Dim plainConnections As Integer = If(secureOnly, 0, CountDistinctRemoteHosts(New Integer(0) {ModuleCommon.RESTWebPortNumber}))
        s.interfaces.Add(New SecureCommsInterface() With {
            .key = "rest",
            .name = "REST API / UI Engine / WebSocket",
            .family = "HTTP (Kestrel)",
            .plaintextPort = ModuleCommon.RESTWebPortNumber,
            .plaintextEnabled = Not secureOnly,
            .securePort = ModuleCommon.RESTWebConfigSecurePort,
            .secureEnabled = True,
            .secureAvailable = True,
            .secureConnections = secConnections,
            .plaintextConnections = plainConnections,
            .detail = If(OASNetwork.RequireSecureREST, "Secure-only REST is ON - plaintext (non-HTTPS) requests to port " & ModuleCommon.RESTWebPortNumber.ToString() & " are refused; use the secure port. ", If(ModuleCommon.RESTWebUseSSL, "Main REST port " & ModuleCommon.RESTWebPortNumber.ToString() & " is HTTPS (legacy RESTWebUseSSL). ", "Main REST port " & ModuleCommon.RESTWebPortNumber.ToString() & " is HTTP. ")) _
                & "The dedicated secure port " & ModuleCommon.RESTWebConfigSecurePort.ToString() & " is always HTTPS (config app + REST + WebSocket). Live counts are distinct remote hosts; apps on the same machine share one host (e.g. 127.0.0.1)."
        })

        '****************************************************************************
        'INTERFACE 2/4: Config / Data / Server-to-Server / LDC (binary channels).
        'Securing this channel also wraps server-to-server/LDC and the .NET
        'Data/Config components, and mTLS is available there once TLS is on.
        '****************************************************************************
        Dim secureRunning As Boolean = OASNetwork.SecureBinaryRunning()
        ' These are the live listener's state, while secConfigured is the saved setting.
        ' secureEnabled can therefore be true while the listeners are down, which the detail text
        ' calls out.
        Dim mtlsRunning As Boolean = OASNetwork.SecureBinaryMTLS
        Dim secConfigured As Boolean, mtlsConfigured As Boolean
        OASNetwork.ReadSecureBinaryConfig(secConfigured, mtlsConfigured)
        ' Both secure ports are counted together, so a host on primary and backup counts once. The
        ' plaintext pair below works the same way.
        Dim binSecConnections As Integer = CountDistinctRemoteHosts(New Integer(1) {OASNetwork.SecureTCPPortNumber, OASNetwork.SecureBackupPortNumber})
        Dim binPlainConnections As Integer = CountDistinctRemoteHosts(New Integer(1) {ModuleCommon.ClientTCPPortNumber, ModuleCommon.ClientBackupPortNumber})
        Dim plainBinaryDisabled As Boolean = OASNetwork.PlaintextBinaryDisabled()
        s.interfaces.Add(New SecureCommsInterface() With {
            .key = "binary",
            .name = "Config / Data / Server-to-Server / LDC",
            .family = "Binary TCP",
            .plaintextPort = ModuleCommon.ClientTCPPortNumber,
            .plaintextEnabled = Not plainBinaryDisabled,
            .securePort = OASNetwork.SecureTCPPortNumber,
            .secureEnabled = secConfigured,
            .secureAvailable = True,
            .secureConnections = binSecConnections,
            .plaintextConnections = binPlainConnections,
            .detail = "Primary " & ModuleCommon.ClientTCPPortNumber.ToString() & " / backup " & ModuleCommon.ClientBackupPortNumber.ToString() & ". Secure TLS ports " & OASNetwork.SecureTCPPortNumber.ToString() & "/" & OASNetwork.SecureBackupPortNumber.ToString() & If(secConfigured, If(mtlsConfigured, " enabled with mutual TLS", " enabled (server-auth)"), " available (off)") & If(secConfigured AndAlso Not secureRunning, " - the secure listeners are not running (check the node certificate / System Errors).", ".") _
                & " Securing this channel also secures server-to-server, LDC, and the .NET Data/Config components and WinForms/WPF controls." _
                & If(plainBinaryDisabled, " Secure-only is ON - the plaintext binary ports are closed, so every client must use the secure ports.", "") _
                & " Configure these under Configure Options -> Networking."
        })

        '****************************************************************************
        'INTERFACE 3/4: MCP. There is a dedicated SecureMcpPort: the MCP JSON-RPC
        'transport can run over TLS on that port alongside the plaintext MCP port.
        '****************************************************************************
        Dim plainMcpDisabled As Boolean = OASNetwork.PlaintextMcpDisabled()
        s.interfaces.Add(New SecureCommsInterface() With {
            .key = "mcp",
            .name = "MCP (AI / LLM integration)",
            .family = "TCP JSON-RPC + REST",
            .plaintextPort = ModuleCommon.MCPPortNumber,
            .plaintextEnabled = Not plainMcpDisabled,
            .securePort = ModuleCommon.SecureMcpPort,
            .secureEnabled = OASNetwork.SecureMcpEnabled,
            .secureAvailable = True,
            .detail = "The MCP JSON-RPC transport can run over TLS on a dedicated secure port (" & ModuleCommon.SecureMcpPort.ToString() & "), alongside the plaintext MCP port. MCP over REST also rides the Kestrel HTTPS port." _
                & If(plainMcpDisabled, " Secure-only is ON - the plaintext MCP port is closed, so every MCP client must use the secure port.", "") _
                & " Configure these under Configure Options -> Networking."
        })

        '****************************************************************************
        'INTERFACE 4/4a: OPC UA Server (inbound client connections - DISTINCT from the
        'outbound OPC UA driver connections audited below). Security is negotiated by
        'the stack via message security modes (Sign / SignAndEncrypt vs None), not
        'the generic plaintext/secure port model.
        '****************************************************************************
        s.interfaces.Add(New SecureCommsInterface() With {
            .key = "opcua",
            .name = "OPC UA Server (inbound)",
            .family = "OPC UA",
            .plaintextPort = ModuleCommon.OPCUAServerPortNumber,
            .plaintextEnabled = True,
            .securePort = Nothing,
            .secureEnabled = False,
            .secureAvailable = True,
            .docPath = "opcua-security",
            .detail = "OAS hosts an OPC UA server on port " & ModuleCommon.OPCUAServerPortNumber.ToString() & " and also connects OUT to other UA servers as a client via drivers (audited below). UA security is negotiated by the stack via message security modes (Sign / SignAndEncrypt vs None) - configure it on the OPC UA Server and under Configure Options -> OPC. See the OPC UA Security guide to harden both roles."
        })

        '****************************************************************************
        'INTERFACE 4/4b: UDP Broadcast / Receive (optional application-layer encryption)
        '****************************************************************************
        Dim udpEnabled As Boolean, udpPassPresent As Boolean
        UDPCrypto.GetState(udpEnabled, udpPassPresent)
        s.interfaces.Add(New SecureCommsInterface() With {
            .key = "udp",
            .name = "UDP Broadcast / Receive",
            .family = "UDP",
            .plaintextPort = Nothing,
            .plaintextEnabled = (Not udpEnabled OrElse Not udpPassPresent),
            .securePort = Nothing,
            .secureEnabled = If(udpEnabled, udpPassPresent, False),
            .secureAvailable = True,
            .detail = "Connectionless - TLS cannot apply, so each datagram is encrypted + authenticated with AES-256-GCM using a shared passphrase. " & If(udpEnabled AndAlso udpPassPresent <> False, "On - every broadcast sender and receiver must share the passphrase; plaintext datagrams are dropped.", "Off - configure a passphrase below.")
        })

        'Outbound OPC UA client connections (driver instances acting as UA clients).
        Try
            ' Each audit is wrapped on its own. A throw leaves that field at its default and the
            ' rest of the status is still returned.
            s.opcuaClients = BuildOpcUaClientAudit()
        Catch
        End Try

        'Outbound OPC DA connections (the Windows-only driver path).
        Try
            s.opcdaEndpoints = BuildOpcDaAudit()
        Catch
        End Try

        'Per-driver transport security audit (everything except OPC UA).
        Try
            s.driverSecurity = BuildDriverSecurityAudit()
        Catch
        End Try

        Return New OkObjectResult(s)

    End Function

    '****************************************************************************
    'Audits every configured driver instance's transport security posture. OPC UA
    'drivers are surfaced in the UA client audit, so they aren't duplicated here.
    'Each driver exposes GetTransportSecuritySnapshot(); secure vs insecure is
    'classified, and protocols that can NEVER be encrypted are flagged
    '"unsecurable" with remediation guidance. Worst findings sort first
    'so the actionable items lead.
    '****************************************************************************
    Private Shared Function BuildDriverSecurityAudit() As List(Of DriverSecurityAudit)
        Dim items As New List(Of DriverSecurityAudit)
        Try
            For Each kvp As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces

                Dim drv As ClassDriverInterface = TryCast(kvp.Value, ClassDriverInterface)
                If drv Is Nothing Then Continue For

                ' Spaces are stripped so "OPC UA" matches "OPCUA". A null type becomes "" and is
                ' skipped below.
                Dim rawType As String = If(drv.DriverTypeAsString, "").Replace(" ", "")

                'Handled by the UA client audit.
                If String.Equals(rawType, "OPCUA", StringComparison.OrdinalIgnoreCase) Then Continue For

                'No driver type - nothing to classify.
                If rawType = "" Then Continue For

                Dim item As New DriverSecurityAudit()
                ' Snapshot keys are read per driver type below. A missing key or an unconvertible
                ' value throws, and the outer Catch then ends the whole loop, so only the drivers
                ' gathered so far are sorted and returned.
                Dim snap As Dictionary(Of String, Object) = drv.GetTransportSecuritySnapshot()
                item.name = CStr(snap("name"))
                item.type = FriendlyDriverType(rawType)
                item.enabled = True

                Select Case rawType.ToUpperInvariant()

                    Case "MQTT", "SPARKPLUGB"
                        Dim via As Boolean = CBool(snap("mqttSsl"))
                        item.secured = via
                        item.level = If(via, "secure", "insecure")
                        item.detail = If(via, "TLS (MQTTS) is on.", "Plaintext MQTT - TLS is available but off.")
                        If Not via Then item.remediation = "Enable TLS/SSL in the driver form and connect to the broker's secure port (typically 8883)."

                    Case "KAFKA"
                        Dim primaryProto As Integer = CInt(snap("kafkaProtocol"))   'ProtocolOption: Plaintext=0, SSL=1, SASL_Plaintext=2, SASL_SSL=3
                        Dim failoverProto As Integer = CInt(snap("kafkaFailoverProtocol"))
                        Dim primarySecure As Boolean = (primaryProto = 1 OrElse primaryProto = 3)
                        Dim failoverPlaintext As Boolean = (failoverProto = 0 OrElse failoverProto = 2)
                        item.secured = primarySecure
                        item.level = If(primarySecure, "secure", "insecure")
                        item.detail = If(primarySecure, "Kafka security protocol uses SSL/TLS.", "Kafka security protocol is plaintext (no TLS).")
                        If Not primarySecure Then
                            item.remediation = "Set the Kafka security protocol to SSL or SASL_SSL."
                        ElseIf failoverPlaintext Then
                            ' The failover downgrade keeps item.secured = True while level becomes
                            ' insecure. Sorting uses level, so this row sorts with the worst.
                            item.level = "insecure"
                            item.detail = "Primary uses SSL/TLS, but the failover broker is plaintext."
                            item.remediation = "Set the failover Kafka security protocol to SSL or SASL_SSL as well."
                        End If

                    Case "AWSIOTGATEWAY"
                        item.secured = True
                        item.level = "secure"
                        item.detail = "TLS with X.509 certificates (required by AWS IoT)."
                        ' AWS and Azure rows are always level secure. A missing certificate or
                        ' connection string only adds remediation and never lowers the level.
                        If Not CBool(snap("awsCertPresent")) Then item.remediation = "Set the certificate and private-key file paths so the TLS connection can authenticate."

                    Case "AZUREIOT"
                        item.secured = True
                        item.level = "secure"
                        item.detail = "TLS (required by Azure IoT Hub)."
                        If Not CBool(snap("azureConfigured")) Then item.remediation = "Set the Azure IoT connection string."

                    Case "MTCONNECT"
                        Dim murl As String = CStr(snap("mtconnectUrl")).Trim()
                        ' The scheme test runs after Trim and ignores case. Any other scheme, or
                        ' an empty URL, is insecure with no remediation.
                        If murl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                            item.secured = True
                            item.level = "secure"
                            item.detail = "MTConnect agent reached over HTTPS."
                        ElseIf murl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                            item.secured = False
                            item.level = "insecure"
                            item.detail = "MTConnect agent reached over plain HTTP."
                            item.remediation = "Point the driver at the agent's https:// endpoint if it offers one."
                        Else
                            item.secured = False
                            item.level = "insecure"
                            item.detail = "MTConnect endpoint scheme is unknown."
                        End If

                    Case "SNMP"
                        Dim version As String = CStr(snap("snmpVersion"))
                        Dim auth As String = CStr(snap("snmpAuth"))
                        Dim prv As String = CStr(snap("snmpPriv"))
                        ' Exact, case-sensitive match on "v3". Any other value, including "V3" or
                        ' empty, is treated as a clear-text version.
                        If version <> "v3" Then
                            item.secured = False
                            item.level = "insecure"
                            item.detail = "SNMP " & version & " sends the community string and all values in clear text."
                            item.remediation = "Switch the driver and the agent to SNMPv3 with authentication and privacy (authPriv)."
                        ElseIf auth = "None" OrElse prv = "None" Then
                            item.secured = False
                            item.level = "insecure"
                            ' auth is tested first, so when both auth and privacy are None the
                            ' noAuthNoPriv text is used.
                            item.detail = If(auth = "None", "SNMPv3 with no authentication or encryption (noAuthNoPriv).", "SNMPv3 authenticated but not encrypted (authNoPriv) - values travel in clear text.")
                            item.remediation = "Set an SNMPv3 Privacy protocol (AES128 or stronger) on the driver and the agent user."
                        Else
                            item.secured = True
                            item.level = "secure"
                            item.detail = "SNMPv3 authPriv (" & auth & " / " & prv & ")."
                            ' Weak algorithms keep level secure and only add remediation. For
                            ' example, SHA1 with AES128 gets the note because of SHA1.
                            If auth = "MD5" OrElse auth = "SHA1" OrElse prv = "DES" Then item.remediation = "Prefer SHA256+ and AES where the agent supports them; " & auth & "/" & prv & " are considered weak."
                        End If

                    Case "DATABASE"
                        ' For this provider the level is always secure and dbSsl is not read.
                        ' Trust Server Certificate changes only detail and remediation.
                        If CStr(snap("dbProvider")) = "SQL_x_Server" Then
                            Dim trustCert As Boolean = CBool(snap("dbTrustCert"))
                            item.secured = True
                            item.level = "secure"
                            item.detail = If(trustCert, "SQL Server connection is encrypted (TLS); the server certificate is accepted without validation (Trust Server Certificate is on).", "SQL Server connection is encrypted (TLS) with server-certificate validation.")
                            If trustCert Then item.remediation = "Turn off Trust Server Certificate to validate the server's certificate (needs a trusted/CA-signed cert on the SQL Server)."
                        Else
                            Dim via As Boolean = CBool(snap("dbSsl"))
                            item.secured = via
                            item.level = If(via, "secure", "insecure")
                            item.detail = If(via, "Database connection uses SSL/TLS.", "Database connection is not using SSL/TLS.")
                            If Not via Then item.remediation = "Enable SSL in the database driver if the server supports it."
                        End If

                    Case "MODBUS", "ABLOGIX", "ABCLASSIC", "ABSMART", "SIEMENS", "DNP", "CANBUS", "BECKHOFF", "GPIO"
                        ' Genuinely unsecurable wire protocols - no transport encryption exists.
                        item.secured = False
                        item.level = "unsecurable"
                        item.detail = UnsecurableReason(rawType)
                        item.remediation = "Isolate the device network (VLAN/firewall), or co-locate OAS on that network and bridge the data back over the secure binary channel."

                    ' Every type not listed above, including UDI custom drivers, is rated
                    ' unsecurable. UnsecurableReason picks the text.
                    Case Else
                        item.secured = False
                        item.level = "unsecurable"
                        item.detail = UnsecurableReason(rawType)
                        item.remediation = "Isolate the device network (VLAN/firewall), or co-locate OAS on that network and bridge the data back over the secure binary channel."

                End Select

                items.Add(item)
            Next
        Catch
        End Try

        'Worst first: insecure -> unsecurable -> secure.
        items.Sort(Function(x, y)
                       ' Ranks are insecure 0, unsecurable 1, and any other level 2. Equal ranks
                       ' order by name ignoring case, so [secure A, insecure B, unsecurable C]
                       ' becomes B, C, A.
                       Dim rankOf = Function(l As String) As Integer
                                        Select Case l
                                            Case "insecure" : Return 0 'worst - real, securable gaps
                                            Case "unsecurable" : Return 1 'by-design plaintext
                                            Case Else : Return 2 'secure
                                        End Select
                                    End Function
                       Dim xr As Integer = rankOf(x.level), yr As Integer = rankOf(y.level)
                       If xr <> yr Then Return xr.CompareTo(yr)
                       Return String.Compare(x.name, y.name, StringComparison.OrdinalIgnoreCase)
                   End Function)

        Return items
    End Function

    'A concrete WHY for each protocol that can never be encrypted.
    Private Shared Function UnsecurableReason(ByVal raw As String) As String
        Select Case raw.ToUpperInvariant()
            Case "MODBUS" : Return "Modbus is plaintext by design - no encryption or authentication in the protocol."
            Case "ABLOGIX", "ABCLASSIC", "ABSMART" : Return "EtherNet/IP CIP carries no transport encryption for these controllers."
            Case "SIEMENS" : Return "The Siemens S7comm protocol is plaintext - no encryption."
            Case "DNP" : Return "DNP3 (without Secure Authentication) has no transport encryption."
            Case "CANBUS" : Return "CAN bus has no transport encryption."
            Case "BECKHOFF" : Return "Beckhoff ADS has no transport encryption."
            Case "GPIO" : Return "Local GPIO - no network transport."
            ' Any type starting with UDI, in any case, gets the custom-driver text. Other unknown
            ' types get the generic line.
            Case Else : Return If(raw.ToUpperInvariant().StartsWith("UDI"), "Security depends on the custom driver's protocol - treat as unencrypted unless it provides TLS.", "This protocol has no transport encryption.")
        End Select
    End Function

    'A readable name per raw DriverType value. UDI* is shown generally -
    'custom driver security depends on the UDI.
    Private Shared Function FriendlyDriverType(ByVal raw As String) As String
        Select Case raw.ToUpperInvariant()
            Case "MODBUS" : Return "Modbus"
            Case "MTCONNECT" : Return "MTConnect"
            Case "ABCLASSIC" : Return "Allen-Bradley Classic"
            Case "ABLOGIX" : Return "Allen-Bradley Logix"
            Case "ABSMART" : Return "Allen-Bradley Smart"
            Case "SIEMENS" : Return "Siemens"
            Case "DATABASE" : Return "Database"
            Case "MQTT" : Return "MQTT"
            Case "SPARKPLUGB" : Return "Sparkplug B"
            Case "KAFKA" : Return "Kafka"
            Case "AZUREIOT" : Return "Azure IoT"
            Case "AWSIOTGATEWAY" : Return "AWS IoT Gateway"
            Case "CANBUS" : Return "CAN Bus"
            Case "DNP" : Return "DNP3"
            Case "BECKHOFF" : Return "Beckhoff ADS"
            Case "SNMP" : Return "SNMP"
            Case "GPIO" : Return "GPIO"
            ' Unknown non-UDI types show the raw value, with spaces already removed by the caller.
            Case Else : Return If(raw.ToUpperInvariant().StartsWith("UDI"), "UDI (custom driver)", raw)
        End Select
    End Function

    '****************************************************************************
    'Gathers every configured OPC DA connection point across all tags so they
    'can be reviewed as a group. A connection point is "networked" when its
    'OPCItem is a UNC path (\\server\...) - those render a clear-text DCOM/RPC
    'connection. READ-TIME ONLY: iterates the live tags once and groups by
    'endpoint, each row counting the tags that use it.
    '****************************************************************************
    Private Shared Function BuildOpcDaAudit() As List(Of OpcDaEndpoint)
        Dim byEndpoint As New Dictionary(Of String, OpcDaEndpoint)(StringComparer.OrdinalIgnoreCase)
        Try
            ' The tag table stays locked for the whole scan, so tag updates wait until grouping
            ' ends. Keep slow calls out of this loop.
            SyncLock OASTags.m_Tags
                For Each kvp As KeyValuePair(Of String, Object) In OASTags.m_Tags
                    Dim tag As ClassTag = TryCast(kvp.Value, ClassTag)
                    ' Only tags whose value source is an OPC item count, and empty item paths are
                    ' skipped below.
                    If tag Is Nothing OrElse tag.Value Is Nothing OrElse tag.Value.ParameterSource <> ClassParameter.ParameterSourceType.OPCItem Then Continue For
                    Dim item As String = If(tag.Value.OPCItem, "")
                    If item = "" Then Continue For

                    '     UNC ("\\server\prog.id\Item") -> networked DCOM connection
                    '     local ("scope\Item")          -> same-machine
                    Dim node As String = ""
                    Dim server As String = ""
                    Dim networked As Boolean = False
                    If item.StartsWith("\\") Then
                        networked = True
                        ' "\\host1\Srv.1\Item" splits after the leading \\ into node "host1" and
                        ' server "Srv.1". A bare "\\" gives an empty node and server. Split always
                        ' returns at least one element, so index 0 always exists.
                        Dim rest As String() = item.Substring(2).Split("\"c)
                        If rest.Length >= 1 Then node = rest(0)
                        If rest.Length >= 2 Then server = rest(1)
                    Else
                        Dim parts As String() = item.Split("\"c)
                        If parts.Length >= 1 Then server = parts(0)
                    End If
                    ' Local items fold under "(local)" so all same-machine items of one server
                    ' share a row. The dictionary ignores case, so "Srv.1\A" and "srv.1\B" give
                    ' one local row with tagCount 2, shown with the first-seen casing.
                    Dim key As String = If(networked, node, "(local)") & "|" & server
                    Dim ep As OpcDaEndpoint = Nothing
                    If Not byEndpoint.TryGetValue(key, ep) Then
                        ' tagCount starts at 0 because the increment below also counts this first
                        ' tag.
                        ep = New OpcDaEndpoint() With {.server = server, .node = If(networked, node, ""), .networked = networked, .level = If(networked, "networked", "local"), .tagCount = 0}
                        byEndpoint(key) = ep
                    End If
                    ep.tagCount += 1
                Next
            End SyncLock
        Catch
        End Try

        Dim list As New List(Of OpcDaEndpoint)(byEndpoint.Values)
        list.Sort(Function(a, b)
                      ' Networked rows come first, then rows are ordered by server name ignoring
                      ' case. Rows with the same server on different nodes have no defined order
                      ' between them.
                      If a.networked <> b.networked Then Return If(a.networked, -1, 1)
                      Return String.Compare(a.server, b.server, StringComparison.OrdinalIgnoreCase)
                  End Function)
        Return list
    End Function

    '****************************************************************************
    'Gathers every configured OPC UA driver connection (each a driver instance that
    'acts as an OPC UA client) and rates its transport security. Security here is
    'NOT a single switch - it is negotiated per connection by the secure channel
    '(None / Sign / SignAndEncrypt), and can be disabled outright ("Allow Invalid
    'Certificate", "Disable Endpoint Validation"). So each connection gets a per
    'connection level plus the contributing reasons. READ-TIME ONLY.
    '****************************************************************************
    Private Shared Function BuildOpcUaClientAudit() As List(Of OpcUaClientAudit)
        Dim list As New List(Of OpcUaClientAudit)
        Try
            For Each kvp As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                Dim drv As ClassDriverInterface = TryCast(kvp.Value, ClassDriverInterface)
                If drv Is Nothing Then Continue For
                ' Same space-stripped test as the driver audit, so each OPC UA driver shows up
                ' here and never in the driver list.
                If Not String.Equals((If(drv.DriverTypeAsString, "")).Replace(" ", ""), "OPCUA", StringComparison.OrdinalIgnoreCase) Then Continue For

                ' As in the driver audit, a missing key throws and the outer Catch returns only
                ' the connections gathered so far.
                Dim snap As Dictionary(Of String, Object) = drv.GetSecurityAudit()
                Dim item As New OpcUaClientAudit() With {
                    .name = CStr(snap("name")),
                    .server = CStr(snap("server")),
                    .connected = CBool(snap("connected")),
                    .securityProfile = CStr(snap("securityProfile")),
                    .bestSecurity = CBool(snap("bestSecurity")),
                    .allowInvalidCert = CBool(snap("allowInvalidCert")),
                    .disableEndpointValidation = CBool(snap("disableEndpointValidation")),
                    .authType = CStr(snap("authType")),
                    .failoverEnabled = CBool(snap("failoverEnabled"))
                }

                'A connection is message-secure when signing/encryption is negotiated
                '(profile "Sign"/"SignAndEncrypt" or best-security). "None" = unsecurable.
                Dim connSigns As Boolean = item.bestSecurity OrElse (item.securityProfile IsNot Nothing AndAlso item.securityProfile.IndexOf("Sign", StringComparison.OrdinalIgnoreCase) >= 0)
                Dim failoverProfile As String = CStr(snap("failoverProfile"))
                Dim failoverSigns As Boolean = CBool(snap("failoverBestSecurity")) OrElse (failoverProfile IsNot Nothing AndAlso failoverProfile.IndexOf("Sign", StringComparison.OrdinalIgnoreCase) >= 0)

                If Not connSigns Then item.reasons.Add("Security Profile is None - messages are neither signed nor encrypted.")
                If item.allowInvalidCert Then item.reasons.Add("Allow Invalid Certificate is on - accepts untrusted server certificates (man-in-the-middle risk).")
                If item.disableEndpointValidation Then item.reasons.Add("Disable Endpoint Validation is on.")
                ' A failover with no security adds a reason but does not change the level chosen
                ' below.
                If item.failoverEnabled AndAlso Not failoverSigns Then item.reasons.Add("Failover server uses no security (Security Profile None).")

                Dim anon As Boolean = String.Equals(item.authType, "Anonymous", StringComparison.OrdinalIgnoreCase)
                ' Any insecure cause wins. Anonymous auth marks weak only when nothing else is
                ' wrong, and its reason is added only in that branch.
                If Not connSigns OrElse item.allowInvalidCert OrElse item.disableEndpointValidation Then
                    item.level = "insecure"
                ElseIf anon Then
                    item.level = "weak"
                    item.reasons.Add("Authenticates anonymously.")
                Else
                    item.level = "secure"
                End If

                list.Add(item)
            Next
        Catch
        End Try
        Return list
    End Function

    '****************************************************************************
    'Counts DISTINCT remote hosts holding an established TCP connection to the
    'given local port(s) - i.e. how many network machines are using the channel,
    'not how many sockets are open (a single remote client can hold several).
    'Resolved via the OS TCP table. NOTE: apps on the same machine connect over
    'loopback, so they collapse to one distinct host on the loopback address.
    'Returns 0 on any failure.
    '****************************************************************************
    Private Shared Function CountDistinctRemoteHosts(ByVal ports As Integer()) As Integer
        Try
            Dim hosts As New HashSet(Of String)()
            For Each conn As System.Net.NetworkInformation.TcpConnectionInformation In System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections()
                ' Only Established sockets count. Listening and closing ones are ignored.
                If conn.State = System.Net.NetworkInformation.TcpState.Established Then
                    For Each p As Integer In ports
                        If conn.LocalEndPoint.Port = p Then
                            hosts.Add(conn.RemoteEndPoint.Address.ToString())
                            Exit For
                        End If
                    Next
                End If
            Next
            Return hosts.Count
        Catch
            ' A failure reads the same as no connected hosts.
            Return 0
        End Try
    End Function

    '****************************************************************************
    'Returns the secure-binary configuration (enabled / mTLS) plus the running
    'secure-listener state. restartRequired is true when the configured enable
    'differs from whether the secure listeners are running.
    '****************************************************************************
    Public Shared Function GetConfig(ByVal session As WebRESTSession) As IActionResult

        If session Is Nothing OrElse session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        Dim enabled As Boolean
        Dim mtls As Boolean
        OASNetwork.ReadSecureBinaryConfig(enabled, mtls)
        ' restartRequired compares only the enable flag with the running state. An mTLS change
        ' alone does not set it.
        Return New OkObjectResult(New With {.enabled = enabled, .mtls = mtls, .running = OASNetwork.SecureBinaryRunning(), .runningMtls = OASNetwork.SecureBinaryMTLS, .restartRequired = enabled <> OASNetwork.SecureBinaryRunning(), .securePort = OASNetwork.SecureTCPPortNumber, .secureBackupPort = OASNetwork.SecureBackupPortNumber})
    End Function

    '****************************************************************************
    'Returns the Secure UDP configuration (enabled / passphrase-present, never
    'the passphrase itself) from the UDPCrypto state.
    '****************************************************************************
    Public Shared Function GetUdpConfig(ByVal session As WebRESTSession) As IActionResult

        If session Is Nothing OrElse session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        Dim enabled As Boolean
        Dim passPresent As Boolean
        UDPCrypto.GetState(enabled, passPresent)
        Return New OkObjectResult(New With {.enabled = enabled, .hasKey = passPresent})
    End Function

    '****************************************************************************
    'Applies a new Secure UDP config through UDPCrypto.WriteConfig. The
    'passphrase is a secret, so enabling it is refused over plaintext transports
    '(the caller passes isHttps from how the request arrived).
    '****************************************************************************
    Public Shared Function SetUdpConfig(ByVal session As WebRESTSession, ByVal req As SecureUdpConfigRequest, ByVal isHttps As Boolean) As IActionResult

        If session Is Nothing OrElse session.Username = "" Then
            Return New UnauthorizedResult()
        End If
        If req Is Nothing Then
            Return New BadRequestObjectResult("Missing request body.")
        End If

        ' The empty-passphrase check runs before the HTTPS check. Both refusals return 200 with ok
        ' = False rather than an error status.
        If req.enabled AndAlso String.IsNullOrEmpty(req.passphrase) Then
            Return New OkObjectResult(New With {.ok = False, .message = "Enter a passphrase to enable secure UDP (the same one on every broadcast peer)."})
        End If

        ' Only enabling needs HTTPS. Disabling sends no secret and is allowed over plaintext.
        If req.enabled AndAlso Not isHttps Then
            Return New OkObjectResult(New With {.ok = False, .message = "The passphrase is a shared secret and can only be set over the secure (HTTPS) config port. Open the secure config port and try again."})
        End If

        'Persist then read back the resulting state.
        UDPCrypto.WriteConfig(req.enabled, If(req.enabled, req.passphrase, ""))

        ' Disabling writes an empty passphrase, not the request's value. State is then read back
        ' rather than echoed from req, so the reply and the history entry reflect what UDPCrypto
        ' holds after the write.
        Dim enabled As Boolean
        Dim passPresent As Boolean
        UDPCrypto.GetState(enabled, passPresent)

        'Emit a secure-comms system action so the Configure Options -> Security
        'History picks up and reports the change. Audited on enable/disable
        'only - never the passphrase.
        OASConfig.EmitSecureCommsAction(session.Username, If(enabled AndAlso passPresent, "Secure UDP enabled (AES-256-GCM passphrase set)", "Secure UDP disabled"), "", "")

        ' enabled is reported true only when a passphrase is also present, matching the udp row in
        ' Status.
        Return New OkObjectResult(New With {.ok = True, .enabled = If(enabled, passPresent, False),
                                            .message = If(enabled AndAlso passPresent, "Secure UDP is on. Every broadcast sender and receiver must use the same passphrase.", "Secure UDP is off.")})
    End Function

    '****************************************************************************
    'Runs the UDPCrypto self-test; ok when its result starts with "OK".
    '****************************************************************************
    Public Shared Function UdpSelfTest(ByVal session As WebRESTSession) As IActionResult

        If session Is Nothing OrElse session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        ' Any result not starting with "OK" gives ok = False, and the text is passed through
        ' unchanged.
        Dim result As String = UDPCrypto.SelfTest()
        Return New OkObjectResult(New With {.ok = result.StartsWith("OK"), .result = result})
    End Function

    '****************************************************************************
    'Runs the secure-binary self-test against the secure binary listener,
    'optionally presenting a client certificate, and reports whether mTLS is on.
    '****************************************************************************
    Public Shared Function BinarySelfTest(ByVal session As WebRESTSession, ByVal presentClientCert As Boolean) As IActionResult

        If session Is Nothing OrElse session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        Dim result As String = OASNetwork.SecureBinarySelfTest(presentClientCert)
        ' mtls reports the running listener's mode, not the saved setting.
        Return New OkObjectResult(New With {.ok = result.StartsWith("OK"), .mtls = OASNetwork.SecureBinaryMTLS, .result = result})
    End Function

    '****************************************************************************
    'Secure-only network enforcement: turns the secure binary + MCP ports on
    'and closes plaintext on Binary, MCP, and REST in one user-triggered action.
    'Refused over a plaintext transport - otherwise it would sever the very
    'plaintext channel that triggered it before the operator could reconnect over a
    'secure port. Also surfaces the interfaces no config can fully govern
    '(UDP, OPC UA) for the operator to lock down manually.
    '****************************************************************************
    Public Shared Function RequireSecureAll(ByVal session As WebRESTSession, ByVal isHttps As Boolean) As IActionResult

        If session Is Nothing OrElse session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        ' Checked before any count or write, so a plaintext call changes nothing and gets a 403.
        If Not isHttps Then
            Return New ObjectResult(New With {.status = "Error", .message = "Require secure on all interfaces can only be run over a secure (HTTPS) connection - otherwise it would close the plaintext channel you're on. Open the secure config port (HTTPS) and try again."}) With {.StatusCode = 403}
        End If

        'Clients kicked by the close-plaintext flips.
        Dim binaryAffected As Integer = CountDistinctRemoteHosts(New Integer(1) {ModuleCommon.ClientTCPPortNumber, ModuleCommon.ClientBackupPortNumber})
        Dim restAffected As Integer = CountDistinctRemoteHosts(New Integer(0) {ModuleCommon.RESTWebPortNumber})
        Dim mcpAffected As Integer = CountDistinctRemoteHosts(New Integer(0) {ModuleCommon.MCPPortNumber})

        'Force the whole-OAS secure-only posture in one options update.
        Dim flipKeys As String() = New String() {"SecureBinaryEnabled", "SecureMcpEnabled", "RequireSecureBinary", "RequireSecureMCP", "RequireSecureREST"}
        ' All five keys go in one SecureSetOptions call, so the secure ports and the plaintext
        ' lockouts are applied as a single options update.
        Dim flipValues As Object() = New Object() {True, True, True, True, True}
        ' The affected counts above must be taken before this call. Once plaintext closes, those
        ' connections are gone and would count as 0.
        Dim r As String() = OASOptions.SecureSetOptions(session.Username, session.CryptPassword, flipKeys, flipValues, 2, False)
        ' Only a first element equal to "Error" aborts. A null or empty result is treated as
        ' success.
        If r IsNot Nothing AndAlso r.Length > 0 AndAlso String.Equals(r(0), "Error", StringComparison.OrdinalIgnoreCase) Then
            Return New ObjectResult(New With {.status = "Error", .message = "Could not apply secure-only lockdown: " & If(r.Length > 1, r(1), "")}) With {.StatusCode = 500}
        End If

        'What the close-plaintext flips did.
        Dim applied As New List(Of Object)()
        applied.Add(New With {.key = "binary", .message = "Secure binary ports enabled and plaintext binary locked out."})
        applied.Add(New With {.key = "mcp", .message = "Secure MCP port enabled and plaintext MCP locked out."})
        applied.Add(New With {.key = "rest", .message = "Plaintext (non-HTTPS) REST requests are now refused."})

        'What still needs MANUAL lock-down (not governed by any OAS config).
        Dim manual As New List(Of Object)()
        Dim udpEnabled As Boolean, udpPassPresent As Boolean
        UDPCrypto.GetState(udpEnabled, udpPassPresent)
        ' UDP is listed for manual action only when it is not already fully on. OPC UA is always
        ' listed.
        If Not udpEnabled OrElse Not udpPassPresent Then
            manual.Add(New With {.key = "udp", .name = "UDP Broadcast / Receive", .reason = "Secure UDP needs a shared passphrase, which can't be set for you.", .action = "Set a passphrase in the UDP section (the same on every peer)."})
        End If
        manual.Add(New With {.key = "opcua", .name = "OPC UA", .reason = "OPC UA security is negotiated per connection (the server and each driver), not a single switch.", .action = "Review the OPC UA client audit and harden any flagged connection - see the OPC UA Security guide."})

        'The one true trade-off - clients that lost their plaintext session.
        Dim disconnected As New List(Of Object)()
        ' These are distinct-host counts taken before the flip. Local apps on loopback count as
        ' one host.
        If binaryAffected > 0 Then disconnected.Add(New With {.key = "binary", .plaintextClients = binaryAffected, .message = binaryAffected.ToString() & " client(s) were on the plaintext binary ports and are now disconnected until they switch to the secure ports."})
        If restAffected > 0 Then disconnected.Add(New With {.key = "rest", .plaintextClients = restAffected, .message = restAffected.ToString() & " client(s) were on plaintext REST and must reconnect over HTTPS."})
        If mcpAffected > 0 Then disconnected.Add(New With {.key = "mcp", .plaintextClients = mcpAffected, .message = mcpAffected.ToString() & " client(s) were on the plaintext MCP port and must switch to the secure port."})

        ' The total sums the per-channel host counts, so one machine on two channels counts twice.
        ' For example, 2 + 1 + 0 gives 3.
        Dim total As Integer = binaryAffected + restAffected + mcpAffected
        OASConfig.EmitSecureCommsAction(session.Username, "Require secure on all interfaces: enabled secure Binary + MCP ports and locked out plaintext on Binary, MCP, and REST" & If(total > 0, " (" & total.ToString() & " plaintext client connection(s) disconnected)", ""), "", "")

        Return New OkObjectResult(New With {.status = "OK", .applied = applied, .skipped = manual, .warnings = disconnected})
    End Function

    '****************************************************************************
    'Allow plaintext on all interfaces: the reversible inverse of
    'RequireSecureAll. Clears the secure-only lockdown (RequireSecureBinary /
    'RequireSecureMCP / RequireSecureREST) so plaintext reconnects are accepted
    'again, while leaving the secure ports themselves enabled.
    '****************************************************************************
    Public Shared Function AllowPlaintextAll(ByVal session As WebRESTSession) As IActionResult

        If session Is Nothing OrElse session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        ' Only the three lockdown keys are cleared, and the secure-port enables are left as they
        ' are. There is no HTTPS check here because this call opens plaintext rather than closing
        ' it.
        Dim flipKeys As String() = New String() {"RequireSecureBinary", "RequireSecureMCP", "RequireSecureREST"}
        Dim flipValues As Object() = New Object() {False, False, False}
        Dim r As String() = OASOptions.SecureSetOptions(session.Username, session.CryptPassword, flipKeys, flipValues, 2, False)
        If r IsNot Nothing AndAlso r.Length > 0 AndAlso String.Equals(r(0), "Error", StringComparison.OrdinalIgnoreCase) Then
            Return New ObjectResult(New With {.status = "Error", .message = "Could not re-open plaintext: " & If(r.Length > 1, r(1), "")}) With {.StatusCode = 500}
        End If

        OASConfig.EmitSecureCommsAction(session.Username, "Allow plaintext on all interfaces: cleared the secure-only lockdown on Binary, MCP, and REST (secure ports remain enabled)", "", "")

        Return New OkObjectResult(New With {.status = "OK", .message = "Plaintext re-opened on Binary, MCP, and REST. The secure ports remain enabled."})

    End Function

End Class
End Namespace
