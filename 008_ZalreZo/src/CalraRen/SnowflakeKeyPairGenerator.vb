Imports System.Security.Cryptography

Namespace CalraRen

''' <summary>
''' One RSA key pair for Snowflake key-pair authentication: the private key as PKCS#8 PEM
''' (encrypted when a passphrase was given), the public key as PEM, and its SHA256 fingerprint
''' in the form Snowflake shows as RSA_PUBLIC_KEY_FP.
''' </summary>
Friend Class SnowflakeKeyPair
    Friend Property PrivateKeyPem As String = ""
    Friend Property PublicKeyPem As String = ""
    Friend Property PublicKeyBase64 As String = ""
    Friend Property Fingerprint As String = ""
    Friend Property Encrypted As Boolean = False
    Friend Property KeySizeBits As Integer = 0

    ''' <summary>The statement that registers the public key against a user.</summary>
    Friend Function AlterUserStatement(ByVal User As String) As String
        Dim Name As String = If(String.IsNullOrWhiteSpace(User), "<user>", SnowflakeDdlGenerator.QuoteIdentifier(User))
        Return "ALTER USER " & Name & " SET RSA_PUBLIC_KEY='" & PublicKeyBase64 & "';"
    End Function
End Class

Friend NotInheritable Class SnowflakeKeyPairGenerator

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A new RSA key of Bits bits; with a passphrase the private key is encrypted PKCS#8
    ''' (AES-256-CBC, PBKDF2 over SHA-256), which SnowflakeJwtBuilder reads back.
    ''' </summary>
    Friend Shared Function Generate(ByVal Bits As Integer, ByVal Passphrase As String) As SnowflakeKeyPair
        Using Key As RSA = RSA.Create(Bits)
            Dim Pair As New SnowflakeKeyPair
            Dim PublicKey As Byte() = Key.ExportSubjectPublicKeyInfo()
            Pair.PublicKeyBase64 = Convert.ToBase64String(PublicKey)
            Pair.PublicKeyPem = Key.ExportSubjectPublicKeyInfoPem()
            Pair.Fingerprint = "SHA256:" & Convert.ToBase64String(SHA256.HashData(PublicKey))
            Pair.KeySizeBits = Key.KeySize
            If String.IsNullOrEmpty(Passphrase) Then
                Pair.PrivateKeyPem = Key.ExportPkcs8PrivateKeyPem()
            Else
                Pair.PrivateKeyPem = Key.ExportEncryptedPkcs8PrivateKeyPem(Passphrase.AsSpan(), New PbeParameters(PbeEncryptionAlgorithm.Aes256Cbc, HashAlgorithmName.SHA256, 100000))
                Pair.Encrypted = True
            End If
            Return Pair
        End Using
    End Function

End Class

End Namespace
