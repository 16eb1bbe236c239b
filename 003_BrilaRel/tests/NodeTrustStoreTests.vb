' Tests NodeTrustStore.IsTrusted as a certificate pin. The first certificate seen for a node is
' accepted even with chain errors and is written as "node=hash" to a machine-wide store file. A
' different certificate for that node is then refused, and node names match regardless of case.
' MakeCert writes a self-signed certificate, valid one day either side of now, to a temp folder
' and loads it back from that file.
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports BrilaRel.OASTCP
Imports Xunit

Public Class NodeTrustStoreTests
    Private Shared Function MakeCert(folder As String, name As String) As X509Certificate2
        Using key = RSA.Create(2048)
            Dim req As New CertificateRequest("CN=" & name, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Using cert = req.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(1))
                Dim file As String = Path.Combine(folder, name & ".cer")
                IO.File.WriteAllBytes(file, cert.Export(X509ContentType.Cert))
                Return X509CertificateLoader.LoadCertificateFromFile(file)
            End Using
        End Using
    End Function

    <Fact>
    Public Sub PinsFirstCertificateAndRefusesAnotherForTheSameNode()
        Dim folder As String = Directory.CreateTempSubdirectory("brilarel").FullName
        ' The store file is shared by everything on the machine. Recording whether it existed
        ' decides, in the Finally, whether to delete it or only strip this test's lines.
        Dim storeFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "FENREVEL", "secure_node_trust.txt")
        Dim storeExisted As Boolean = File.Exists(storeFile)
        ' A fresh GUID in the node name keeps pins from earlier runs or other nodes from changing
        ' the results.
        Dim node As String = "node-" & Guid.NewGuid().ToString("N")
        Try
            Dim first = MakeCert(folder, "first"), second = MakeCert(folder, "second")
            Const untrustedChain As SslPolicyErrors = SslPolicyErrors.RemoteCertificateChainErrors

            Assert.True(NodeTrustStore.IsTrusted(node, first, untrustedChain))
            Assert.True(NodeTrustStore.IsTrusted(node.ToUpperInvariant(), first, untrustedChain))
            Assert.False(NodeTrustStore.IsTrusted(node, second, untrustedChain))
            ' Another node pins its own certificate.
            Assert.True(NodeTrustStore.IsTrusted(node & "-b", second, untrustedChain))
            Assert.Contains(node & "=" & first.GetCertHashString(), File.ReadAllLines(storeFile))
        Finally
            Directory.Delete(folder, True)
            If Not storeExisted Then
                File.Delete(storeFile)
            ElseIf File.Exists(storeFile) Then
                ' StartsWith(node) also removes the line for node & "-b".
                File.WriteAllLines(storeFile, File.ReadAllLines(storeFile).Where(Function(l) Not l.StartsWith(node)))
            End If
        End Try
    End Sub
End Class
