Option Strict On

Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.AspNetCore.Mvc

Imports ZalreZo.CalraRen
Namespace CalraRen
Public Class CertControllerCore

    ' Fixed KDF parameters for the encrypted PKCS#8 round-trip used when a convert exports a private key
    ' (AES-256-CBC, SHA-256, 100k iterations). Hoisted so each request doesn't rebuild the param object.
    Private Shared ReadOnly s_pbe As New PbeParameters(PbeEncryptionAlgorithm.Aes256Cbc, HashAlgorithmName.SHA256, 100000)

    ' POST /api/v2/cert/inspect — open a certificate and report what's wrong with it. The session is
    ' required; an unauthenticated caller gets the standard 401. The certificate material may arrive as a
    ' file path, inline PEM, a PEM pair or a thumbprint in the machine or user store. PFX passwords are only
    ' accepted over the secure config port (isHttps).
    Public Shared Function InspectCertificate(session As WebRESTSession, req As CertInspectRequest, isHttps As Boolean) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        If req Is Nothing Then Return New BadRequestObjectResult("Missing request body.")

        Dim spec As New CertInspectSpec()
        spec.SourceKind = ParseSourceKind(req.sourceKind)
        spec.CertPath = If(req.certPath, "")
        spec.CertInline = If(req.certInline, "")
        spec.KeyPath = If(req.keyPath, "")
        spec.KeyInline = If(req.keyInline, "")
        spec.Thumbprint = If(req.thumbprint, "")
        ' Default to the machine store when the caller doesn't say otherwise.
        spec.StoreLocationMachine = Not String.Equals(req.storeLocation, "user", StringComparison.OrdinalIgnoreCase)
        spec.ExpectedRole = ParseRole(req.expectedRole)
        spec.ExpectedHost = If(req.expectedHost, "")
        spec.CheckChain = True

        ' Only PFX can carry a password. Refuse it over the unsecured config port — the operator can retry
        ' against the secure port.
        Dim hasPassword As Boolean = (spec.SourceKind = CertSourceKind.Pfx AndAlso Not String.IsNullOrEmpty(req.password))
        If hasPassword AndAlso Not isHttps Then
            Dim why As String = "Verifying a password-protected certificate requires a secure connection."
            Dim report As New CertReport With {
                .Present = False, .Ok = False, .PasswordStatus = CertPasswordStatus.NA}
            report.Findings.Add(New CertFinding With {
                .CodeName = "PASSWORD_OVER_HTTP", .Severity = CertSeverity.Warning, .What = why,
                .FirstFix = "Open the secure config port (HTTPS) and inspect again."})
            Return New OkObjectResult(report)
        End If

        If hasPassword Then spec.Password = req.password

        Return New OkObjectResult(CertInspector.Inspect(spec))
    End Function

    ' ----------- Certificate inventory (Certificate Authority page left panel) -----------
    ' GET /api/v2/cert/inventory — every certificate the service references, read-only. Gated on a live
    ' session; the collector gets the session's user and CryptPassword plus the optional network node / LDC filter.
    Public Shared Function Inventory(session As WebRESTSession, networknode As String, ldc As String) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Return New OkObjectResult(CertInventory.Collect(session.Username, session.CryptPassword, If(networknode, ""), If(ldc, "")))
    End Function

    ' GET /api/v2/cert/opcua/trustlist?store=rejected|trusted — list OPC UA certificates (rejected =
    ' pending approval; trusted = the trust list). Session-gated.
    Public Shared Function OpcuaTrustList(session As WebRESTSession, store As String) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim st As String = (If(store, "")).Trim().ToLowerInvariant()
        If st <> "rejected" AndAlso st <> "trusted" Then Return New BadRequestObjectResult("store must be 'rejected' or 'trusted'.")
        Return New OkObjectResult(ClassOPCUATrust.ListStore(st))
    End Function

    ' GET /api/v2/cert/server/trustlist?store=rejected|trusted — list the client certificates of the FENREVEL OPC UA
    ' server endpoint (rejected = pending approval; trusted = the trust list). Session-gated, like the client trustlist.
    Public Shared Function OpcuaServerTrustList(session As WebRESTSession, store As String) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim st As String = (If(store, "")).Trim().ToLowerInvariant()
        If st <> "rejected" AndAlso st <> "trusted" Then Return New BadRequestObjectResult("store must be 'rejected' or 'trusted'.")
        Return New OkObjectResult(ClassOPCUAServerTrust.ListStore(st))
    End Function

    ' POST /api/v2/cert/server/trustclient/{thumbprint} — accept (true) or revoke (false) an OPC UA client
    ' connecting to the FENREVEL OPC UA server by moving its certificate between the rejected and trusted stores.
    ' Session-gated.
    Public Shared Function OpcuaServerSetTrust(session As WebRESTSession, thumbprint As String, trust As Boolean) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim moved As Boolean = If(trust,
            ClassOPCUAServerTrust.MoveByThumbprint("rejected", "trusted", thumbprint),
            ClassOPCUAServerTrust.MoveByThumbprint("trusted", "rejected", thumbprint))
        ' Only audit when the move actually happened (same guard as OpcuaSetTrust).
        If moved Then
            If trust Then
                FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Update, thumbprint, "Trusted an OPC UA client on the FENREVEL OPC UA server (thumbprint " & thumbprint & ")", "rejected", "trusted")
            Else
                FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Update, thumbprint, "Untrusted an OPC UA client on the FENREVEL OPC UA server (thumbprint " & thumbprint & ")", "trusted", "rejected")
            End If
        End If
        Return New OkObjectResult(New With {.status = If(moved, "OK", "ERROR"), .moved = moved})
    End Function

    ' POST /api/v2/cert/server/trust — manually import an OPC UA client certificate and trust it immediately
    ' on the FENREVEL OPC UA server, bypassing the pending rejection. Session- and secure-gated.
    Public Shared Function OpcuaServerImport(session As WebRESTSession, req As CertTrustClientRequest, isHttps As Boolean) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim result As New CertTrustClientResult()
        If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.pem) Then
            result.ok = False : result.message = "Missing certificate."
            Return New OkObjectResult(result)
        End If
        If Not isHttps Then
            result.ok = False
            result.message = "Trusting a client changes who can connect to the OPC UA server, so it requires a secure (HTTPS) connection."
            Return New OkObjectResult(result)
        End If
        Try
            Dim cert As X509Certificate2 = ParsePublicCert(req.pem)
            If cert Is Nothing Then
                result.ok = False : result.message = "That doesn't look like a certificate. Paste a PEM (-----BEGIN CERTIFICATE-----) or upload a .der/.cer/.pem file."
                Return New OkObjectResult(result)
            End If
            Dim savedPath As String = ClassOPCUAServerTrust.ImportToTrusted(cert)
            Dim nm As String = CnOf(cert)
            cert.Dispose()
            If savedPath = "" Then
                result.ok = False : result.message = "Could not write the certificate into the OPC UA server's trusted store."
                Return New OkObjectResult(result)
            End If
            result.ok = True
            result.path = savedPath
            result.trustedCount = ClassOPCUAServerTrust.ListStore("trusted").Count
            result.message = "Trusted this client on the FENREVEL OPC UA server. It takes effect on the next connection."
            FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Add, nm, "Imported a trusted OPC UA client certificate on the FENREVEL OPC UA server", "", "")
        Catch ex As Exception
            result.ok = False : result.message = "Could not trust the client: " & ex.Message
        End Try
        Return New OkObjectResult(result)
    End Function

    ' POST /api/v2/cert/trustbroker — connect to a broker host:port, capture the server certificate it
    ' presents, pin the leaf to the pki at mqtt-trusted/<driverName>.pem, and return the saved path so the
    ' client can point "Server Certificate File" at it (caller Applies to commit). No chain validation runs
    ' during the handshake — we only read what the server offers, so a self-signed broker works.
    ' Session-gated, like the other cert-trust actions.
    Public Shared Function TrustBroker(session As WebRESTSession, req As CertTrustBrokerRequest) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        If req Is Nothing Then Return New BadRequestObjectResult("Missing request body.")
        Dim result As New CertTrustBrokerResult()
        Dim host As String = (If(req.host, "")).Trim()
        Dim port As Integer = req.port
        If host = "" OrElse port <= 0 OrElse port > 65535 Then
            result.ok = False
            result.message = "Enter a host and a port (1-65535)."
            Return New OkObjectResult(result)
        End If
        Dim sniName As String = If(String.IsNullOrWhiteSpace(req.serverName), host, req.serverName.Trim())

        ' Connect + TLS handshake, capturing whatever leaf cert the server presented.
        Dim captured As X509Certificate2 = Nothing
        Dim tcp As TcpClient = Nothing
        Try
            tcp = New TcpClient()
            If Not tcp.ConnectAsync(host, port).Wait(7000) Then
                result.ok = False : result.message = "No response from " & host & ":" & port.ToString() & " — host unreachable, port closed, or firewalled."
                Return New OkObjectResult(result)
            End If
            Dim cb As Global.System.Net.Security.RemoteCertificateValidationCallback = Function(sender, cert, chain, errors)
                                                                                     If cert IsNot Nothing Then captured = New X509Certificate2(cert)
                                                                                     Return True          ' accept everything — we only want the cert
                                                                                 End Function
            Using ssl As New SslStream(tcp.GetStream(), False, cb)
                If Not ssl.AuthenticateAsClientAsync(sniName).Wait(7000) Then
                    result.ok = False : result.message = "Connected, but the TLS handshake did not finish — this port may not speak TLS."
                    Return New OkObjectResult(result)
                End If
            End Using
        Catch ex As Exception
            result.ok = False : result.message = "Could not connect: " & ex.Message
            Return New OkObjectResult(result)
        Finally
            Try
                If tcp IsNot Nothing Then tcp.Close()
            Catch
            End Try
        End Try

        If captured Is Nothing Then
            result.ok = False : result.message = "The broker did not present a certificate."
            Return New OkObjectResult(result)
        End If

        ' Pin the leaf cert bytes to the pki for the driver — mqtt-trusted/<driverName>.pem.
        Try
            Dim pemText As String = New String(PemEncoding.Write("CERTIFICATE".ToCharArray(), captured.RawData)) & Environment.NewLine
            Dim trustDir As String = Path.Combine(FENREVELSystem.configFilesDir, "pki", "mqtt-trusted")
            Directory.CreateDirectory(trustDir)
            Dim baseName As String = SafeFileName2((If(req.driverName, "")).Trim())
            If baseName = "" Then baseName = "broker"
            Dim pemPath As String = Path.Combine(trustDir, baseName & ".pem")
            File.WriteAllText(pemPath, pemText)

            result.ok = True
            result.filePath = pemPath
            result.subject = captured.Subject
            result.issuer = captured.Issuer
            result.notAfter = captured.NotAfter.ToString("yyyy-MM-dd")
            result.selfSigned = String.Equals(captured.Subject, captured.Issuer, StringComparison.OrdinalIgnoreCase)
            result.message = "Captured the broker certificate — Server Certificate File was set to the pinned copy. Apply to trust this broker."
            Return New OkObjectResult(result)
        Catch ex As Exception
            result.ok = False : result.message = "Could not write the trusted-cert file: " & ex.Message
            Return New OkObjectResult(result)
        Finally
            captured.Dispose()
        End Try
    End Function

    ' ----------- Trusted database servers (Databases → Trust tab) -----------

    ' GET /api/v2/cert/db/trustlist — list captured/imported trusted database server certificates.
    Public Shared Function DbTrustList(session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Return New OkObjectResult(DbTrustStore.ListTrusted())
    End Function

    ' POST /api/v2/cert/db/untrust/{host} — remove a trusted database server cert.
    Public Shared Function DbTrustRemove(session As WebRESTSession, host As String) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        If String.IsNullOrWhiteSpace(host) Then Return New BadRequestObjectResult("Missing host.")
        DbTrustStore.RemoveTrusted(host.Trim())
        FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Delete, host.Trim(), "Stopped trusting database server certificate for " & host.Trim(), "trusted", "")
        Return New OkObjectResult(New With {.ok = True, .host = host.Trim()})
    End Function

    ' POST /api/v2/cert/db/trust — capture a database server's certificate (provider-aware), show who
    ' presented it, and trust it for that host. Session-gated, like the other captured-cert trust actions.
    Public Shared Function DbTrustCapture(session As WebRESTSession, req As DbTrustCaptureRequest) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.host) Then Return New BadRequestObjectResult("Missing host.")

        Dim host As String = req.host.Trim()
        Dim captured As DbCertCapture.CaptureResult = DbCertCapture.Capture(If(req.provider, ""), host, req.port)
        If captured Is Nothing OrElse Not captured.ok OrElse String.IsNullOrEmpty(captured.certPem) Then
            Dim reason As String = If(captured IsNot Nothing AndAlso captured.message <> "", captured.message, "Could not reach " & host & " or capture its certificate. Use Import instead.")
            Return New OkObjectResult(New With {.ok = False, .host = host, .message = reason})
        End If

        Try
            Dim savedPath As String = DbTrustStore.SaveTrusted(host, captured.certPem)
            FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Add, host, "Trusted database server certificate for " & host & " (captured)", "", "trusted")
            Return New OkObjectResult(New With {.ok = True, .host = host, .subject = captured.subject, .issuer = captured.issuer, .notAfter = captured.notAfter, .selfSigned = captured.selfSigned, .filePath = savedPath, .message = "Trusted " & host & " — connections to it now validate against this certificate."})
        Catch ex As Exception
            Return New OkObjectResult(New With {.ok = False, .host = host, .message = "Could not save the trusted certificate: " & ex.Message})
        End Try
    End Function

    ' POST /api/v2/cert/db/tlstest — TLS connection test for a database host.
    Public Shared Function DbTlsTest(session As WebRESTSession, req As DbTrustCaptureRequest) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.host) Then Return New BadRequestObjectResult("Missing host.")
        Return New OkObjectResult(DbCertCapture.TestTls(If(req.provider, ""), req.host.Trim(), req.port))
    End Function

    ' POST /api/v2/cert/db/import — manual path for a certificate that won't auto-capture: the user supplies the
    ' host and pastes/uploads the server's PEM certificate, which is validated, saved, and trusted for that host.
    Public Shared Function DbTrustImport(session As WebRESTSession, req As DbTrustImportRequest) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.host) OrElse String.IsNullOrWhiteSpace(req.pem) Then
            Return New BadRequestObjectResult("Provide a host and the certificate (PEM).")
        End If

        Dim host As String = req.host.Trim()
        Dim cert As X509Certificate2
        Try
            cert = X509Certificate2.CreateFromPem(req.pem)
        Catch
            Return New OkObjectResult(New With {.ok = False, .host = host, .message = "That doesn't look like a certificate. Paste a PEM block beginning with -----BEGIN CERTIFICATE-----."})
        End Try

        Using cert
            Try
                Dim pem As String = New String(PemEncoding.Write("CERTIFICATE".ToCharArray(), cert.RawData)) & Environment.NewLine
                Dim savedPath As String = DbTrustStore.SaveTrusted(host, pem)
                Dim subjectName As String = cert.Subject
                Dim issuerName As String = cert.Issuer
                Dim expiry As String = cert.NotAfter.ToString("yyyy-MM-dd")
                Dim selfSigned As Boolean = String.Equals(cert.Subject, cert.Issuer, StringComparison.OrdinalIgnoreCase)
                FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Add, host, "Trusted database server certificate for " & host & " (imported)", "", "trusted")
                Return New OkObjectResult(New With {.ok = True, .host = host, .subject = subjectName, .issuer = issuerName, .notAfter = expiry, .selfSigned = selfSigned, .filePath = savedPath, .message = "Trusted " & host & " — connections to it now validate against this certificate."})
            Catch ex As Exception
                Return New OkObjectResult(New With {.ok = False, .host = host, .message = "Could not save the trusted certificate: " & ex.Message})
            End Try
        End Using
    End Function

    ' POST /api/v2/cert/opcua/trust/{thumbprint} — accept (true — move rejected -> trusted) or revoke
    ' (false — move trusted -> rejected) an OPC UA certificate. Session-gated.
    Public Shared Function OpcuaSetTrust(session As WebRESTSession, thumbprint As String, trust As Boolean) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim moved As Boolean = If(trust,
            ClassOPCUATrust.MoveByThumbprint("rejected", "trusted", thumbprint),
            ClassOPCUATrust.MoveByThumbprint("trusted", "rejected", thumbprint))
        If moved Then
            If trust Then
                FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Update, thumbprint, "Trusted OPC UA server certificate (thumbprint " & thumbprint & ")", "rejected", "trusted")
            Else
                FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Update, thumbprint, "Untrusted OPC UA server certificate (thumbprint " & thumbprint & ")", "trusted", "rejected")
            End If
        End If
        Return New OkObjectResult(New With {.status = If(moved, "OK", "ERROR"), .moved = moved})
    End Function

    ' POST /api/v2/cert/convert — convert a certificate between PEM and PFX. Source is a PFX (file path, or the
    ' base64 bytes read client-side), a PEM pair, or a pasted PEM. Output: PEM (the public certificate plus the
    ' private key when the source carried one) or PFX (base64, packed with an optional password).
    ' Any password requires the secure config port.
    Public Shared Function ConvertCert(session As WebRESTSession, req As CertConvertRequest, isHttps As Boolean) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        If req Is Nothing Then Return New BadRequestObjectResult("Missing request body.")
        Dim result As New CertConvertResult()
        result.target = (If(req.target, "")).Trim().ToLowerInvariant()
        If result.target <> "pem" AndAlso result.target <> "pfx" Then
            result.ok = False : result.message = "target must be 'pem' or 'pfx'."
            Return New OkObjectResult(result)
        End If
        If (Not String.IsNullOrEmpty(req.password) OrElse Not String.IsNullOrEmpty(req.newPassword)) AndAlso Not isHttps Then
            result.ok = False : result.message = "Converting with a certificate password requires a secure (HTTPS) connection. Open the secure config port and try again."
            Return New OkObjectResult(result)
        End If

        Dim cert As X509Certificate2 = Nothing
        Try
            cert = LoadForConvert(req)
        Catch ex As Exception
            result.ok = False
            Dim decoded As String = CertInspector.DecodeException(ex)
            result.message = If(decoded <> "", decoded, "Could not read the certificate: " & ex.Message)
            Return New OkObjectResult(result)
        End Try
        If cert Is Nothing Then
            result.ok = False : result.message = "Could not read a certificate from the supplied input."
            Return New OkObjectResult(result)
        End If

        Using cert
            Try
                result.hadPrivateKey = cert.HasPrivateKey
                Dim baseName As String = SafeFileName(cert)
                If result.target = "pem" Then
                    ' Public certificate, plus the private key when the source carried one.
                    result.certPem = cert.ExportCertificatePem() & Environment.NewLine
                    If cert.HasPrivateKey Then result.keyPem = PrivateKeyPem(cert)
                    result.filename = baseName & ".pem"
                Else
                    Dim pfxBytes As Byte() = cert.Export(X509ContentType.Pfx, If(req.newPassword, ""))
                    result.pfxBase64 = Convert.ToBase64String(pfxBytes)
                    result.filename = baseName & ".pfx"
                End If
                result.ok = True
                If result.target = "pfx" AndAlso Not result.hadPrivateKey Then
                    result.message = "Converted, but the source had no private key — the .pfx contains the public certificate only."
                End If
            Catch ex As Exception
                result.ok = False : result.message = "Could not convert the certificate: " & ex.Message
            End Try
        End Using
        Return New OkObjectResult(result)
    End Function

    ' Loads the source certificate (with its private key when it has one) for the convert, from a PFX, a PEM
    ' pair, a pasted PEM, or raw bytes. Exportable key storage so the PFX export / PEM key export can copy it.
    Private Shared Function LoadForConvert(req As CertConvertRequest) As X509Certificate2
        Dim kind As String = (If(req.sourceKind, "")).Trim().ToLowerInvariant()
        If kind = "pfx" Then
            Dim bytes As Byte() = If(Not String.IsNullOrEmpty(req.certInline), Convert.FromBase64String(req.certInline.Trim()), File.ReadAllBytes(req.certPath))
            Return New X509Certificate2(bytes, If(req.password, ""), X509KeyStorageFlags.Exportable)
        End If

        ' PEM: a public cert, optionally plus its private key — either in the same text (a bundle) or in the
        ' key field. A cert with a key is round-tripped through PFX bytes so it loads with an exportable key.
        Dim certPem As String = If(Not String.IsNullOrEmpty(req.certInline), req.certInline, If(Not String.IsNullOrEmpty(req.certPath), File.ReadAllText(req.certPath), ""))
        Dim keyPem As String = If(Not String.IsNullOrEmpty(req.keyInline), req.keyInline, If(Not String.IsNullOrEmpty(req.keyPath), File.ReadAllText(req.keyPath), ""))
        If certPem.Contains("BEGIN CERTIFICATE") Then
            Dim pfxBytes As Byte()
            If certPem.Contains("PRIVATE KEY") Then
                Using withKey As X509Certificate2 = X509Certificate2.CreateFromPem(certPem, certPem)
                    pfxBytes = withKey.Export(X509ContentType.Pfx)
                End Using
            ElseIf keyPem.Contains("PRIVATE KEY") Then
                Using withKey As X509Certificate2 = X509Certificate2.CreateFromPem(certPem, keyPem)
                    pfxBytes = withKey.Export(X509ContentType.Pfx)
                End Using
            Else
                Return X509Certificate2.CreateFromPem(certPem)      ' public certificate only
            End If
            Return New X509Certificate2(pfxBytes, "", X509KeyStorageFlags.Exportable)
        End If

        ' Raw DER (or other binary) bytes carried as base64 in the fallback field.
        Dim raw As Byte() = Convert.FromBase64String(certPem.Trim())
        Return New X509Certificate2(raw, If(req.password, ""), X509KeyStorageFlags.Exportable)
    End Function

    ' Unencrypted PKCS#8 private-key PEM. The key is round-tripped through an encrypted PKCS#8 blob into a fresh
    ' key object, so it can be exported even when the platform key doesn't allow a plaintext export.
    Private Shared Function PrivateKeyPem(cert As X509Certificate2) As String
        Dim pwd As Char() = "fenrevel-cvt".ToCharArray()
        Dim keyBytes As Byte() = Nothing
        Using rsaKey As RSA = cert.GetRSAPrivateKey()
            If rsaKey IsNot Nothing Then
                Dim encrypted As Byte() = rsaKey.ExportEncryptedPkcs8PrivateKey(pwd, s_pbe)
                Using exportable As RSA = RSA.Create()
                    Dim bytesRead As Integer
                    exportable.ImportEncryptedPkcs8PrivateKey(pwd, encrypted, bytesRead)
                    keyBytes = exportable.ExportPkcs8PrivateKey()
                End Using
            End If
        End Using
        If keyBytes Is Nothing Then
            Using ecKey As ECDsa = cert.GetECDsaPrivateKey()
                If ecKey IsNot Nothing Then
                    Dim encrypted As Byte() = ecKey.ExportEncryptedPkcs8PrivateKey(pwd, s_pbe)
                    Using exportable As ECDsa = ECDsa.Create()
                        Dim bytesRead As Integer
                        exportable.ImportEncryptedPkcs8PrivateKey(pwd, encrypted, bytesRead)
                        keyBytes = exportable.ExportPkcs8PrivateKey()
                    End Using
                End If
            End Using
        End If
        If keyBytes Is Nothing Then Return ""
        Return New String(PemEncoding.Write("PRIVATE KEY".ToCharArray(), keyBytes)) & Environment.NewLine
    End Function

    ' Certificate Common Name as a safe filename base (the convert names its .pem/.pfx after it).
    Private Shared Function SafeFileName(cert As X509Certificate2) As String
        Dim cn As String = cert.GetNameInfo(X509NameType.SimpleName, False)
        If String.IsNullOrWhiteSpace(cn) Then cn = "certificate"
        For Each ch As Char In IO.Path.GetInvalidFileNameChars()
            cn = cn.Replace(ch, "_"c)
        Next
        Return cn
    End Function

    ' POST /api/v2/cert/csr — generate a certificate signing request (PKCS#10) + a fresh RSA private key. The
    ' key is returned in the response for download; nothing is written to the config/cert store here.
    ' Session- and secure-gated: a private key travels in the response, so require the secure config port
    ' (mirrors ConvertCert). The downloaded .key is plaintext PKCS#8.
    Public Shared Function GenerateCsr(session As WebRESTSession, req As CertCsrRequest, isHttps As Boolean) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        If req Is Nothing Then Return New BadRequestObjectResult("Missing request body.")
        Dim result As New CertCsrResult()
        If Not isHttps Then
            result.ok = False
            result.message = "Generating a signing request creates a private key, so it requires a secure (HTTPS) connection. Open the secure config port and try again."
            Return New OkObjectResult(result)
        End If

        Dim cn As String = (If(req.commonName, "")).Trim()
        If cn = "" Then
            result.ok = False : result.message = "A Common Name (CN) is required — usually the DNS name or IP clients use to reach FENREVEL."
            Return New OkObjectResult(result)
        End If
        Dim keyBits As Integer = If(req.keySize = 4096, 4096, 2048)

        Try
            Using key As RSA = RSA.Create(keyBits)
                Dim csr As New CertificateRequest(BuildDn(req), key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)

                ' Subject Alternative Names — the DNS names / IPs clients use. Modern clients ignore the CN, so a
                ' caller should include at least the hostname here. An IP literal goes to AddIpAddress.
                If req.sans IsNot Nothing AndAlso req.sans.Length > 0 Then
                    Dim sanBuilder As New SubjectAlternativeNameBuilder()
                    Dim any As Boolean = False
                    For Each entry As String In req.sans
                        Dim v As String = (If(entry, "")).Trim()
                        If v = "" Then Continue For
                        Dim ip As IPAddress = Nothing
                        If IPAddress.TryParse(v, ip) Then sanBuilder.AddIpAddress(ip) Else sanBuilder.AddDnsName(v)
                        any = True
                    Next
                    If any Then csr.CertificateExtensions.Add(sanBuilder.Build(False))
                End If

                ' End-entity usage: signature + key encipherment, server & client auth, so the same cert
                ' covers a listener and a client identity alike.
                csr.CertificateExtensions.Add(New X509KeyUsageExtension(
                    X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment, False))
                csr.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(
                    New OidCollection() From {New Oid("1.3.6.1.5.5.7.3.1"), New Oid("1.3.6.1.5.5.7.3.2")}, False))

                result.csrPem = New String(PemEncoding.Write("CERTIFICATE REQUEST".ToCharArray(), csr.CreateSigningRequest())) & Environment.NewLine
                result.keyPem = New String(PemEncoding.Write("PRIVATE KEY".ToCharArray(), key.ExportPkcs8PrivateKey())) & Environment.NewLine
                result.filename = SafeFileName2(cn)
                result.ok = True
            End Using
            FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Add, cn, "Generated a certificate signing request + private key for CN=" & cn & " (" & keyBits.ToString() & "-bit RSA)", "", "")
        Catch ex As Exception
            result.ok = False : result.message = "Could not generate the request: " & ex.Message
        End Try
        Return New OkObjectResult(result)
    End Function

    ' POST /api/v2/cert/selfsign — create a self-signed certificate + RSA key on the server.
    ' kind="server" → a broker/service identity (serverAuth EKU, plus localhost/loopback SANs);
    ' otherwise → a client identity (clientAuth EKU). The subject CN is the identity. The certificate is saved
    ' under configFilesDir/pki as <name>.pfx (protected by a generated password, returned in the response)
    ' and <name>.cer (public certificate PEM). Session- and secure-gated, like the CSR flow.
    Public Shared Function GenerateSelfSigned(session As WebRESTSession, req As CertSelfSignRequest, isHttps As Boolean) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim result As New CertSelfSignResult()
        If req Is Nothing Then
            result.ok = False : result.message = "Missing request body."
            Return New OkObjectResult(result)
        End If
        ' Minting a certificate creates a private key — same rule as the CSR flow: require the config port.
        If Not isHttps Then
            result.ok = False
            result.message = "Creating a certificate mints a private key, so it requires a secure (HTTPS) connection. Open the secure config port and try again."
            Return New OkObjectResult(result)
        End If

        Dim cn As String = (If(req.commonName, "")).Trim()
        If cn = "" Then
            result.ok = False
            result.message = "A name is required — the broker's hostname/IP for a server certificate, or an identity name for a client certificate."
            Return New OkObjectResult(result)
        End If
        Dim isServer As Boolean = String.Equals((If(req.kind, "")).Trim(), "server", StringComparison.OrdinalIgnoreCase)
        Dim keyBits As Integer = If(req.keySize = 4096, 4096, 2048)
        Dim years As Integer = req.validityYears
        If years < 1 Then years = 10
        If years > 30 Then years = 30

        Dim sanSink As New List(Of String)()
        Try
            Using key As RSA = RSA.Create(keyBits)
                Dim csr As New CertificateRequest("CN=" & EscapeDn(cn), key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)

                ' End-entity certificate: CA:FALSE basic constraint.
                csr.CertificateExtensions.Add(New X509BasicConstraintsExtension(False, False, 0, False))
                csr.CertificateExtensions.Add(New X509KeyUsageExtension(
                    X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment, False))
                csr.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(
                    New OidCollection() From {New Oid(If(isServer, "1.3.6.1.5.5.7.3.1", "1.3.6.1.5.5.7.3.2"))}, False))  ' serverAuth / clientAuth
                Dim sanBuilder As New SubjectAlternativeNameBuilder()
                If req.sans IsNot Nothing Then
                    For Each s As String In req.sans : AddSanValue(sanBuilder, s, sanSink) : Next
                End If
                If isServer Then
                    ' Always carry the name and the loopback names in a server cert, so name validation succeeds
                    ' for the chosen hostname and for local connections.
                    AddSanValue(sanBuilder, cn, sanSink)
                    AddSanValue(sanBuilder, "localhost", sanSink)
                    AddSanValue(sanBuilder, "127.0.0.1", sanSink)
                    AddSanValue(sanBuilder, "::1", sanSink)
                End If
                If sanSink.Count > 0 Then csr.CertificateExtensions.Add(sanBuilder.Build(False))

                ' Small clock-skew guard: backdate the start by a day.
                Using cert As X509Certificate2 = csr.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(years))
                    Dim pkiDir As String = Path.Combine(FENREVELSystem.configFilesDir, "pki")
                    Directory.CreateDirectory(pkiDir)

                    ' Determine the base filename for the new certificate files.
                    Dim baseName As String = SafeFileName2((If(req.basename, "")).Trim())
                    If baseName = "" Then baseName = SafeFileName2(cn)
                    If baseName = "" Then baseName = "fenrevel-selfsigned" ' Fallback

                    Dim pfxPassword As String = NewCertPassword()
                    Dim pfxBytes As Byte() = cert.Export(X509ContentType.Pfx, pfxPassword)
                    Dim pfxPath As String = Path.Combine(pkiDir, baseName & ".pfx")
                    File.WriteAllBytes(pfxPath, pfxBytes)
                    Dim certPem As String = New String(PemEncoding.Write("CERTIFICATE".ToCharArray(), cert.RawData)) & Environment.NewLine
                    Dim cerPath As String = Path.Combine(pkiDir, baseName & ".cer")
                    File.WriteAllText(cerPath, certPem)

                    result.ok = True
                    result.pfxPath = pfxPath
                    result.pfxPassword = pfxPassword
                    result.publicCertPath = cerPath
                    result.publicCertPem = certPem
                    result.subject = cert.Subject
                    result.sans = sanSink.ToArray()
                    result.notBefore = cert.NotBefore.ToString("yyyy-MM-dd")
                    result.notAfter = cert.NotAfter.ToString("yyyy-MM-dd")
                    result.thumbprint = cert.Thumbprint
                    result.sha256 = cert.GetCertHashString(HashAlgorithmName.SHA256)
                    result.keySize = keyBits
                    result.message = If(isServer,
                        "Created a self-signed server certificate. Clients must trust it — they can with ""Trust this broker"".",
                        "Created a self-signed client certificate. Register the public certificate (" & Path.GetFileName(cerPath) & ") with the broker so it accepts this client.")
                End Using
            End Using
            FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Add, cn, "Generated a self-signed " & If(isServer, "server", "client") & " certificate for """ & cn & """ (" & keyBits.ToString() & "-bit RSA)", "", "")
        Catch ex As Exception
            result.ok = False : result.message = "Could not create the certificate: " & ex.Message
        End Try
        Return New OkObjectResult(result)
    End Function

    ' Add one hostname-or-IP value to the SAN builder, de-duplicated case-insensitively; returns True when
    ' it was newly added. Empty/null values are ignored.
    Private Shared Function AddSanValue(san As SubjectAlternativeNameBuilder, v As String, sink As List(Of String)) As Boolean
        Dim s As String = If(v, "").Trim()
        If s = "" Then Return False
        For Each existing As String In sink
            If String.Equals(existing, s, StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Dim ip As IPAddress = Nothing
        If IPAddress.TryParse(s, ip) Then san.AddIpAddress(ip) Else san.AddDnsName(s)
        sink.Add(s)
        Return True
    End Function

    ' POST /api/v2/cert/trustclient — trust an MQTT broker client certificate: save the client's public cert
    ' to the broker's trusted clients, so the broker accepts that client (mutual TLS). The cert arrives as PEM
    ' or base64. Public cert only. Session- and secure-gated.
    Public Shared Function TrustClientOnBroker(session As WebRESTSession, req As CertTrustClientRequest, isHttps As Boolean) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim result As New CertTrustClientResult()
        If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.pem) Then
            result.ok = False : result.message = "Missing certificate."
            Return New OkObjectResult(result)
        End If
        If Not isHttps Then
            result.ok = False
            result.message = "Trusting a client changes who can connect to the broker, so it requires a secure (HTTPS) connection."
            Return New OkObjectResult(result)
        End If
        Try
            Dim cert As X509Certificate2 = ParsePublicCert(req.pem)  ' PEM or base64 DER / PKCS#12
            If cert Is Nothing Then
                result.ok = False : result.message = "That doesn't look like a certificate. Paste a PEM (-----BEGIN CERTIFICATE-----) or upload a .cer/.pem file."
                Return New OkObjectResult(result)
            End If
            Dim name As String = (If(req.name, "")).Trim()
            ' No provided name — label the trusted PEM by the cert's own Common Name.
            If name = "" Then name = CnOf(cert)
            Dim pem As String = New String(PemEncoding.Write("CERTIFICATE".ToCharArray(), cert.RawData)) & Environment.NewLine
            cert.Dispose()
            ' The first trusted client turns mutual TLS on at the next restart; detect that transition to flag the restart.
            Dim wasEmpty As Boolean = MqttBrokerClientTrust.TrustedThumbprints().Count = 0
            Dim savedPath As String = MqttBrokerClientTrust.AddClientCertPem(name, pem)
            Dim nowCount As Integer = MqttBrokerClientTrust.TrustedThumbprints().Count
            result.ok = True
            result.path = savedPath
            result.trustedCount = nowCount
            result.requiresRestart = wasEmpty
            result.message = If(wasEmpty,
                "Trusted this client on the FENREVEL MQTT Broker. This is the first trusted client, so mutual TLS turns on — restart the broker (or the service) for it to take effect.",
                "Trusted this client on the FENREVEL MQTT Broker (" & nowCount.ToString() & " trusted clients).")
            FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Add, name, "Trusted a client certificate on the FENREVEL MQTT Broker (mutual TLS)", "", "")
        Catch ex As Exception
            result.ok = False : result.message = "Could not trust the client: " & ex.Message
        End Try
        Return New OkObjectResult(result)
    End Function

    ' GET /api/v2/cert/trustedclients — the trusted MQTT broker clients. Session-gated.
    Public Shared Function ListTrustedClients(session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Return New OkObjectResult(New With {.clients = MqttBrokerClientTrust.ListTrusted()})
    End Function

    ' POST /api/v2/cert/untrustclient — remove a trusted MQTT broker client by id. Like trusting, this changes
    ' who can connect to the broker, so it needs a secure (HTTPS) connection. When this empties the trusted set
    ' the broker drops mutual TLS on its next restart; say so.
    Public Shared Function UntrustClient(session As WebRESTSession, req As CertUntrustClientRequest, isHttps As Boolean) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim result As New CertUntrustClientResult()
        If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.id) Then
            result.ok = False : result.message = "Missing client id."
            Return New OkObjectResult(result)
        End If
        If Not isHttps Then
            result.ok = False
            result.message = "Removing a trusted client changes who can connect to the broker, so it requires a secure (HTTPS) connection."
            Return New OkObjectResult(result)
        End If

        Dim removed As Boolean = MqttBrokerClientTrust.RemoveTrusted(req.id)
        Dim remaining As Integer = MqttBrokerClientTrust.TrustedThumbprints().Count
        result.ok = removed
        result.trustedCount = remaining
        result.emptied = (remaining = 0)
        If removed Then
            result.message = If(remaining = 0,
                "Removed. No trusted clients remain — mutual TLS turns OFF on the next broker restart (the broker stops requiring client certificates).",
                "Removed the trusted client (" & remaining.ToString() & " remaining). It can no longer connect over mutual TLS.")
            FENREVELConfig.EmitCertificateAction(session.Username, AuditOp.Delete, req.id, "Removed a trusted client certificate from the FENREVEL MQTT Broker (mutual TLS)", "", "")
        Else
            result.message = "That trusted client was not found (already removed?)."
        End If
        Return New OkObjectResult(result)
    End Function

    ' Parse client certificate text: PEM text first, then raw base64 (DER or PKCS#12).
    ' Returns Nothing if unparseable.
    Private Shared Function ParsePublicCert(text As String) As X509Certificate2
        Dim t As String = (If(text, "")).Trim()
        If t = "" Then Return Nothing
        Try
            If t.IndexOf("BEGIN CERTIFICATE", StringComparison.OrdinalIgnoreCase) >= 0 Then Return X509Certificate2.CreateFromPem(t)
        Catch
        End Try
        Try
            Dim raw As Byte() = Convert.FromBase64String(t.Replace(vbCr, "").Replace(vbLf, "").Replace(" ", "").Trim())
            Return New X509Certificate2(raw)
        Catch
        End Try
        Return Nothing
    End Function

    Private Shared Function CnOf(cert As X509Certificate2) As String
        Try
            Dim cn As String = cert.GetNameInfo(X509NameType.SimpleName, False)
            If Not String.IsNullOrWhiteSpace(cn) Then Return cn
        Catch
        End Try
        Return cert.Subject
    End Function

    ' Host names and IP addresses of this machine, offered as SAN suggestions for a certificate request.
    Public Shared Function HostNames(session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim result As New CertHostNamesResult()
        Dim names As New List(Of String)()
        Dim ips As New List(Of String)()
        Try
            ' Machine host name.
            Dim host As String = Dns.GetHostName()
            If Not String.IsNullOrWhiteSpace(host) Then names.Add(host)
            ' Fully qualified name, when it differs from the host name.
            Try
                Dim fqdn As String = Dns.GetHostEntry(host).HostName
                If Not String.IsNullOrWhiteSpace(fqdn) AndAlso
                   Not names.Exists(Function(n) String.Equals(n, fqdn, StringComparison.OrdinalIgnoreCase)) Then names.Add(fqdn)
            Catch   ' resolver hiccup — keep the plain host name.
            End Try
            ' Every IPv4 and IPv6 address of the host, skipping link-local IPv6.
            For Each addr As IPAddress In Dns.GetHostAddresses(host)
                If addr.AddressFamily = AddressFamily.InterNetwork OrElse addr.AddressFamily = AddressFamily.InterNetworkV6 Then
                    Dim s As String = addr.ToString()
                    If Not addr.IsIPv6LinkLocal AndAlso Not ips.Contains(s) Then ips.Add(s)
                End If
            Next
        Catch   ' stay on the names/ips collected so far.
        End Try
        result.names = names.ToArray()
        result.ips = ips.ToArray()
        Return New OkObjectResult(result)
    End Function

    ' Hex-encoded random password (16 bytes = 32 hex chars) from RandomNumberGenerator, used to protect a
    ' self-signed certificate's .pfx.
    Private Shared Function NewCertPassword() As String
        Dim bytes(15) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Return Convert.ToHexString(bytes)
    End Function

    ' Distinguished name from the CSR fields, most significant first: the form the CertificateRequest
    ' subject string expects.
    Private Shared Function BuildDn(req As CertCsrRequest) As String
        Dim parts As New List(Of String)()
        parts.Add("CN=" & EscapeDn(req.commonName))
        If Not String.IsNullOrWhiteSpace(req.organization) Then parts.Add("O=" & EscapeDn(req.organization))
        If Not String.IsNullOrWhiteSpace(req.orgUnit) Then parts.Add("OU=" & EscapeDn(req.orgUnit))
        If Not String.IsNullOrWhiteSpace(req.locality) Then parts.Add("L=" & EscapeDn(req.locality))
        If Not String.IsNullOrWhiteSpace(req.state) Then parts.Add("S=" & EscapeDn(req.state))
        If Not String.IsNullOrWhiteSpace(req.country) Then parts.Add("C=" & EscapeDn(req.country.Trim()))
        Return String.Join(", ", parts)
    End Function

    ' Escape a DN attribute value: quote it so comma, equals and other separators stay literal; an embedded quote is doubled.
    Private Shared Function EscapeDn(s As String) As String
        Return """" & (If(s, "")).Trim().Replace("""", """""") & """"
    End Function

    ' Filename base with every invalid filename character replaced by "_".
    Private Shared Function SafeFileName2(cn As String) As String
        Dim name As String = cn
        For Each ch As Char In IO.Path.GetInvalidFileNameChars()
            name = name.Replace(ch, "_"c)
        Next
        Return name
    End Function

    ' GET /api/v2/cert/store — enumerate certs in the machine's certificate stores for selection dropdowns:
    ' LocalMachine\My, LocalMachine\WebHosting and CurrentUser\My, each skipped when the store can't be
    ' opened. Windows only; elsewhere the list is empty.
    Public Shared Function CertStore(session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim items As New List(Of Object)()
        If Not FENREVELSystem.WinOS Then Return New OkObjectResult(items)
        AddStoreCerts(items, "My", StoreLocation.LocalMachine, "LocalMachine\My")
        AddStoreCerts(items, "WebHosting", StoreLocation.LocalMachine, "LocalMachine\WebHosting")
        AddStoreCerts(items, "My", StoreLocation.CurrentUser, "CurrentUser\My")
        Return New OkObjectResult(items)
    End Function

    ' Append every readable cert in one opened store; silent no-op when the store/permission is unavailable.
    ' thumbprint = SHA-1 hex string; notAfter in "o" round-trip format.
    Private Shared Sub AddStoreCerts(items As List(Of Object), storeName As String, loc As StoreLocation, label As String)
        Try
            Using store As New X509Store(storeName, loc)
                store.Open(OpenFlags.OpenExistingOnly)
                For Each c As X509Certificate2 In store.Certificates
                    items.Add(New With {
                        .subject = c.GetNameInfo(X509NameType.SimpleName, False),
                        .issuer = c.GetNameInfo(X509NameType.SimpleName, True),
                        .thumbprint = c.Thumbprint, .notAfter = c.NotAfter.ToString("o"), .hasPrivateKey = c.HasPrivateKey, .store = label})
                Next
            End Using
        Catch
            ' store not openable (e.g. WebHosting absent, no CurrentUser hive) — skip silently
        End Try
    End Sub

    ' POST /api/v2/cert/probe — TLS connectivity test: connect to host:port, run a full TLS handshake and
    ' report the negotiated protocol, cipher, the certificate the server presented, whether this machine
    ' trusts its chain, and whether it is valid for the host. A host that can't be reached or doesn't speak
    ' TLS is reported as a result (ok=True), not an HTTP error — only a bad argument is a 4xx. Session-gated.
    Public Shared Function CertProbe(session As WebRESTSession, req As CertProbeRequest) As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        If req Is Nothing Then Return New BadRequestObjectResult("Missing request body.")
        Dim result As New CertProbeResult()
        result.host = (If(req.host, "")).Trim()
        result.port = req.port
        If result.host = "" OrElse req.port <= 0 OrElse req.port > 65535 Then
            result.ok = False : result.message = "Enter a host and a port (1-65535)."
            Return New OkObjectResult(result)
        End If
        Dim sniName As String = If(String.IsNullOrWhiteSpace(req.serverName), result.host, req.serverName.Trim())
        result.serverName = sniName
        Dim budget As Integer = If(req.timeoutMs > 0 AndAlso req.timeoutMs <= 20000, req.timeoutMs, 7000)

        Dim serverCert As X509Certificate2 = Nothing
        Dim policyErrors As SslPolicyErrors = SslPolicyErrors.None
        Dim chainStatuses As New List(Of String)()
        Dim tcp As TcpClient = Nothing
        Try
            tcp = New TcpClient()
            If Not tcp.ConnectAsync(result.host, result.port).Wait(budget) Then
                result.ok = True : result.connected = False
                result.message = "No response from " & result.host & ":" & result.port.ToString() & " within " & (budget \ 1000).ToString() & "s — host unreachable, port closed, or blocked by a firewall."
                Return New OkObjectResult(result)
            End If
            result.connected = True
            Dim cb As Global.System.Net.Security.RemoteCertificateValidationCallback = Function(sender, cert, chain, errors)
                                                                                     policyErrors = errors
                                                                                     If cert IsNot Nothing Then serverCert = New X509Certificate2(cert)
                                                                                     If chain IsNot Nothing Then
                                                                                         For Each cs As X509ChainStatus In chain.ChainStatus
                                                                                             If cs.Status <> X509ChainStatusFlags.NoError Then chainStatuses.Add(cs.Status.ToString())
                                                                                         Next
                                                                                     End If
                                                                                     Return True          ' accept everything — we only want the server's posture
                                                                                 End Function
            Using ssl As New SslStream(tcp.GetStream(), False, cb)
                If Not ssl.AuthenticateAsClientAsync(sniName).Wait(budget) Then
                    result.ok = True : result.tlsCompleted = False
                    result.message = "Connected to the port, but the TLS handshake did not finish in time. This port may not speak TLS, or it expects a different protocol."
                    Return New OkObjectResult(result)
                End If
                result.tlsCompleted = True
                result.tlsProtocol = ssl.SslProtocol.ToString()
                result.cipher = ssl.CipherAlgorithm.ToString() & " " & ssl.CipherStrength.ToString() & "-bit"
            End Using
        Catch ex As Exception
            Dim inner As Exception = ex
            Dim aggregate As AggregateException = TryCast(ex, AggregateException)
            If aggregate IsNot Nothing Then inner = aggregate.GetBaseException()
            result.ok = True : result.tlsCompleted = False
            If result.connected Then
                result.message = "TCP connected, but TLS failed: " & inner.Message & " (the port may not use TLS, or the server may require a client certificate)."
            Else
                result.message = "Could not connect: " & inner.Message
            End If
            If serverCert IsNot Nothing Then serverCert.Dispose()
            Return New OkObjectResult(result)
        Finally
            If tcp IsNot Nothing Then tcp.Close()
        End Try

        ' Posture analysis on what the handshake exposed.
        result.trustedByThisMachine = (policyErrors And SslPolicyErrors.RemoteCertificateChainErrors) = 0 AndAlso
                                      (policyErrors And SslPolicyErrors.RemoteCertificateNotAvailable) = 0
        result.nameMatches = (policyErrors And SslPolicyErrors.RemoteCertificateNameMismatch) = 0
        result.chainStatus = chainStatuses.ToArray()
        If (policyErrors And SslPolicyErrors.RemoteCertificateNotAvailable) <> 0 Then result.issues.Add("The server presented no certificate.")
        If (policyErrors And SslPolicyErrors.RemoteCertificateNameMismatch) <> 0 Then result.issues.Add("The certificate is not valid for """ & sniName & """ (name/SAN mismatch).")
        If (policyErrors And SslPolicyErrors.RemoteCertificateChainErrors) <> 0 Then result.issues.Add("The certificate chain is not trusted by this machine" & If(chainStatuses.Count > 0, " (" & String.Join(", ", chainStatuses) & ").", "."))

        ' The presented certificate is returned as PEM and run through the same inspector as an imported cert,
        ' checked as a peer CA anchor for the probed host name.
        If serverCert IsNot Nothing Then
            Try
                Dim certPemText As String = New String(PemEncoding.Write("CERTIFICATE".ToCharArray(), serverCert.RawData)) & Environment.NewLine
                result.certPem = certPemText
                Dim probeSpec As New CertInspectSpec()
                probeSpec.SourceKind = CertSourceKind.PemInline
                probeSpec.CertInline = certPemText
                probeSpec.ExpectedHost = sniName
                probeSpec.ExpectedRole = CertExpectedRole.PeerCaAnchor
                probeSpec.CheckChain = True
                result.report = CertInspector.Inspect(probeSpec)
            Catch
                ' A malformed/unreadable presented cert must not sink the probe — just omit the report section.
            End Try
            serverCert.Dispose()
        End If

        result.ok = True
        If result.tlsCompleted Then
            If result.trustedByThisMachine AndAlso result.nameMatches Then
                result.message = "TLS OK — " & result.tlsProtocol & ", certificate trusted and valid for """ & sniName & """."
            ElseIf result.issues.Count > 0 Then
                result.message = "TLS handshake completed, but: " & String.Join(" ", result.issues)
            Else
                result.message = "TLS handshake completed."
            End If
        End If
        Return New OkObjectResult(result)
    End Function


    ' Source kind from the request; anything unrecognised is a public certificate.
    Private Shared Function ParseSourceKind(s As String) As CertSourceKind
        Select Case (If(s, "")).Trim().ToLowerInvariant()
            Case "pfx" : Return CertSourceKind.Pfx
            Case "pempair" : Return CertSourceKind.PemPair
            Case "peminline" : Return CertSourceKind.PemInline
            Case "thumbprint" : Return CertSourceKind.Thumbprint
            Case Else : Return CertSourceKind.PublicCert
        End Select
    End Function

    Private Shared Function ParseRole(s As String) As CertExpectedRole
        Select Case (If(s, "")).Trim().ToLowerInvariant()
            Case "ownclientidentity" : Return CertExpectedRole.OwnClientIdentity
            Case "ownserveridentity" : Return CertExpectedRole.OwnServerIdentity
            Case "peercaanchor" : Return CertExpectedRole.PeerCaAnchor
            Case Else : Return CertExpectedRole.Unknown
        End Select
    End Function

End Class
End Namespace
