Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' The credential form of the binary API. ComputeABAsString binds a user name (or a session
''' seed) to an encrypted password (or to a value this function gave) as 16 hex characters; the
''' engine stores passwords in this form and looks users up by it. ComputeAB gives the same value
''' as the 32 UTF-16 bytes of the A,B handshake packet, which the server reads back with
''' Encoding.Unicode and compares with ComputeABAsString(seed, stored value).
''' </summary>
Friend Module ABFunctions
    Friend Function ComputeABAsString(A As String, B As String) As String
        Dim hash As Byte() = SHA256.HashData(Encoding.UTF8.GetBytes(If(A, "") & ChrW(0) & If(B, "")))
        Return Convert.ToHexString(hash, 0, 8)
    End Function

    Friend Function ComputeAB(A As String, B As String) As Byte()
        Return Encoding.Unicode.GetBytes(ComputeABAsString(A, B))
    End Function

    ''' <summary>
    ''' Seals a payload for one user on one engine instance: AES-GCM under a key derived from the
    ''' ComputeABAsString value and the instance ID (the server's BaseInstanceID). The result is the
    ''' 12-byte nonce, the 16-byte tag and the ciphertext.
    ''' </summary>
    Friend Function ConfigPack(AB As String, InstanceID As String, Data As Byte()) As Byte()
        Dim plain As Byte() = If(Data, Array.Empty(Of Byte)())
        Dim result(NonceSize + TagSize + plain.Length - 1) As Byte
        RandomNumberGenerator.Fill(result.AsSpan(0, NonceSize))
        Using gcm As New AesGcm(PackKey(AB, InstanceID), TagSize)
            gcm.Encrypt(result.AsSpan(0, NonceSize), plain, result.AsSpan(NonceSize + TagSize), result.AsSpan(NonceSize, TagSize))
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Opens what ConfigPack sealed with the same value and instance ID. Throws a
    ''' CryptographicException when the key differs or the bytes were changed or cut short.
    ''' </summary>
    Friend Function ConfigUnPack(AB As String, InstanceID As String, Packed As Byte()) As Byte()
        If Packed Is Nothing OrElse Packed.Length < NonceSize + TagSize Then Throw New CryptographicException("Packed data is too short.")
        Dim plain(Packed.Length - NonceSize - TagSize - 1) As Byte
        Using gcm As New AesGcm(PackKey(AB, InstanceID), TagSize)
            gcm.Decrypt(Packed.AsSpan(0, NonceSize), Packed.AsSpan(NonceSize + TagSize), Packed.AsSpan(NonceSize, TagSize), plain)
        End Using
        Return plain
    End Function

    Private Const NonceSize As Integer = 12
    Private Const TagSize As Integer = 16

    Private Function PackKey(AB As String, InstanceID As String) As Byte()
        Return SHA256.HashData(Encoding.UTF8.GetBytes(If(AB, "") & ChrW(0) & If(InstanceID, "")))
    End Function
End Module
