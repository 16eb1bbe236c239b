Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' Fetches a database server's TLS certificate automatically.
''' It is the route for when there is no way to copy the certificate file
''' from the server. It opens a TLS connection as a client, takes the
''' certificate the server presents, and returns it as PEM for the
''' existing import path.
'''
''' The client-side check is deliberately open. At this point the
''' certificate is still untrusted, because it is the one we are going to
''' trust. The handshake asks "what certificate does the server have?" and
''' does not try to validate it.
'''
''' The port and the way to reach the server depend on the provider.
''' SQL Server needs a TDS PRE-LOGIN, with the TLS handshake carried in TDS
''' packets. PostgreSQL needs an 8-byte SSLRequest. MongoDB is a bare TLS
''' port. Raw TCP to 1433 returns no certificate from SQL Server, because
''' it only speaks TDS.
''' </summary>
Friend Module DbCertCapture

    ''' <summary>
    ''' ok is set only after a certificate was read. On any failure certPem stays empty and
    ''' message explains why.
    ''' </summary>
    Friend Class CaptureResult
        Public Property ok As Boolean
        Public Property host As String = ""
        Public Property certPem As String = ""
        Public Property subject As String = ""
        Public Property issuer As String = ""
        Public Property notAfter As String = ""
        Public Property selfSigned As Boolean
        Public Property message As String = ""
    End Class

    ''' <summary>
    ''' What a test of a server's TLS connection found. It records which
    ''' layer failed (or that it all worked), who the server presents, and
    ''' how the service trusts that certificate. The test is read-only: it
    ''' trusts nothing and only looks.
    ''' </summary>
    Friend Class TlsTestResult
        ''' <summary>
        ''' This starts True, so only an unsupported provider clears it. Every other field stays
        ''' false or empty until the stage that sets it is reached.
        ''' </summary>
        Public Property providerSupported As Boolean = True
        Public Property host As String = ""
        Public Property port As Integer
        Public Property tcpConnected As Boolean
        Public Property tlsNegotiated As Boolean
        Public Property subject As String = ""
        Public Property issuer As String = ""
        Public Property notBefore As String = ""
        Public Property notAfter As String = ""
        Public Property thumbprint As String = ""
        Public Property selfSigned As Boolean
        Public Property expired As Boolean
        Public Property trustedByOsStore As Boolean
        Public Property trustedByOasStore As Boolean
        Public Property hostNameMatch As Boolean
        Public Property message As String = ""
    End Class

    ''' <summary>
    ''' Tests a server's TLS connection: TCP reach, TLS negotiation, and
    ''' the certificate the server presents. It reports what is wrong and
    ''' what needs trust. It never writes to a trust store.
    ''' </summary>
    Friend Function TestTls(providerRaw As String, serverName As String, configuredPort As Integer) As TlsTestResult
        Dim result As New TlsTestResult()
        Try
            Dim t = ParseTarget(providerRaw, serverName, configuredPort)
            result.host = t.host
            result.port = t.port

            If Not t.supported Then
                result.providerSupported = False
                result.message =
                    "A TLS test isn't available for this provider. It covers " &
                    "SQL Server, PostgreSQL, and MongoDB — for others, " &
                    "import the certificate to trust it."
                Return result
            End If

            ' Layer 1: plain TCP reach, checked apart from the TLS negotiation.
            Using tcp As New TcpClient()
                ' A timeout returns False here. A connection that is refused throws instead
                ' and ends up in the outer handler. This socket is closed again before the
                ' probe, which opens its own connection.
                If Not tcp.ConnectAsync(t.host, t.port).Wait(7000) Then
                    result.message =
                        "Could not reach " & t.host & ":" & t.port.ToString() &
                        " — host unreachable, port closed, or firewalled."
                    Return result
                End If
            End Using
            result.tcpConnected = True

            ' The probe makes a second, independent connection with the same target, so reach
            ' and TLS are reported as separate layers.
            Dim cert As X509Certificate2 = ProbeCert(t)
            If cert Is Nothing Then
                Dim tlsMore As String =
                    If(t.instance <> "",
                       " — the server may not have TLS enabled, or the SQL " &
                           "Browser could not resolve instance """ & t.instance & """.",
                       " — the server may not have TLS enabled.")
                result.message =
                    "Connected to " & t.host & ":" & t.port.ToString() &
                    ", but no TLS certificate was presented" & tlsMore
                Return result
            End If

            result.tlsNegotiated = True
            result.subject = cert.Subject
            result.issuer = cert.Issuer
            result.notBefore = cert.NotBefore.ToString("yyyy-MM-dd")
            result.notAfter = cert.NotAfter.ToString("yyyy-MM-dd")
            result.thumbprint = cert.Thumbprint
            ' This compares names only. Any certificate whose subject equals its issuer is
            ' reported as self-signed, and no signature is checked.
            result.selfSigned = String.Equals(cert.Subject, cert.Issuer,
                                              StringComparison.OrdinalIgnoreCase)
            ' The flag covers both ends of the validity window, so a certificate that is not
            ' yet valid also reads as expired.
            result.expired = Date.Now < cert.NotBefore OrElse
                             Date.Now > cert.NotAfter

            ' Trust is checked two ways: against the OS store (what any
            ' program would accept) and against the service's store (whether
            ' the connection is actually authenticated). Both are read-only.
            Try
                Using chain As New X509Chain()
                    chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                    ' Revocation is not checked, so no network lookup is made. Build returns
                    ' False for a self-signed certificate whose root is not in the OS store.
                    result.trustedByOsStore = chain.Build(cert)
                End Using
            Catch
                ' A chain that can't be verified counts as untrusted.
            End Try

            Try
                ' The store is looked up by the server name as given, including any ",port" or
                ' "\instance" suffix, not by the parsed host. An empty path means no
                ' certificate is stored for this server.
                Dim pemPath As String = DbTrustStore.TrustedCertPath(serverName)
                If pemPath <> "" Then
                    Dim trusted As X509Certificate2 =
                        X509Certificate2.CreateFromPem(File.ReadAllText(pemPath))
                    ' Only the exact certificate counts. A reissued certificate with the same
                    ' subject has a different thumbprint and reads as not trusted.
                    result.trustedByOasStore =
                        String.Equals(trusted.Thumbprint, cert.Thumbprint,
                                      StringComparison.OrdinalIgnoreCase)
                    trusted.Dispose()
                End If
            Catch
                ' A store that can't be read counts as not trusted for this
                ' server.
            End Try

            ' Check whether the certificate's name matches the host. This is
            ' only reported; it does not decide whether the connection is
            ' trusted.
            Try
                ' The check uses the parsed host, so "(local)" is matched as "localhost" and
                ' any ",port" suffix is already gone.
                result.hostNameMatch = cert.MatchesHostname(t.host)
            Catch
                result.hostNameMatch = False
            End Try

            cert.Dispose()

            result.message = SummarizeTls(result)
            Return result

        Catch ex As Exception
            result.message = "TLS test failed: " & ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Sums up an outcome in one sentence: what works, what is wrong, and
    ''' what to do.
    ''' </summary>
    Private Function SummarizeTls(r As TlsTestResult) As String
        Dim parts As New List(Of String)
        If r.expired Then parts.Add("the certificate is expired (or not yet valid)")
        ' A match in the service's store takes precedence over OS trust and name match. The
        ' expiry note from above is kept alongside it.
        If r.trustedByOasStore Then
            parts.Add(
                "it is the certificate you trust for this server, so the " &
                "connection is validated")
        ElseIf r.trustedByOsStore AndAlso r.hostNameMatch Then
            parts.Add("the certificate is trusted by this machine and matches the name")
        ElseIf r.trustedByOsStore Then
            parts.Add(
                "the certificate is trusted by this machine, but its name " &
                "does not match the server")
        Else
            parts.Add(
                If(r.selfSigned, "the certificate is self-signed and not trusted",
                   "the certificate is not trusted by this machine") &
                " — trust it here to get a validated connection")
        End If
        Return "TLS negotiated — " & String.Join("; ", parts) & "."
    End Function

    ''' <summary>
    ''' Runs one capture, chosen by provider. Returns Nothing when the
    ''' server presents no certificate that can be read.
    ''' </summary>
    Private Function ProbeCert(t As Target) As X509Certificate2
        ' Both names take the TDS path. Any other value returns Nothing.
        If t.p = "SQLServer" OrElse t.p = "SQLServerMDSE" Then
            Return CaptureSqlServer(t.host, t.port)
        ElseIf t.p = "PostgreSQL" Then
            Return CapturePostgres(t.host, t.port)
        ElseIf t.p = "MongoDB" Then
            Return CaptureRawTls(t.host, t.port)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' One server to reach: where it is and which TLS handshake it
    ''' speaks. Shared by the capture and the TLS test, so the two always
    ''' probe the same way.
    ''' </summary>
    Private Class Target
        Public p As String = ""
        Public host As String = ""
        Public instance As String = ""
        Public port As Integer
        Public supported As Boolean
    End Class

    Private Function ParseTarget(providerRaw As String, serverName As String,
                                 configuredPort As Integer) As Target
        Dim t As New Target()

        ' Every "_x_" is removed before the case-sensitive comparisons below, so the provider
        ' names must match exactly once it is removed.
        t.p = If(providerRaw, "").Replace("_x_", "")

        t.host = If(serverName, "").Trim()
        Dim p As Integer = configuredPort

        ' Split a suffix off the server name: "host,port" or
        ' "host\instance". The instance is kept aside and resolved only
        ' for SQL Server, because named instances are a SQL Server concept.
        If t.host.Contains(","c) Then
            Dim sp = t.host.Split(","c)
            t.host = sp(0).Trim()
            Dim parsed As Integer
            If Integer.TryParse(sp(1).Trim(), parsed) Then p = parsed
        ElseIf t.host.Contains("\"c) Then
            Dim sp = t.host.Split("\"c)
            t.host = sp(0).Trim()
            t.instance = sp(1).Trim()
        End If

        If String.Equals(t.host, "(local)", StringComparison.OrdinalIgnoreCase) Then
            t.host = "localhost"
        End If

        If t.p = "SQLServer" OrElse t.p = "SQLServerMDSE" Then
            t.supported = True
            ' Any port that is zero or negative falls back to 1433.
            t.port = If(p > 0 AndAlso p <> 1433, p, 1433)
            If t.instance <> "" Then
                ' A resolved instance port overrides the explicit port. If the Browser gives
                ' 0, the port chosen above stays. This lookup runs during parsing, so both
                ' test and capture can wait up to 3 s for it.
                Dim inst As Integer = ResolveInstancePort(t.host, t.instance)
                If inst > 0 Then t.port = inst
            End If
        ElseIf t.p = "PostgreSQL" Then
            t.supported = True
            t.port = If(p > 0, p, 5432)
        ElseIf t.p = "MongoDB" Then
            t.supported = True
            t.port = If(p > 0, p, 27017)
        End If

        Return t
    End Function

    ''' <summary>
    ''' Fetches the certificate the server presents and returns it as PEM
    ''' for the import path. That is the same path as a manual import, so
    ''' the format and the checks are shared. Returns no PEM when the
    ''' capture fails.
    ''' </summary>
    Friend Function Capture(providerRaw As String, serverName As String,
                            configuredPort As Integer) As CaptureResult
        Dim result As New CaptureResult()
        Try
            Dim t = ParseTarget(providerRaw, serverName, configuredPort)
            If Not t.supported Then
                result.message =
                    "Auto-capture isn't available for this provider yet — " &
                    "import the server's certificate instead."
                Return result
            End If

            Dim cert As X509Certificate2 = ProbeCert(t)
            If cert Is Nothing Then
                result.message =
                    "Could not fetch the server certificate — the server may " &
                    "be unreachable, not using TLS, or a named instance that " &
                    "couldn't be resolved. Import the certificate instead."
                Return result
            End If

            result.ok = True
            ' This is the raw server name, not the parsed host, so the result stays keyed the
            ' same way the caller names the server.
            result.host = serverName
            ' A newline is appended after the END line.
            result.certPem = New String(PemEncoding.Write(
                "CERTIFICATE".ToCharArray(), cert.RawData)) & Environment.NewLine
            result.subject = cert.Subject
            result.issuer = cert.Issuer
            result.notAfter = cert.NotAfter.ToString("yyyy-MM-dd")
            result.selfSigned = String.Equals(
                cert.Subject, cert.Issuer, StringComparison.OrdinalIgnoreCase)
            result.message = "Fetched the server certificate."
            cert.Dispose()
            Return result
        Catch ex As Exception
            result.message = "Capture failed: " & ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Looks up the TCP port of a SQL Server named instance through the
    ''' SQL Server Browser (UDP 1434). Returns 0 when it can't be found.
    ''' </summary>
    Private Function ResolveInstancePort(host As String, instance As String) As Integer
        Try
            Using udp As New UdpClient()
                ' When no reply comes, Receive throws after 3 s. The exception is caught and 0
                ' is returned.
                udp.Client.ReceiveTimeout = 3000
                Dim req As New List(Of Byte) From {&H4}
                req.AddRange(Encoding.ASCII.GetBytes(instance))
                Dim msg = req.ToArray()
                udp.Send(msg, msg.Length, host, 1434)
                Dim ep As New IPEndPoint(IPAddress.Any, 0)
                Dim reply = udp.Receive(ep)
                ' The first 3 bytes of the reply are skipped as a header, so a reply of 3
                ' bytes or fewer holds no fields.
                If reply Is Nothing OrElse reply.Length <= 3 Then Return 0

                ' The rest of the reply holds ";"-separated fields, with
                ' "tcp" followed by the port.
                Dim parts = Encoding.ASCII.GetString(reply, 3, reply.Length - 3).
                            Split(";"c)
                ' The loop stops one short of the end so parts(i + 1) always exists. For
                ' example, "...;tcp;1500;..." gives 1500.
                For i As Integer = 0 To parts.Length - 2
                    Dim port As Integer
                    If String.Equals(parts(i), "tcp", StringComparison.OrdinalIgnoreCase) AndAlso
                       Integer.TryParse(parts(i + 1).Trim(), port) Then
                        Return port
                    End If
                Next
            End Using
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' SQL Server speaks TDS. This sends a PRE-LOGIN and reads the
    ''' server's PRE-LOGIN reply. It then runs the TLS handshake through
    ''' TDS packets, with each TLS record wrapped in a packet of type 18.
    ''' The certificate is kept even if the handshake then fails.
    ''' </summary>
    Private Function CaptureSqlServer(host As String, port As Integer) As X509Certificate2
        Dim captured As X509Certificate2 = Nothing
        Dim client As New TcpClient()
        Try
            If Not client.ConnectAsync(host, port).Wait(7000) Then Return Nothing
            Dim ns As NetworkStream = client.GetStream()
            ' Without these timeouts a silent server would block forever. A timeout throws,
            ' and the exception is caught and turned into Nothing.
            ns.ReadTimeout = 7000
            ns.WriteTimeout = 7000

            ' The PRE-LOGIN exchange comes first, outside the TLS tunnel.
            ns.Write(BuildPreLogin(), 0, BuildPreLogin().Length)
            ' Only one reply packet is read, and its contents are ignored, so the server's
            ' encryption answer is never checked. The handshake is tried anyway. Reading it
            ' whole leaves the stream at the next packet boundary, where the tunnel starts.
            ReadTdsPayload(ns)

            Dim tunnel As New TdsTunnelStream(ns)
            Dim cb As RemoteCertificateValidationCallback =
                Function(s, cert, chain, sslErrors)
                    If cert IsNot Nothing Then
                        captured = New X509Certificate2(cert)
                    End If
                    Return True
                End Function
            Using ssl As New SslStream(tunnel, False, cb)
                Try
                    ' A handshake that fails after the server sent its certificate is
                    ' swallowed, and the copy taken in the callback is still returned.
                    ssl.AuthenticateAsClient(host)
                Catch
                End Try
            End Using
        Catch
        Finally
            Try
                client.Close()
            Catch
            End Try
        End Try
        Return captured
    End Function

    ''' <summary>
    ''' Builds a TDS PRE-LOGIN packet: a type-18 header, the version and
    ''' encryption options, and a terminator.
    ''' </summary>
    Private Function BuildPreLogin() As Byte()
        Dim opts As Byte() = {&H0, &H0, &HB, &H0, &H6,
                              &H1, &H0, &H11, &H0, &H1,
                              &HFF}
        Dim body As Byte() = {&H9, &H0, &H0, &H0, &H0, &H0, &H1}
        Dim data As New List(Of Byte)
        data.AddRange(opts)
        data.AddRange(body)
        ' The header counts itself. The 11 option bytes and 7 body bytes give total = 8 + 18 =
        ' 26, written as 0x00, 0x1A.
        Dim total As Integer = 8 + data.Count
        Dim pkt As New List(Of Byte) From {
            &H12, &H1, CByte((total >> 8) And &HFF), CByte(total And &HFF),
            &H0, &H0, &H0, &H0}
        pkt.AddRange(data)
        Return pkt.ToArray()
    End Function

    ''' <summary>
    ''' PostgreSQL: sends the 8-byte SSLRequest, then runs the TLS
    ''' handshake directly on the socket.
    ''' </summary>
    Private Function CapturePostgres(host As String, port As Integer) As X509Certificate2
        Dim captured As X509Certificate2 = Nothing
        Dim client As New TcpClient()
        Try
            If Not client.ConnectAsync(host, port).Wait(7000) Then Return Nothing
            Dim ns As NetworkStream = client.GetStream()
            ns.ReadTimeout = 7000
            ns.WriteTimeout = 7000
            Dim sslReq As Byte() = {&H0, &H0, &H0, &H8, &H4, &HD2, &H16, &H2F}
            ns.Write(sslReq, 0, sslReq.Length)
            ' ReadByte returns -1 at end-of-stream, which also fails the 'S' test.
            Dim reply As Integer = ns.ReadByte()
            If reply <> &H53 Then Return Nothing   ' Not 'S' — no SSL.
            ' TLS starts on the same socket right after the 'S', with nothing in between.
            captured = HandshakeCapture(ns, host)
        Catch
        Finally
            Try
                client.Close()
            Catch
            End Try
        End Try
        Return captured
    End Function

    ''' <summary>
    ''' A bare TLS port (MongoDB): the handshake runs on the raw socket
    ''' stream, with nothing sent first.
    ''' </summary>
    Private Function CaptureRawTls(host As String, port As Integer) As X509Certificate2
        Dim captured As X509Certificate2 = Nothing
        Dim client As New TcpClient()
        Try
            If Not client.ConnectAsync(host, port).Wait(7000) Then Return Nothing
            captured = HandshakeCapture(client.GetStream(), host)
        Catch
        Finally
            Try
                client.Close()
            Catch
            End Try
        End Try
        Return captured
    End Function

    ''' <summary>
    ''' The client-side handshake with an untrusted server, shared by the
    ''' providers that don't use TDS. It keeps the presented certificate
    ''' and accepts it without validating it (see the module note).
    ''' </summary>
    Private Function HandshakeCapture(stream As Stream, host As String) _
        As X509Certificate2

        Dim captured As X509Certificate2 = Nothing
        Dim cb As RemoteCertificateValidationCallback =
            Function(s, cert, chain, sslErrors)
                If cert IsNot Nothing Then
                    captured = New X509Certificate2(cert)
                End If
                Return True
            End Function
        ' Disposing the SslStream also disposes the stream under it. The client is still
        ' closed in the caller's Finally, inside its own Try.
        Using ssl As New SslStream(stream, False, cb)
            Try
                ssl.AuthenticateAsClient(host)
            Catch
                ' A failed handshake has still presented a certificate,
                ' which the callback has already kept.
            End Try
        End Using
        Return captured
    End Function

    ''' <summary>Reads exactly count bytes, or returns False at end-of-stream.</summary>
    Private Function ReadExact(s As Stream, buf As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            ' Read may return fewer bytes than asked for, so the loop continues until count is
            ' reached. 0 means the peer closed.
            Dim n As Integer = s.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Reads one TDS packet and returns its payload (empty on a short read).
    ''' </summary>
    Private Function ReadTdsPayload(s As Stream) As Byte()
        Dim hdr(7) As Byte
        If Not ReadExact(s, hdr, 8) Then Return Array.Empty(Of Byte)()
        ' The header length is big-endian in bytes 2 and 3 and counts the 8-byte header. For
        ' example, 0x01,0x00 is 256 in total, so 248 bytes of payload. A length of 8 or less
        ' gives an empty payload, which the tunnel treats as end-of-stream.
        Dim len As Integer = (CInt(hdr(2)) << 8 Or CInt(hdr(3))) - 8
        If len <= 0 Then Return Array.Empty(Of Byte)()
        Dim payload(len - 1) As Byte
        If Not ReadExact(s, payload, len) Then Return Array.Empty(Of Byte)()
        Return payload
    End Function

    ''' <summary>
    ''' Pass-through stream for the SQL Server branch. Each write from the
    ''' SslStream is wrapped in a TDS packet of type 18, and reads return
    ''' the payloads of the TDS packets that come back.
    ''' </summary>
    Private Class TdsTunnelStream
        Inherits Stream
        Private ReadOnly inner As Stream
        Private buf As Byte() = Array.Empty(Of Byte)()
        Private pos As Integer = 0
        Public Sub New(inner As Stream)
            Me.inner = inner
        End Sub
        Public Overrides Function Read(b As Byte(), off As Integer, count As Integer) As Integer
            ' Buffered payload is handed out first. A new packet is read only when the buffer
            ' is used up, so one TLS record spread over several packets reads as continuous
            ' bytes.
            If pos >= buf.Length Then
                buf = ReadTdsPayload(inner)
                pos = 0
                ' Returning 0 tells the SslStream the stream has ended, so a short or empty
                ' packet ends the handshake.
                If buf.Length = 0 Then Return 0
            End If
            Dim n As Integer = Math.Min(count, buf.Length - pos)
            Array.Copy(buf, pos, b, off, n)
            pos += n
            Return n
        End Function
        Public Overrides Sub Write(b As Byte(), off As Integer, count As Integer)
            ' Every write becomes exactly one packet. count must be 65527 or less, so that
            ' count + 8 fits the 16-bit length field.
            Dim total As Integer = 8 + count
            Dim pkt(total - 1) As Byte
            pkt(0) = &H12 : pkt(1) = &H1
            pkt(2) = CByte((total >> 8) And &HFF) : pkt(3) = CByte(total And &HFF)
            Array.Copy(b, off, pkt, 8, count)
            inner.Write(pkt, 0, total)
        End Sub
        Public Overrides Sub Flush()
            inner.Flush()
        End Sub
        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class

End Module
