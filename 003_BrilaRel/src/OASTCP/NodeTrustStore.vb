Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Namespace OASTCP
''' <summary>
'''   A very small trust-on-first-use (TOFU) store for server certificates.
'''   Each node is identified by the host string passed in ("?" when empty).
'''   When a certificate does not pass normal validation, the first one seen
'''   for a host pins its SHA-1 thumbprint. Any later connection to the same
'''   host must present the same thumbprint, otherwise the handshake is
'''   rejected.
'''
'''   The store lives in %ProgramData%\FENREVEL\secure_node_trust.txt as plain text,
'''   one line per pinned host: "host=thumbprint". Lines starting with # are
'''   ignored. No external lookup service is required. Operators can hand-edit
'''   the file to add or revoke pins.
'''
'''   It does not (and cannot) prove that the original pin is not also
'''   attacker-controlled on first connect, so operators should verify the
'''   first connection's fingerprint out-of-band.
''' </summary>
Friend Module NodeTrustStore

    Private ReadOnly s_lock As New Object()
    Private s_pins As Dictionary(Of String, String) = Nothing

    Private Function StorePath() As String
        Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "FENREVEL")
        Try
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        Catch
        End Try
        Return Path.Combine(dir, "secure_node_trust.txt")
    End Function

    Private Sub EnsureLoaded()
        If s_pins IsNot Nothing Then Return
        s_pins = New Dictionary(Of String, String)()
        Try
            Dim pth As String = StorePath()
            If IO.File.Exists(pth) Then
                For Each raw In File.ReadAllLines(pth)
                    Dim line = raw.Trim()
                    If line = "" OrElse line.StartsWith("#") Then Continue For
                    Dim eq = line.IndexOf("="c)
                    If eq <= 0 Then Continue For
                    Dim host As String = line.Substring(0, eq).Trim().ToLowerInvariant()
                    Dim tp As String = line.Substring(eq + 1).Trim().ToUpperInvariant()
                    If host <> "" AndAlso tp <> "" Then s_pins(host) = tp
                Next
            End If
        Catch
            s_pins = Nothing
        End Try
    End Sub

    ''' <summary>
    '''   Validate a server certificate handed back from the TLS handshake.
    '''   Returns True when no policy errors were reported, when `cert` matches
    '''   the pinned thumbprint for `host`, or when there is no pin yet and we
    '''   accept-and-remember it (TOFU).
    '''   Returns False on a mismatch or when no certificate was presented.
    ''' </summary>
    Friend Function IsTrusted(host As String, cert As X509Certificate, errors As SslPolicyErrors) As Boolean
        If errors = SslPolicyErrors.None Then Return True
        ' Otherwise we still enforce TOFU without system-chain validation
        If cert Is Nothing Then Return False
        If (errors And SslPolicyErrors.RemoteCertificateNotAvailable) <> 0 Then Return False

        Dim actual As String = cert.GetCertHashString().ToUpperInvariant()
        Dim h As String = (If(host, "")).Trim().ToLowerInvariant()
        If h = "" Then h = "?"

        SyncLock s_lock
            EnsureLoaded()
            If s_pins Is Nothing Then Return False
            Dim pinned As String = Nothing
            If s_pins.TryGetValue(h, pinned) Then
                Return String.Equals(pinned, actual, StringComparison.OrdinalIgnoreCase)
            End If
            ' First connection from this host; trust on first use.
            s_pins(h) = actual
            Try
                IO.File.AppendAllText(StorePath(), h & "=" & actual & Environment.NewLine)
            Catch
                s_pins.Remove(h)
                Return False
            End Try
            Return True
        End SyncLock
    End Function

End Module
End Namespace
