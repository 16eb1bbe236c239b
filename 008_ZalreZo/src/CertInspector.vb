' Inspects a single X.509 certificate taken from a file, inline PEM text or the personal
' certificate store, and turns it into a CertReport of facts plus catalogued findings. Inspect
' runs a fixed sequence. LoadCert picks the leaf and gathers any bundled companion certificates
' into an extras collection. PopulateFacts copies dates, hashes, key, SAN and EKU details into the
' report, and BuildChainInfo optionally builds a chain using those extras. RunRules turns the
' facts into findings through AddFinding, which attaches severity and wording from a shared static
' catalog, and Finish sets the verdict and disposes the certificate. DecodeException and
' ObservePeerVerdict stand apart, turning exceptions and TLS validation outcomes into short
' plain-English phrases.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Net.Security

Public Module CertInspector
    ''' <summary>
    ''' Extended Key Usage OIDs for TLS server and client authentication, plus the Subject
    ''' Alternative Name extension OID; all are matched as exact dotted strings.
    ''' </summary>
    Private Const OID_SERVER_AUTH As String = "1.3.6.1.5.5.7.3.1"
    Private Const OID_CLIENT_AUTH As String = "1.3.6.1.5.5.7.3.2"
    Private Const OID_SUBJECT_ALT_NAME As String = "2.5.29.17"

    ''' <summary>
    ''' Built once when the module is first used and only read afterwards; each entry maps a finding
    ''' code to (severity, what happened, first fix), which AddFinding copies into every finding of
    ''' that code.
    ''' </summary>
    Private ReadOnly s_catalog As Dictionary(Of CertFindingCode, Tuple(Of CertSeverity, String, String)) = BuildCatalog()

    ''' <summary>
    ''' The Warning codes are EXPIRING_SOON and the trust, EKU, algorithm and SAN codes; the rest
    ''' are Critical, and Finish fails the report on any Critical finding.
    ''' </summary>
    Private Function BuildCatalog() As Dictionary(Of CertFindingCode, Tuple(Of CertSeverity, String, String))
        Return New Dictionary(Of CertFindingCode, Tuple(Of CertSeverity, String, String)) From {
            {CertFindingCode.FILE_NOT_FOUND, Tuple.Create(CertSeverity.Critical, "The certificate file was not found.", "Check the path; the file must exist on the engine host (not the browser's PC).")},
            {CertFindingCode.BAD_FORMAT, Tuple.Create(CertSeverity.Critical, "The certificate could not be read (unrecognized or corrupt format).", "Confirm the file is a valid certificate/key in the expected format (PEM, DER, or PFX).")},
            {CertFindingCode.PASSWORD_REQUIRED, Tuple.Create(CertSeverity.Critical, "This PFX is password-protected but no password was supplied.", "Enter the PFX password.")},
            {CertFindingCode.PASSWORD_WRONG, Tuple.Create(CertSeverity.Critical, "The PFX password is incorrect (or the file is corrupt).", "Re-enter the correct PFX password.")},
            {CertFindingCode.EXPIRED, Tuple.Create(CertSeverity.Critical, "The certificate has expired.", "Renew or replace the certificate.")},
            {CertFindingCode.NOT_YET_VALID, Tuple.Create(CertSeverity.Critical, "The certificate is not valid yet (its start date is in the future).", "Check the engine host's clock and the certificate's validity dates.")},
            {CertFindingCode.EXPIRING_SOON, Tuple.Create(CertSeverity.Warning, "The certificate expires soon.", "Plan to renew the certificate before it expires.")},
            {CertFindingCode.NO_PRIVATE_KEY, Tuple.Create(CertSeverity.Critical, "No private key is present, but this role requires one.", "Provide the matching private key (PEM key file or a PFX that contains the key).")},
            {CertFindingCode.KEY_MISMATCH, Tuple.Create(CertSeverity.Critical, "The private key does not match this certificate.", "Pair the certificate with its own private key.")},
            {CertFindingCode.SELF_SIGNED, Tuple.Create(CertSeverity.Warning, "The certificate is self-signed (not issued by a trusted CA).", "This is fine on a trusted internal host; for public trust, use a CA-issued certificate.")},
            {CertFindingCode.UNTRUSTED_ROOT, Tuple.Create(CertSeverity.Warning, "The certificate chains to a root that is not in the trusted store.", "Install the issuing CA in the Trusted Root store, or use a publicly-trusted CA.")},
            {CertFindingCode.PARTIAL_CHAIN, Tuple.Create(CertSeverity.Warning, "The certificate chain is incomplete (an intermediate is missing).", "Include the full chain (leaf + intermediates) in the certificate file.")},
            {CertFindingCode.WRONG_EKU, Tuple.Create(CertSeverity.Warning, "The certificate's Enhanced Key Usage does not include the usage this role needs.", "Use a certificate issued for the correct purpose (server or client authentication).")},
            {CertFindingCode.WEAK_ALGO, Tuple.Create(CertSeverity.Warning, "The certificate uses a weak signature algorithm or key size.", "Use SHA-256+ and an RSA-2048+ (or ECDSA) key.")},
            {CertFindingCode.SAN_MISMATCH, Tuple.Create(CertSeverity.Warning, "The certificate's names do not cover the endpoint host.", "Issue the certificate with a Subject Alternative Name matching the host clients connect to.")}
        }
    End Function

    ''' <summary>
    ''' A null spec, or any exception escaping LoadCert, becomes a BAD_FORMAT finding instead of
    ''' propagating, and each return passes through Finish so Ok is set consistently.
    ''' </summary>
    Public Function Inspect(spec As CertInspectSpec) As CertReport
        Dim r As New CertReport
        If spec Is Nothing Then
            AddFinding(r, CertFindingCode.BAD_FORMAT, "No inspection request was provided.")
            Return Finish(r, Nothing)
        End If

        Dim cert As X509Certificate2 = Nothing
        ' Receives the non-leaf certificates found beside the leaf (PFX members or extra PEM
        ' blocks) so BuildChainInfo can offer them as intermediates.
        Dim extras As New X509Certificate2Collection
        Try
            cert = LoadCert(spec, r, extras)
        Catch ex As Exception
            AddFinding(r, CertFindingCode.BAD_FORMAT, ex.Message)
            Return Finish(r, Nothing)
        End Try

        ' LoadCert returns Nothing after recording its own finding (missing file, wrong password,
        ' thumbprint not found), so Present stays False and Ok ends up False.
        If cert Is Nothing Then Return Finish(r, Nothing)

        ' Facts must be populated before chain building, because BuildChainInfo reads
        ' r.SelfSigned, and before RunRules, which works only from report fields.
        r.Present = True
        PopulateFacts(r, cert, spec)
        If spec.CheckChain Then BuildChainInfo(r, cert, extras)
        RunRules(r, spec)
        Return Finish(r, cert)
    End Function

    ' Translates a load/handshake exception into a short, actionable plain-English phrase.
    ' Returns "" when no friendlier phrase applies. Unwraps InnerException first.
    Public Function DecodeException(ex As Exception) As String
        If ex Is Nothing Then Return ""
        Dim e As Exception = ex
        ' Only the innermost exception is classified; the wrapping exceptions' messages are
        ' ignored.
        While e.InnerException IsNot Nothing
            e = e.InnerException
        End While

        ' Missing file or directory.
        If TypeOf e Is FileNotFoundException OrElse TypeOf e Is DirectoryNotFoundException Then
            Return "The certificate or key file was not found — check the path (the file must exist on the engine host, not the browser's PC)."
        End If

        ' Lower-casing makes every Contains check case-insensitive, and a null message is treated
        ' as empty so none of them can throw.
        Dim low As String = (If(e.Message, "")).ToLowerInvariant()

        ' Wrong / missing password first — a wrong-password PFX surfaces as a
        ' CryptographicException, so the message check must win before the type fallback.
        If low.Contains("password") Then
            Return "The certificate password is incorrect, or the file is corrupt — re-enter the certificate/PFX password."
        End If

        ' Type fallback: a CryptographicException with no more-specific message
        ' means the file could not be parsed.
        If TypeOf e Is CryptographicException Then
            Return "The certificate could not be read — confirm it is a valid PEM/DER/PFX and that the private key matches it."
        End If

        ' The remaining patterns apply only when the message mentions certificates, TLS or a
        ' key/cert file extension. For example, "error loading cert.pem: no such file or
        ' directory" is certish through "cert" and then hits the file-missing phrase.
        Dim certish As Boolean = low.Contains("ssl") OrElse low.Contains("certificate") OrElse low.Contains("cert") _
            OrElse low.Contains(".pem") OrElse low.Contains(".pfx") OrElse low.Contains(".key")

        If certish Then
            ' File missing (name-bearing message, e.g. "No such file or directory").
            If low.Contains("no such file") OrElse low.Contains("not found") OrElse low.Contains("cannot find") OrElse low.Contains("failed to open") Then
                Return "A certificate or key file could not be found — check the path (the file must exist on the engine host, not the browser's PC)."
            End If
            ' Peer / CA / chain verification failure.
            If low.Contains("verify failed") OrElse low.Contains("unable to get local issuer") OrElse low.Contains("self signed") _
                OrElse low.Contains("self-signed") OrElse low.Contains("untrusted") Then
                Return "The peer's certificate could not be verified — it is untrusted, self-signed, or its issuing CA is not installed on the engine host."
            End If
            ' Private-key decryption / mismatch.
            If low.Contains("bad decrypt") OrElse (low.Contains("key") AndAlso low.Contains("password")) Then
                Return "The private-key password is incorrect, or the key does not match the certificate."
            End If
            ' Generic cert parse failure (bad PEM/DER/PFX format).
            If low.Contains("failed to load") OrElse low.Contains("parse") OrElse low.Contains("pem") OrElse low.Contains("der") OrElse low.Contains("format") Then
                Return "A certificate or key file could not be read — confirm it is a valid PEM/DER/PFX in the expected format."
            End If
        End If

        ' An empty string means no pattern matched, the same result as a null input.
        Return ""
    End Function

    ' Plain-English summary of a TLS validation outcome, phrased from the
    ' SslPolicyErrors bit mask, the chain status flags/detail and the expected host.
    Public Function ObservePeerVerdict(cert As X509Certificate, chain As X509Chain, sslErrors As SslPolicyErrors, expectedHost As String) As String
        Try
            ' No policy errors means the peer passed validation, so there is nothing to describe.
            If sslErrors = SslPolicyErrors.None Then Return ""

            Dim parts As New List(Of String)
            ' Each SslPolicyErrors bit is tested independently, so several can contribute, and the
            ' phrases are joined with "; " in this order: missing certificate, name mismatch,
            ' chain detail.
            If (sslErrors And SslPolicyErrors.RemoteCertificateNotAvailable) <> 0 Then
                parts.Add("no certificate was presented by the peer")
            End If
            If (sslErrors And SslPolicyErrors.RemoteCertificateNameMismatch) <> 0 Then
                ' A null or blank expected host gives the generic mismatch phrase instead of
                ' quoting the host.
                Dim ehost As String = If(expectedHost, "").Trim()
                If ehost = "" Then
                    parts.Add("the certificate's names do not match the endpoint host")
                Else
                    parts.Add("the certificate's names do not cover '" & ehost & "'")
                End If
            End If
            If (sslErrors And SslPolicyErrors.RemoteCertificateChainErrors) <> 0 Then
                Dim detail As New List(Of String)
                ' Example: NameMismatch plus ChainErrors with an UntrustedRoot status and
                ' expectedHost "db.example.com" yields "the certificate's names do not cover
                ' 'db.example.com'; it chains to an untrusted or incomplete root".
                If chain IsNot Nothing AndAlso chain.ChainStatus IsNot Nothing Then
                    For Each st In chain.ChainStatus
                        Select Case st.Status
                            Case X509ChainStatusFlags.NoError, _
                                 X509ChainStatusFlags.RevocationStatusUnknown, _
                                 X509ChainStatusFlags.OfflineRevocation
                                ' ignored: revocation is not enforced
                            Case X509ChainStatusFlags.NotTimeValid, _
                                 X509ChainStatusFlags.CtlNotTimeValid
                                detail.Add("the certificate is expired or not yet valid")
                            Case X509ChainStatusFlags.UntrustedRoot, _
                                 X509ChainStatusFlags.PartialChain
                                detail.Add("it chains to an untrusted or incomplete root")
                            Case X509ChainStatusFlags.Revoked
                                detail.Add("the certificate is revoked")
                            ' Any other status falls back to the platform's own StatusInformation
                            ' text, which is dropped when blank.
                            Case Else
                                Dim info As String = If(st.StatusInformation, "").Trim()
                                If info <> "" Then detail.Add(info)
                        End Select
                    Next
                End If
                ' If chain errors were flagged but every status was ignored or blank (for example
                ' only RevocationStatusUnknown), a generic phrase keeps the chain part from
                ' vanishing.
                If detail.Count = 0 Then detail.Add("the certificate chain could not be validated")
                parts.AddRange(detail)
            End If

            ' Guards against a mask in which none of the three tested bits is set.
            If parts.Count = 0 Then Return "a TLS policy error was reported"

            Return String.Join("; ", parts)
        Catch ex As Exception
            ' Failures while reading the chain come back as text rather than being thrown to the
            ' caller.
            Return "could not compute the verdict: " & ex.Message
        End Try
    End Function

    ' ---------------- load ----------------
    Private Function LoadCert(spec As CertInspectSpec, r As CertReport, extras As X509Certificate2Collection) As X509Certificate2
        ' Each branch either returns a certificate or records one finding and returns Nothing.
        ' Exceptions the branch does not catch (any in PublicCert, non-cryptographic ones in Pfx)
        ' reach Inspect's catch and become BAD_FORMAT.
        Select Case spec.SourceKind
            Case CertSourceKind.PublicCert
                ' File.Exists is checked first so a missing path gives FILE_NOT_FOUND with the
                ' path as detail instead of a generic IO error.
                If Not File.Exists(spec.CertPath) Then AddFinding(r, CertFindingCode.FILE_NOT_FOUND, spec.CertPath) : Return Nothing
                Dim raw = File.ReadAllBytes(spec.CertPath)
                ' PEM text may bundle several certificates; PickLeaf chooses the leaf and the rest
                ' become chain extras. If no CERTIFICATE block parses, CreateFromPem tries the
                ' whole text once more and throws if that also fails, which Inspect reports as
                ' BAD_FORMAT.
                If LooksLikePem(raw) Then
                    Dim pem = Encoding.ASCII.GetString(raw)
                    Dim col = ParsePemCerts(pem)
                    If col.Count = 0 Then
                        Return X509Certificate2.CreateFromPem(pem)
                    End If
                    Return PickLeaf(col, extras)
                Else
                    ' Anything not starting with dashes is handed to the constructor as a binary
                    ' encoding such as DER.
                    Return New X509Certificate2(raw)
                End If
            Case CertSourceKind.Pfx
                If Not File.Exists(spec.CertPath) Then AddFinding(r, CertFindingCode.FILE_NOT_FOUND, spec.CertPath) : Return Nothing
                Dim raw = File.ReadAllBytes(spec.CertPath)
                Try
                    Dim col As New X509Certificate2Collection()
                    ' EphemeralKeySet keeps the imported private keys in memory only, so
                    ' inspecting a PFX writes no key material to disk.
                    col.Import(raw, spec.Password, X509KeyStorageFlags.EphemeralKeySet)
                    r.PasswordStatus = CertPasswordStatus.Ok
                    Return PickLeaf(col, extras)
                Catch ex As CryptographicException
                    ' Import failures are classified in order: PEM content placed in the PFX
                    ' field, then no password supplied, otherwise the password is treated as
                    ' wrong, which also covers a corrupt file.
                    If LooksLikePem(raw) Then
                        AddFinding(r, CertFindingCode.BAD_FORMAT, "This looks like a PEM key, not a PFX - put it in the Private Key File field.")
                    ElseIf String.IsNullOrEmpty(spec.Password) Then
                        r.PasswordStatus = CertPasswordStatus.RequiredButMissing
                        AddFinding(r, CertFindingCode.PASSWORD_REQUIRED, ex.Message)
                    Else
                        r.PasswordStatus = CertPasswordStatus.Wrong
                        AddFinding(r, CertFindingCode.PASSWORD_WRONG, ex.Message)
                    End If
                    Return Nothing
                End Try
            Case CertSourceKind.PemPair
                If Not File.Exists(spec.CertPath) Then AddFinding(r, CertFindingCode.FILE_NOT_FOUND, spec.CertPath) : Return Nothing
                ' KeyPath is optional; in Visual Basic, comparing a string with "" also treats
                ' Nothing as empty, so a null KeyPath loads the certificate alone.
                If spec.KeyPath <> "" AndAlso Not File.Exists(spec.KeyPath) Then AddFinding(r, CertFindingCode.FILE_NOT_FOUND, spec.KeyPath) : Return Nothing
                Try
                    Dim certPem = File.ReadAllText(spec.CertPath)
                    Dim c As X509Certificate2
                    If spec.KeyPath = "" Then
                        c = X509Certificate2.CreateFromPem(certPem)
                    Else
                        ' CreateFromPemFile reads both files and binds the private key to the
                        ' certificate, throwing when the key does not belong to it.
                        c = X509Certificate2.CreateFromPemFile(spec.CertPath, spec.KeyPath)
                    End If
                    ' The leaf's own block is skipped by thumbprint; any other certificate blocks
                    ' in the file become chain extras.
                    AddPemExtras(certPem, c, extras)
                    Return c
                Catch ex As Exception
                    ' Without a key file, or on a file-access error, the failure is reported as
                    ' BAD_FORMAT; any other failure with a key present is reported as
                    ' KEY_MISMATCH.
                    Dim notKeyIssue As Boolean = spec.KeyPath = "" OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    AddFinding(r, If(notKeyIssue, CertFindingCode.BAD_FORMAT, CertFindingCode.KEY_MISMATCH), ex.Message)
                    Return Nothing
                End Try
            Case CertSourceKind.PemInline
                Try
                    ' Follows the PemPair split: a key string selects the overload that binds the
                    ' private key, and a failure then counts as KEY_MISMATCH.
                    Dim c As X509Certificate2 = If(String.IsNullOrEmpty(spec.KeyInline), X509Certificate2.CreateFromPem(spec.CertInline), X509Certificate2.CreateFromPem(spec.CertInline, spec.KeyInline))
                    AddPemExtras(spec.CertInline, c, extras)
                    Return c
                Catch ex As Exception
                    AddFinding(r, If(String.IsNullOrEmpty(spec.KeyInline), CertFindingCode.BAD_FORMAT, CertFindingCode.KEY_MISMATCH), ex.Message)
                    Return Nothing
                End Try
            Case CertSourceKind.Thumbprint
                ' StoreLocationMachine selects LocalMachine, otherwise CurrentUser; only the
                ' Personal (My) store is searched.
                Dim loc As StoreLocation = If(spec.StoreLocationMachine, StoreLocation.LocalMachine, StoreLocation.CurrentUser)
                Try
                    Using st As New X509Store(StoreName.My, loc)
                        ' OpenExistingOnly stops an absent store from being created, so that case
                        ' throws and is caught below.
                        st.Open(OpenFlags.OpenExistingOnly)
                        ' Spaces are removed and the comparison ignores case, so a value typed as
                        ' "ab cd ef" matches a stored "ABCDEF".
                        Dim want = spec.Thumbprint.Replace(" ", "").Trim()
                        For Each c In st.Certificates
                            If String.Equals(c.Thumbprint, want, StringComparison.OrdinalIgnoreCase) Then Return c
                        Next
                    End Using
                    ' A thumbprint with no match reuses FILE_NOT_FOUND, so it carries the same
                    ' Critical severity as a missing file.
                    AddFinding(r, CertFindingCode.FILE_NOT_FOUND, "No certificate with thumbprint " & spec.Thumbprint & " in the store.")
                    Return Nothing
                Catch ex As Exception
                    AddFinding(r, CertFindingCode.BAD_FORMAT, "Certificate store not available: " & ex.Message)
                    Return Nothing
                End Try
            Case Else
                AddFinding(r, CertFindingCode.BAD_FORMAT, "Unsupported source kind.")
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Treats the data as PEM when it is at least 11 bytes long and its first five bytes are
    ''' dashes, as at the start of a "-----BEGIN" line; leading whitespace or a byte-order mark
    ''' makes it read as binary.
    ''' </summary>
    Private Function LooksLikePem(raw As Byte()) As Boolean
        If raw Is Nothing OrElse raw.Length < 11 Then Return False
        For i As Integer = 0 To 4
            If raw(i) <> CByte(AscW("-"c)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Chooses the leaf in three steps: the first certificate holding a private key; else the first
    ''' whose subject is not the issuer of any other member; else the first item. Example: for
    ''' [intermediate, leaf] without keys, the intermediate issued the leaf, so the leaf is chosen.
    ''' Every other member goes into extras, and a null or empty collection returns Nothing without
    ''' touching extras.
    ''' </summary>
    Private Function PickLeaf(col As X509Certificate2Collection, extras As X509Certificate2Collection) As X509Certificate2
        If col Is Nothing OrElse col.Count = 0 Then Return Nothing
        Dim leaf As X509Certificate2 = Nothing
        For Each c In col
            If c.HasPrivateKey Then
                leaf = c
                Exit For
            End If
        Next
        If leaf Is Nothing Then
            For Each c In col
                Dim issued = False
                For Each p In col
                    ' ReferenceEquals excludes the certificate itself, so a lone self-signed
                    ' certificate counts as issuing nothing and is picked.
                    If Not Object.ReferenceEquals(p, c) AndAlso String.Equals(p.IssuerName.Name, c.SubjectName.Name, StringComparison.Ordinal) Then
                        issued = True : Exit For
                    End If
                Next
                If Not issued Then leaf = c : Exit For
            Next
        End If
        If leaf Is Nothing Then leaf = col.Item(0)
        For Each c In col
            If Not Object.ReferenceEquals(c, leaf) Then extras.Add(c)
        Next
        Return leaf
    End Function

    ''' <summary>
    ''' With a null leaf every parsed block is added; any parsing failure is swallowed because the
    ''' extras only help chain building and the leaf has already loaded.
    ''' </summary>
    Private Sub AddPemExtras(pem As String, leaf As X509Certificate2, extras As X509Certificate2Collection)
        Try
            For Each c In ParsePemCerts(pem)
                If leaf Is Nothing OrElse Not String.Equals(c.Thumbprint, leaf.Thumbprint, StringComparison.OrdinalIgnoreCase) Then
                    extras.Add(c)
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Extracts each BEGIN/END CERTIFICATE block in order and parses each separately. Blocks that
    ''' fail to parse are skipped, the scan stops at a BEGIN with no END after it, and other PEM
    ''' types such as private keys are never picked up.
    ''' </summary>
    Private Function ParsePemCerts(pem As String) As X509Certificate2Collection
        Dim col As New X509Certificate2Collection()
        If String.IsNullOrEmpty(pem) Then Return col
        Const PEM_BEGIN As String = "-----BEGIN CERTIFICATE-----"
        Const PEM_END As String = "-----END CERTIFICATE-----"
        Dim idx As Integer = 0
        While True
            Dim s = pem.IndexOf(PEM_BEGIN, idx, StringComparison.Ordinal)
            If s < 0 Then Exit While
            Dim e = pem.IndexOf(PEM_END, s, StringComparison.Ordinal)
            If e < 0 Then Exit While
            Dim block = pem.Substring(s, e - s + PEM_END.Length)
            Try
                col.Add(X509Certificate2.CreateFromPem(block))
            Catch
            End Try
            ' Resuming after the END marker keeps the same block from being found twice.
            idx = e + PEM_END.Length
        End While
        Return col
    End Function

    ' ---------------- normalize ----------------
    Private Sub PopulateFacts(r As CertReport, cert As X509Certificate2, spec As CertInspectSpec)
        ' Copies everything the later steps need into the report, so RunRules and the caller read
        ' the report rather than the certificate, which Finish disposes.
        r.Subject = cert.Subject
        r.Issuer = cert.Issuer
        r.ThumbprintSha1 = cert.Thumbprint
        Using sha As SHA256 = SHA256.Create()
            ' SHA-256 over the DER bytes, written as upper-case hex by Convert.ToHexString, beside
            ' the SHA-1 thumbprint.
            r.Sha256 = Convert.ToHexString(sha.ComputeHash(cert.RawData))
        End Using
        ' NotBefore and NotAfter come back in local time, so they are converted to UTC and stored
        ' as round-trip ("o") ISO 8601 strings.
        r.NotBefore = cert.NotBefore.ToUniversalTime().ToString("o")
        r.NotAfter = cert.NotAfter.ToUniversalTime().ToString("o")
        ' The local current time is compared with the local-time validity dates, so both sides use
        ' the same clock basis.
        Dim now As DateTime = DateTime.Now
        r.Expired = (now > cert.NotAfter)
        r.NotYetValid = (now < cert.NotBefore)
        ' Truncation goes toward zero: 36 hours left is 1.5 days, reported as 1, and 12 hours past
        ' expiry is -0.5, reported as 0. That is why RunRules checks Expired before the warning
        ' threshold.
        r.DaysUntilExpiry = CInt(Math.Truncate((cert.NotAfter - now).TotalDays))
        ' Self-signed here means the subject and issuer distinguished names are identical as
        ' strings; the signature itself is not checked.
        r.SelfSigned = String.Equals(cert.SubjectName.Name, cert.IssuerName.Name, StringComparison.Ordinal)
        r.KeyPresent = cert.HasPrivateKey
        r.KeyMatches = cert.HasPrivateKey
        ' Prefers the friendly name and falls back to the dotted OID; the WeakAlgo test below
        ' relies on friendly names containing "sha1" or "md5".
        r.SigAlg = If(cert.SignatureAlgorithm Is Nothing, "", If(cert.SignatureAlgorithm.FriendlyName, cert.SignatureAlgorithm.Value))
        ExtractKeyInfo(r, cert)
        ExtractSans(r, cert)
        ExtractEku(r, cert)
        Dim sig = r.SigAlg.ToLowerInvariant()
        ' Example: "sha1RSA" is weak by its signature, and an RSA key of 1024 bits is weak by
        ' size. ECDSA keys are not judged by size, and an RSA KeySize of 0 is not flagged.
        r.WeakAlgo = sig.Contains("sha1") OrElse sig.Contains("md5") OrElse (String.Equals(r.KeyAlg, "RSA", StringComparison.Ordinal) AndAlso r.KeySize > 0 AndAlso r.KeySize < 2048)
        ' SanCoversHost is set only when a host is expected; left unset, RunRules skips the SAN
        ' check.
        If Not String.IsNullOrEmpty(spec.ExpectedHost) Then
            r.SanCoversHost = HostMatches(spec.ExpectedHost, r.Sans)
        End If
    End Sub

    Private Sub ExtractKeyInfo(r As CertReport, cert As X509Certificate2)
        ' RSA is tried first, then ECDSA, and each returned key object is disposed after its size
        ' is read. For any other algorithm only the OID name is recorded and KeySize is left as it
        ' was.
        Dim rsa = cert.GetRSAPublicKey()
        If rsa IsNot Nothing Then
            r.KeyAlg = "RSA" : r.KeySize = rsa.KeySize : rsa.Dispose() : Return
        End If
        Dim ecd = cert.GetECDsaPublicKey()
        If ecd IsNot Nothing Then
            r.KeyAlg = "ECDSA" : r.KeySize = ecd.KeySize : ecd.Dispose() : Return
        End If
        r.KeyAlg = If(cert.PublicKey Is Nothing OrElse cert.PublicKey.Oid Is Nothing, "", If(cert.PublicKey.Oid.FriendlyName, cert.PublicKey.Oid.Value))
    End Sub

    Private Sub ExtractSans(r As CertReport, cert As X509Certificate2)
        For Each ext As X509Extension In cert.Extensions
            ' DNS names and IP addresses both go into the one Sans list as strings, so HostMatches
            ' compares an IP host textually; a malformed extension is skipped.
            If ext.Oid IsNot Nothing AndAlso ext.Oid.Value = OID_SUBJECT_ALT_NAME Then
                Try
                    Dim san As New X509SubjectAlternativeNameExtension(ext.RawData, ext.Critical)
                    For Each dns As String In san.EnumerateDnsNames()
                        r.Sans.Add(dns)
                    Next
                    For Each ip As IPAddress In san.EnumerateIPAddresses()
                        r.Sans.Add(ip.ToString())
                    Next
                Catch
                End Try
            End If
        Next
    End Sub

    Private Sub ExtractEku(r As CertReport, cert As X509Certificate2)
        For Each ext As X509Extension In cert.Extensions
            ' Only extensions that arrive as X509EnhancedKeyUsageExtension are read; every OID is
            ' recorded, and the two TLS usages also set dedicated flags.
            Dim eku = TryCast(ext, X509EnhancedKeyUsageExtension)
            If eku Is Nothing Then Continue For
            For Each o As Oid In eku.EnhancedKeyUsages
                If o IsNot Nothing AndAlso o.Value IsNot Nothing Then
                    r.EkuOids.Add(o.Value)
                    If o.Value = OID_SERVER_AUTH Then r.HasServerAuth = True
                    If o.Value = OID_CLIENT_AUTH Then r.HasClientAuth = True
                End If
            Next
        Next
    End Sub

    ' ---------------- chain ----------------
    Private Sub BuildChainInfo(r As CertReport, cert As X509Certificate2, extras As X509Certificate2Collection)
        Try
            Using ch As New X509Chain()
                ' Revocation is not checked, so unreachable CRL or OCSP endpoints cannot fail the
                ' chain; the bundled extras are offered as intermediates.
                ch.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                If extras IsNot Nothing AndAlso extras.Count > 0 Then ch.ChainPolicy.ExtraStore.AddRange(extras)
                Dim chainBuilt As Boolean = ch.Build(cert)
                ' Subjects are recorded from the leaf upward whether or not the build succeeded.
                For Each ce As X509ChainElement In ch.ChainElements
                    r.ChainElements.Add(ce.Certificate.Subject)
                Next
                ' Self-signed wins over the build result, so a self-signed certificate that is
                ' installed as a trusted root still reports SelfSigned.
                If r.SelfSigned Then
                    r.ChainStatus = CertChainStatus.SelfSigned
                ElseIf chainBuilt Then
                    r.ChainStatus = CertChainStatus.Trusted
                Else
                    Dim flags As X509ChainStatusFlags = X509ChainStatusFlags.NoError
                    ' All status flags are OR-ed together. PartialChain outranks UntrustedRoot,
                    ' and anything else, such as a time-validity failure alone, becomes Unknown.
                    For Each st As X509ChainStatus In ch.ChainStatus
                        flags = flags Or st.Status
                    Next
                    If (flags And X509ChainStatusFlags.PartialChain) <> 0 Then
                        r.ChainStatus = CertChainStatus.PartialChain
                    ElseIf (flags And X509ChainStatusFlags.UntrustedRoot) <> 0 Then
                        r.ChainStatus = CertChainStatus.UntrustedRoot
                    Else
                        r.ChainStatus = CertChainStatus.Unknown
                    End If
                End If
            End Using
        Catch
            ' A build failure leaves Unknown, for which RunRules adds no chain finding.
            r.ChainStatus = CertChainStatus.Unknown
        End Try
    End Sub

    ' ---------------- rules ----------------
    Private Sub RunRules(r As CertReport, spec As CertInspectSpec)
        ' At most one validity finding is added: expired beats not-yet-valid, which beats the
        ' warning window. Example: with ExpiryWarnDays 30 and 10 days left, EXPIRING_SOON "10
        ' day(s) left" is added; at 31 days nothing is.
        If r.Expired Then
            AddFinding(r, CertFindingCode.EXPIRED, "Expired " & r.NotAfter)
        ElseIf r.NotYetValid Then
            AddFinding(r, CertFindingCode.NOT_YET_VALID, "Valid from " & r.NotBefore)
        ElseIf r.DaysUntilExpiry <= spec.ExpiryWarnDays Then
            AddFinding(r, CertFindingCode.EXPIRING_SOON, r.DaysUntilExpiry.ToString() & " day(s) left")
        End If

        ' A certificate inspected as the peer CA anchor is meant to be a root, so self-signed and
        ' untrusted-root results are not reported for it; a partial chain is reported in every
        ' role.
        Dim isTrustAnchor As Boolean = (spec.ExpectedRole = CertExpectedRole.PeerCaAnchor)
        Select Case r.ChainStatus
            Case CertChainStatus.SelfSigned
                If Not isTrustAnchor Then AddFinding(r, CertFindingCode.SELF_SIGNED, "")
            Case CertChainStatus.UntrustedRoot
                If Not isTrustAnchor Then AddFinding(r, CertFindingCode.UNTRUSTED_ROOT, "")
            Case CertChainStatus.PartialChain
                AddFinding(r, CertFindingCode.PARTIAL_CHAIN, "")
        End Select

        If r.WeakAlgo Then AddFinding(r, CertFindingCode.WEAK_ALGO, r.SigAlg & " / " & r.KeyAlg & " " & r.KeySize.ToString())

        ' Only the two own-identity roles need a private key; for the peer anchor role its absence
        ' is not reported.
        If (spec.ExpectedRole = CertExpectedRole.OwnClientIdentity OrElse spec.ExpectedRole = CertExpectedRole.OwnServerIdentity) AndAlso Not r.KeyPresent Then
            AddFinding(r, CertFindingCode.NO_PRIVATE_KEY, "")
        End If

        ' EKU is enforced only when the certificate lists at least one usage; a certificate with
        ' no EKU entries is not flagged here.
        If r.EkuOids.Count > 0 Then
            If spec.ExpectedRole = CertExpectedRole.OwnServerIdentity AndAlso Not r.HasServerAuth Then
                AddFinding(r, CertFindingCode.WRONG_EKU, "Missing serverAuth")
            ElseIf spec.ExpectedRole = CertExpectedRole.OwnClientIdentity AndAlso Not r.HasClientAuth Then
                AddFinding(r, CertFindingCode.WRONG_EKU, "Missing clientAuth")
            End If
        End If

        ' SanCoversHost has a value only when ExpectedHost was given (see PopulateFacts).
        If r.SanCoversHost.HasValue AndAlso Not r.SanCoversHost.Value Then
            AddFinding(r, CertFindingCode.SAN_MISMATCH, "Host '" & spec.ExpectedHost & "' not in SANs")
        End If

        ' RoleOk is cleared only here, by NO_PRIVATE_KEY or WRONG_EKU findings; expiry or chain
        ' problems leave it alone.
        For Each f In r.Findings
            If f.Code = CertFindingCode.NO_PRIVATE_KEY OrElse f.Code = CertFindingCode.WRONG_EKU Then
                r.RoleOk = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Accepts an exact case-insensitive match, or a leading "*." wildcard covering exactly one
    ''' label. "*.example.com" matches "api.example.com" (".example.com" after the first dot) but
    ''' not "a.b.example.com" (".b.example.com") and not "example.com" (".com").
    ''' </summary>
    Private Function HostMatches(host As String, sans As List(Of String)) As Boolean
        If String.IsNullOrEmpty(host) Then Return False
        For Each s In sans
            If String.Equals(s, host, StringComparison.OrdinalIgnoreCase) Then Return True
            If s.StartsWith("*.", StringComparison.Ordinal) Then
                Dim suffix = s.Substring(1)
                ' dot > 0 rejects hosts that start with a dot or contain none.
                Dim dot = host.IndexOf("."c)
                If dot > 0 AndAlso String.Equals(host.Substring(dot), suffix, StringComparison.OrdinalIgnoreCase) Then Return True
            End If
        Next
        Return False
    End Function

    ' ---------------- findings ----------------
    Private Sub AddFinding(r As CertReport, code As CertFindingCode, Optional detail As String = "")
        ' A code missing from the catalog still produces a finding, defaulting to Critical with
        ' the enum name as its description and no fix.
        Dim sev As CertSeverity = CertSeverity.Critical
        Dim what As String = code.ToString()
        Dim firstFix As String = ""
        Dim t As Tuple(Of CertSeverity, String, String) = Nothing
        If s_catalog.TryGetValue(code, t) Then
            sev = t.Item1 : what = t.Item2 : firstFix = t.Item3
        End If
        r.Findings.Add(New CertFinding() With {.Code = code, .CodeName = code.ToString(), .Severity = sev, .What = what, .FirstFix = firstFix, .Detail = detail})
    End Sub

    ''' <summary>
    ''' Ok requires a loaded certificate and no Critical finding, so Warning findings alone do not
    ''' fail the report. The certificate is disposed here, so it must not be used after Inspect
    ''' returns.
    ''' </summary>
    Private Function Finish(r As CertReport, cert As X509Certificate2) As CertReport
        Dim critical As Boolean = False
        For Each f In r.Findings
            If f.Severity = CertSeverity.Critical Then critical = True
        Next
        r.Ok = (r.Present AndAlso Not critical)
        If cert IsNot Nothing Then cert.Dispose()
        Return r
    End Function
End Module
