'================================================================================
' File:    Communication/Utility/MqttBrokerClientTrust.vb
'
' Module:  ZalreZo
'
' Summary: Persistent store for MQTT broker *client* certificates that
'          operator has explicitly trusted.
'
'          Storage layout:
'              <configFilesDir>/pki/mqtt-clients-trusted/<name>.cer
'================================================================================

Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Friend Class MqttBrokerClientTrust

    ''' <summary>
    ''' One row in the trusted-client list. Returned by
    ''' <see cref="ListTrusted"/> so the caller can show
    ''' subject / issuer / thumbprint without re-parsing the
    ''' cert itself.
    ''' </summary>
    Friend Class TrustedClient
        ''' <summary>
        ''' Includes the extension; this is the value RemoveTrusted expects.
        ''' </summary>
        Public Property id As String            ' file basename (e.g. "abc123.cer")
        Public Property subject As String
        Public Property issuer As String
        Public Property thumbprint As String
        Public Property notBefore As String
        Public Property notAfter As String
        Public Property expired As Boolean
        Public Property selfSigned As Boolean
    End Class

    Friend Shared Function StoreDir() As String
        Return Path.Combine(OASSystem.configFilesDir, "pki", "mqtt-clients-trusted")
    End Function

    ''' <summary>
    ''' Returns the set of trusted-client cert thumbprints (SHA-1
    ''' hex), compared case-insensitively.
    ''' </summary>
    Friend Shared Function TrustedThumbprints() As HashSet(Of String)
        ' Case-insensitive so that thumbprints match whatever hex case the caller uses.
        Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim folder = StoreDir()
            If Not Directory.Exists(folder) Then Return [set]
            ' Every file is tried regardless of extension.
            For Each fn In Directory.GetFiles(folder)
                Try
                    Using x As New X509Certificate2(fn)
                        If Not String.IsNullOrEmpty(x.Thumbprint) Then [set].Add(x.Thumbprint)
                    End Using
                Catch
                    ' unreadable / malformed cert — skip
                End Try
            Next
        Catch
            ' store unreachable — return what was collected
        End Try
        Return [set]
    End Function

    Friend Shared Function IsEnabled() As Boolean
        ' Only files that parse as certificates count, so a folder holding only unreadable
        ' files reports disabled.
        Return TrustedThumbprints().Count > 0
    End Function

    ''' <summary>
    ''' Persists <paramref name="pem"/> as a .cer under the
    ''' trusted-client store and returns the absolute path.
    ''' Caller passes the bare PEM text.
    ''' </summary>
    Friend Shared Function AddClientCertPem(name As String, pem As String) As String
        Dim folder = StoreDir()
        Directory.CreateDirectory(folder)
        Dim safe = SafeName(name)
        ' A blank or whitespace-only name becomes "client.cer", so repeated blank names
        ' replace each other.
        If safe = "" Then safe = "client"
        ' For example, name "a/b" becomes "a_b.cer". An existing file with the same name is
        ' overwritten.
        Dim filePath = Path.Combine(folder, safe & ".cer")
        ' The PEM text is written as given and not parsed here.
        File.WriteAllText(filePath, pem)
        Return filePath
    End Function

    Friend Shared Function ListTrusted() As List(Of TrustedClient)
        Dim clients As New List(Of TrustedClient)
        Try
            Dim folder = StoreDir()
            If Not Directory.Exists(folder) Then Return clients
            For Each fn In Directory.GetFiles(folder)
                Try
                    Using x As New X509Certificate2(fn)
                        clients.Add(New TrustedClient() With {
                            .id = Path.GetFileName(fn),
                            .subject = x.Subject,
                            .issuer = x.Issuer,
                            .thumbprint = x.Thumbprint,
                            .notBefore = x.NotBefore.ToString("yyyy-MM-dd"),
                            .notAfter = x.NotAfter.ToString("yyyy-MM-dd"),
                            .expired = x.NotAfter < DateTime.Now,
                            .selfSigned = String.Equals(x.Subject, x.Issuer, StringComparison.Ordinal)
                        })
                    End Using
                Catch
                    ' unreadable / malformed cert — skip silently
                End Try
            Next
        Catch
            ' store unreachable — return what was collected
        End Try
        Return clients
    End Function

    Friend Shared Function RemoveTrusted(id As String) As Boolean
        Try
            ' GetFileName drops any directory part, so "../x.cer" becomes "x.cer" before the
            ' containment check.
            Dim clean = Path.GetFileName((If(id, "")).Trim())
            clean = SafeName(clean)
            ' False also covers a missing file and any I/O error, so callers cannot tell these
            ' cases apart.
            If clean = "" Then Return False
            Dim folder = StoreDir()
            Dim fullPath = Path.Combine(folder, clean)
            ' Rejects any id whose resolved path does not start with the store folder's full
            ' path, so the delete cannot reach outside it.
            If Not Path.GetFullPath(fullPath).StartsWith(Path.GetFullPath(folder), StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
            If File.Exists(fullPath) Then
                File.Delete(fullPath)
                Return True
            End If
        Catch
            ' treat any error as failure
        End Try
        Return False
    End Function

    Private Shared Function SafeName(n As String) As String
        Dim s = (If(n, "")).Trim()
        For Each c In Path.GetInvalidFileNameChars()
            s = s.Replace(c, "_"c)
        Next
        Return s
    End Function

End Class
