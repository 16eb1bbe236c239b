' Manages the built-in server's certificate directories, working on the certs subfolder under each
' store path the server configuration uses. It can list a store's .der certificates, move one
' between stores by SHA-1 thumbprint, import a client certificate into trusted and pick the
' server's own certificate for export. Errors are caught everywhere, and each function signals
' failure with an empty list, False, "" or Nothing instead of throwing.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

' Trust management for the built-in OPC UA server PKI.
'   trusted/certs  -> trusted certificates
'   rejected/certs -> rejected (untrusted) certificates
Module ClassOPCUAServerTrust

    ''' <summary>
    ''' Result ends with a separator, so callers append a store name directly.
    ''' </summary>
    Private Function PkiBase() As String
        Dim s As Char = Path.DirectorySeparatorChar
        Dim dir As String
        If FENREVELSystem.WinOS = True Then
            dir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & s & OEMSettings.OEM_ProgramData_Folder & s & "pki-server" & s
        Else
            dir = FENREVELSystem.baseDir & "OPCUA" & s & "pki-server" & s
        End If
        Return dir
    End Function

    ''' <summary>
    ''' For example, "trusted" resolves to the pki-server root plus "trusted", the separator and
    ''' "certs".
    ''' </summary>
    Private Function CertsDir(store As String) As String
        Return PkiBase() & store & Path.DirectorySeparatorChar & "certs"
    End Function

    ''' <summary>
    ''' Makes thumbprints comparable regardless of format: "ab:cd ef" becomes "ABCDEF", and Nothing
    ''' becomes "".
    ''' </summary>
    Private Function NormTp(tp As String) As String
        Return (If(tp, "")).Replace(" ", "").Replace(":", "").ToUpperInvariant
    End Function

    ' Public-cert inventory of one store (certs/*.der only)
    Friend Class TrustEntry
        Public Property Thumbprint As String = ""
        Public Property FileName As String = ""
        Public Property Report As CertReport = Nothing
    End Class

    ''' <summary>
    ''' A missing directory yields an empty list. A file that fails inspection is skipped alone,
    ''' without aborting the listing.
    ''' </summary>
    Friend Function ListStore(store As String) As List(Of TrustEntry)
        Dim items As New List(Of TrustEntry)
        Try
            Dim dir As String = CertsDir(store)
            If Directory.Exists(dir) = False Then Return items
            For Each f In Directory.GetFiles(dir, "*.der")
                Try
                    Dim rep As CertReport = CertInspector.Inspect(New CertInspectSpec With {.CertPath = f, .SourceKind = CertSourceKind.PublicCert, .ExpectedRole = CertExpectedRole.PeerCaAnchor})
                    items.Add(New TrustEntry With {.Thumbprint = rep.ThumbprintSha1, .FileName = Path.GetFileName(f), .Report = rep})
                Catch
                End Try
            Next
        Catch
        End Try
        Return items
    End Function

    Friend Function MoveByThumbprint(fromStore As String, toStore As String, thumbprint As String) As Boolean
        Try
            Dim src As String = CertsDir(fromStore)
            Dim dst As String = CertsDir(toStore)
            If Directory.Exists(src) = False Then Return False
            ' The destination is created before any match is looked for, so it can exist even when
            ' the call returns False.
            Directory.CreateDirectory(dst)
            Dim want As String = NormTp(thumbprint)
            If want = "" Then Return False
            For Each f In Directory.GetFiles(src, "*.der")
                Dim rep As CertReport
                Try
                    rep = CertInspector.Inspect(New CertInspectSpec With {.CertPath = f, .SourceKind = CertSourceKind.PublicCert})
                Catch
                    Continue For
                End Try
                ' Only the first matching file is moved. A file of the same name in the
                ' destination is deleted first, so the move replaces it.
                If NormTp(rep.ThumbprintSha1) = want Then
                    Dim d As String = Path.Combine(dst, Path.GetFileName(f))
                    If File.Exists(d) Then File.Delete(d)
                    File.Move(f, d)
                    Return True
                End If
            Next
        Catch
        End Try
        Return False
    End Function

    ' Import a client public certificate into the TRUSTED store.
    Friend Function ImportToTrusted(cert As X509Certificate2) As String
        Try
            If cert Is Nothing Then Return ""
            Dim dir As String = CertsDir("trusted")
            Directory.CreateDirectory(dir)
            Dim cn As String = ""
            Try : cn = cert.GetNameInfo(X509NameType.SimpleName, False) : Catch : End Try
            If String.IsNullOrWhiteSpace(cn) Then cn = "client"
            For Each c In Path.GetInvalidFileNameChars : cn = cn.Replace(c, "_"c) : Next
            Dim fname As String = cn & " [" & If(cert.Thumbprint, "").ToUpperInvariant & "].der"
            Dim fp As String = Path.Combine(dir, fname)
            File.WriteAllBytes(fp, cert.RawData)
            Return fp
        Catch
            Return ""
        End Try
    End Function

    ' The server's own public cert DER to export to a client. own/certs only.
    Friend Function OwnCertDer(ByRef fileName As String) As Byte()
        ' Set before any check, so the caller gets this default name even when Nothing is
        ' returned.
        fileName = "fenrevel-opcua-server.der"
        Try
            Dim dir As String = CertsDir("own")
            If Directory.Exists(dir) = False Then Return Nothing
            Dim ders As String() = Directory.GetFiles(dir, "*.der")
            If ders.Length = 0 Then Return Nothing
            Dim mine As String = Environment.MachineName.ToUpperInvariant
            Dim pick As String = Nothing
            For Each f In ders
                ' The first file whose name contains the machine name, ignoring case, is
                ' preferred.
                If Path.GetFileNameWithoutExtension(f).ToUpperInvariant.Contains(mine) Then
                    pick = f : Exit For
                End If
            Next
            If pick Is Nothing Then
                ' Fallback: the most recently written .der wins. The strict comparison keeps the
                ' earlier file on ties.
                Dim bestT As DateTime = DateTime.MinValue
                For Each f In ders
                    Dim t As DateTime = File.GetLastWriteTimeUtc(f)
                    If t > bestT Then bestT = t : pick = f
                Next
            End If
            If pick Is Nothing Then Return Nothing
            fileName = Path.GetFileName(pick)
            Return File.ReadAllBytes(pick)
        Catch
            Return Nothing
        End Try
    End Function

End Module
