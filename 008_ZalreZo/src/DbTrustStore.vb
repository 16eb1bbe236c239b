' Keeps one PEM certificate file per database host in the pki/db-trusted folder under the
' configuration directory. SaveTrusted writes a file, TrustedCertPath finds it, RemoveTrusted
' deletes it, and ListTrusted parses every stored file into DbTrustedServer records. All four name
' the file through SanitizeHost, so hosts that differ only in case, surrounding spaces or
' separator characters share one file.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Module DbTrustStore
    Private Function StoreDir() As String
        Return Path.Combine(OASSystem.configFilesDir, "pki", "db-trusted")
    End Function

    ''' <summary>
    ''' Trims and lower-cases the host, then turns each invalid file-name character and any colon,
    ''' backslash or slash into an underscore, so " DB.Local:5432 " becomes db.local_5432; a null
    ''' host gives an empty name.
    ''' </summary>
    Friend Function SanitizeHost(host As String) As String
        Dim h = If(host, "").Trim().ToLowerInvariant()
        For Each ch In Path.GetInvalidFileNameChars()
            h = h.Replace(ch, "_"c)
        Next
        h = h.Replace(":"c, "_"c).Replace("\"c, "_"c).Replace("/"c, "_"c)
        Return h
    End Function

    Friend Function TrustedCertPath(host As String) As String
        Try
            ' A blank host, a missing file and any path error all give an empty string rather than
            ' an exception.
            If String.IsNullOrWhiteSpace(host) Then Return ""
            Dim p = Path.Combine(StoreDir(), SanitizeHost(host) & ".cer")
            Return If(File.Exists(p), p, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Overwrites any existing file for the host, and lets IO errors reach the caller, unlike the
    ''' other members.
    ''' </summary>
    Friend Function SaveTrusted(host As String, pemText As String) As String
        Dim dir = StoreDir()
        Directory.CreateDirectory(dir)
        Dim p = Path.Combine(dir, SanitizeHost(host) & ".cer")
        File.WriteAllText(p, pemText)
        Return p
    End Function

    Friend Sub RemoveTrusted(host As String)
        Try
            Dim p = Path.Combine(StoreDir(), SanitizeHost(host) & ".cer")
            If File.Exists(p) Then File.Delete(p)
        Catch
        End Try
    End Sub

    Friend Class DbTrustedServer
        Public Property host As String = ""
        Public Property subject As String = ""
        Public Property issuer As String = ""
        Public Property notAfter As String = ""
        Public Property thumbprint As String = ""
        Public Property filePath As String = ""
    End Class

    Friend Function ListTrusted() As List(Of DbTrustedServer)
        Dim lst As New List(Of DbTrustedServer)
        Try
            Dim dir = StoreDir()
            If Not Directory.Exists(dir) Then Return lst
            For Each f In Directory.GetFiles(dir, "*.cer")
                Try
                    ' Files that fail to read or parse are skipped; host holds the sanitized file
                    ' name, not the original host text.
                    Dim c = X509Certificate2.CreateFromPem(File.ReadAllText(f))
                    lst.Add(New DbTrustedServer With {
                        .host = Path.GetFileNameWithoutExtension(f),
                        .subject = c.Subject,
                        .issuer = c.Issuer,
                        .notAfter = c.NotAfter.ToString("o"),
                        .thumbprint = c.Thumbprint,
                        .filePath = f})
                Catch
                End Try
            Next
        Catch
        End Try
        Return lst
    End Function

End Module
