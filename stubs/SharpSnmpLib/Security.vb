' Stands in for Lextm.SharpSnmpLib.Security of the Lextm.SharpSnmpLib library: the SNMPv3 USM
' (RFC 3414, RFC 7860, RFC 3826) authentication providers (HMAC-MD5/SHA-1/SHA-2 with localized
' keys), the privacy providers (none, DES-CBC, AES-CFB 128/192/256) and the user registry.
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports Lextm.SharpSnmpLib.Messaging

Namespace Lextm.SharpSnmpLib.Security

    Public Interface IAuthenticationProvider
        ''' <summary>The zero-filled placeholder of the digest (empty without authentication).</summary>
        ReadOnly Property CleanDigest As OctetString
        ''' <summary>The password localized to an engine ID (RFC 3414 A.2).</summary>
        Function PasswordToKey(password As Byte(), engineId As Byte()) As Byte()
        ''' <summary>The truncated HMAC of a whole message whose digest field holds zeros.</summary>
        Function ComputeHash(message As Byte(), engineId As Byte()) As Byte()
    End Interface

    Public Interface IPrivacyProvider
        ReadOnly Property AuthenticationProvider As IAuthenticationProvider
        ''' <summary>A fresh msgPrivacyParameters value (empty without privacy).</summary>
        ReadOnly Property Salt As OctetString
        Function Encrypt(scopedPdu As Byte(), parameters As SecurityParameters) As Byte()
        Function Decrypt(encrypted As Byte(), parameters As SecurityParameters) As Byte()
    End Interface

    Public NotInheritable Class DefaultAuthenticationProvider
        Implements IAuthenticationProvider

        Public Shared ReadOnly Property Instance As New DefaultAuthenticationProvider

        Private Sub New()
        End Sub

        Public ReadOnly Property CleanDigest As OctetString Implements IAuthenticationProvider.CleanDigest
            Get
                Return OctetString.Empty
            End Get
        End Property

        Public Function PasswordToKey(password As Byte(), engineId As Byte()) As Byte() Implements IAuthenticationProvider.PasswordToKey
            Return Array.Empty(Of Byte)()
        End Function

        Public Function ComputeHash(message As Byte(), engineId As Byte()) As Byte() Implements IAuthenticationProvider.ComputeHash
            Return Array.Empty(Of Byte)()
        End Function
    End Class

    ''' <summary>The HMAC work every authentication protocol shares; keys are cached per engine ID.</summary>
    Friend NotInheritable Class UsmAuth
        Private ReadOnly m_Hash As HashAlgorithmName
        Private ReadOnly m_DigestLength As Integer
        Private ReadOnly m_Password As Byte()
        Private ReadOnly m_Keys As New Concurrent.ConcurrentDictionary(Of String, Byte())

        Friend Sub New(hash As HashAlgorithmName, digestLength As Integer, password As OctetString)
            If password Is Nothing OrElse password.GetRaw().Length < 8 Then Throw New ArgumentException("An SNMPv3 password needs at least 8 characters.")
            m_Hash = hash
            m_DigestLength = digestLength
            m_Password = password.GetRaw()
        End Sub

        Friend ReadOnly Property CleanDigest As OctetString
            Get
                Return New OctetString(New Byte(m_DigestLength - 1) {})
            End Get
        End Property

        Private Function Hash(data As Byte()) As Byte()
            Using h = IncrementalHash.CreateHash(m_Hash)
                h.AppendData(data)
                Return h.GetHashAndReset()
            End Using
        End Function

        ''' <summary>RFC 3414 A.2: hash 1 MB of the repeated password, then H(Ku | engineID | Ku).</summary>
        Friend Function PasswordToKey(password As Byte(), engineId As Byte()) As Byte()
            Dim ku As Byte()
            Using h = IncrementalHash.CreateHash(m_Hash)
                Dim block(63) As Byte
                Dim index = 0
                For count = 0 To 1048576 - 1 Step 64
                    For i = 0 To 63
                        block(i) = password(index Mod password.Length)
                        index += 1
                    Next
                    h.AppendData(block)
                Next
                ku = h.GetHashAndReset()
            End Using
            Return Hash(ku.Concat(engineId).Concat(ku).ToArray())
        End Function

        Friend Function LocalKey(engineId As Byte()) As Byte()
            Return m_Keys.GetOrAdd(Convert.ToHexString(engineId), Function(k) PasswordToKey(m_Password, engineId))
        End Function

        Friend Function ComputeHash(message As Byte(), engineId As Byte()) As Byte()
            Using h = IncrementalHash.CreateHMAC(m_Hash, LocalKey(engineId))
                h.AppendData(message)
                Return h.GetHashAndReset().Take(m_DigestLength).ToArray()
            End Using
        End Function
    End Class

    ''' <summary>The USM HMAC authentication providers: each names its hash and digest length.</summary>
    Public MustInherit Class UsmAuthenticationProvider
        Implements IAuthenticationProvider
        Private ReadOnly m_Auth As UsmAuth

        Friend Sub New(hash As HashAlgorithmName, digestLength As Integer, phrase As OctetString)
            m_Auth = New UsmAuth(hash, digestLength, phrase)
        End Sub
        Public ReadOnly Property CleanDigest As OctetString Implements IAuthenticationProvider.CleanDigest
            Get
                Return m_Auth.CleanDigest
            End Get
        End Property
        Public Function PasswordToKey(password As Byte(), engineId As Byte()) As Byte() Implements IAuthenticationProvider.PasswordToKey
            Return m_Auth.PasswordToKey(password, engineId)
        End Function
        Public Function ComputeHash(message As Byte(), engineId As Byte()) As Byte() Implements IAuthenticationProvider.ComputeHash
            Return m_Auth.ComputeHash(message, engineId)
        End Function
    End Class

    Public NotInheritable Class MD5AuthenticationProvider
        Inherits UsmAuthenticationProvider
        Public Sub New(phrase As OctetString)
            MyBase.New(HashAlgorithmName.MD5, 12, phrase)
        End Sub
    End Class

    Public NotInheritable Class SHA1AuthenticationProvider
        Inherits UsmAuthenticationProvider
        Public Sub New(phrase As OctetString)
            MyBase.New(HashAlgorithmName.SHA1, 12, phrase)
        End Sub
    End Class

    Public NotInheritable Class SHA256AuthenticationProvider
        Inherits UsmAuthenticationProvider
        Public Sub New(phrase As OctetString)
            MyBase.New(HashAlgorithmName.SHA256, 24, phrase)
        End Sub
    End Class

    Public NotInheritable Class SHA384AuthenticationProvider
        Inherits UsmAuthenticationProvider
        Public Sub New(phrase As OctetString)
            MyBase.New(HashAlgorithmName.SHA384, 32, phrase)
        End Sub
    End Class

    Public NotInheritable Class SHA512AuthenticationProvider
        Inherits UsmAuthenticationProvider
        Public Sub New(phrase As OctetString)
            MyBase.New(HashAlgorithmName.SHA512, 48, phrase)
        End Sub
    End Class

    ''' <summary>No privacy: the scoped PDU goes in clear.</summary>
    Public NotInheritable Class DefaultPrivacyProvider
        Implements IPrivacyProvider

        ''' <summary>Neither authentication nor privacy.</summary>
        Public Shared ReadOnly Property DefaultPair As IPrivacyProvider = New DefaultPrivacyProvider(DefaultAuthenticationProvider.Instance)

        Public Sub New(auth As IAuthenticationProvider)
            ' A null auth falls back to the shared no-authentication instance here, whereas the
            ' library's DefaultPrivacyProvider throws ArgumentNullException for a null auth.
            AuthenticationProvider = If(auth, DefaultAuthenticationProvider.Instance)
        End Sub

        Public ReadOnly Property AuthenticationProvider As IAuthenticationProvider Implements IPrivacyProvider.AuthenticationProvider

        Public ReadOnly Property Salt As OctetString Implements IPrivacyProvider.Salt
            Get
                Return OctetString.Empty
            End Get
        End Property

        Public Function Encrypt(scopedPdu As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Encrypt
            Return scopedPdu
        End Function

        Public Function Decrypt(encrypted As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Decrypt
            Return encrypted
        End Function
    End Class

    ''' <summary>The cipher work of DES and the AES sizes; the key comes from the privacy password
    ''' localized with the authentication protocol's hash.</summary>
    Friend NotInheritable Class UsmPrivacy
        Private Shared s_Salt As Long = Random.Shared.NextInt64()
        Private ReadOnly m_Phrase As Byte()
        Private ReadOnly m_Auth As IAuthenticationProvider
        Private ReadOnly m_KeyLength As Integer ' 0 = DES

        Friend Sub New(phrase As OctetString, auth As IAuthenticationProvider, keyLength As Integer)
            If phrase Is Nothing OrElse phrase.GetRaw().Length < 8 Then Throw New ArgumentException("An SNMPv3 privacy password needs at least 8 characters.")
            If TypeOf auth Is DefaultAuthenticationProvider OrElse auth Is Nothing Then Throw New ArgumentException("Privacy needs authentication.")
            m_Phrase = phrase.GetRaw()
            m_Auth = auth
            m_KeyLength = keyLength
        End Sub

        Friend Shared Function NextSalt() As OctetString
            Dim v = Threading.Interlocked.Increment(s_Salt)
            Dim raw = BitConverter.GetBytes(v)
            If BitConverter.IsLittleEndian Then Array.Reverse(raw)
            Return New OctetString(raw)
        End Function

        ''' <summary>The privacy password localized with the authentication protocol's hash, made
        ''' long enough for the cipher by appending H(key) (Blumenthal key extension).</summary>
        Private Function CipherKey(engineId As Byte(), length As Integer) As Byte()
            Dim key = m_Auth.PasswordToKey(m_Phrase, engineId)
            Dim hash As HashAlgorithmName
            Select Case key.Length
                Case 16 : hash = HashAlgorithmName.MD5
                Case 20 : hash = HashAlgorithmName.SHA1
                Case 32 : hash = HashAlgorithmName.SHA256
                Case 48 : hash = HashAlgorithmName.SHA384
                Case Else : hash = HashAlgorithmName.SHA512
            End Select
            Do While key.Length < length
                Using h = IncrementalHash.CreateHash(hash)
                    h.AppendData(key)
                    key = key.Concat(h.GetHashAndReset()).ToArray()
                End Using
            Loop
            Return key.Take(length).ToArray()
        End Function

        Private Function Iv(parameters As SecurityParameters, key As Byte()) As Byte()
            Dim salt = parameters.PrivacyParameters.GetRaw()
            If salt.Length <> 8 Then Throw New IO.InvalidDataException("msgPrivacyParameters must be 8 octets.")
            If m_KeyLength = 0 Then
                ' DES: the pre-IV (octets 8-15 of the key) XOR the salt.
                Return Enumerable.Range(0, 8).Select(Function(i) CByte(key(8 + i) Xor salt(i))).ToArray()
            End If
            ' AES: engine boots, engine time (4 octets each, big-endian), then the salt.
            Dim result As New List(Of Byte)
            For Each v In {parameters.EngineBoots.ToInt32(), parameters.EngineTime.ToInt32()}
                result.AddRange({CByte((v >> 24) And &HFF), CByte((v >> 16) And &HFF), CByte((v >> 8) And &HFF), CByte(v And &HFF)})
            Next
            result.AddRange(salt)
            Return result.ToArray()
        End Function

        Friend Function Transform(data As Byte(), parameters As SecurityParameters, encrypt As Boolean) As Byte()
            Dim engineId = parameters.EngineId.GetRaw()
            If m_KeyLength = 0 Then
                Dim key = CipherKey(engineId, 16)
                Using des = System.Security.Cryptography.DES.Create()
                    des.Key = key.Take(8).ToArray()
                    Dim padded = data
                    If encrypt AndAlso data.Length Mod 8 <> 0 Then padded = data.Concat(New Byte(8 - data.Length Mod 8 - 1) {}).ToArray()
                    If Not encrypt AndAlso data.Length Mod 8 <> 0 Then Throw New IO.InvalidDataException("DES data is not a multiple of 8 octets.")
                    Return If(encrypt, des.EncryptCbc(padded, Iv(parameters, key), PaddingMode.None), des.DecryptCbc(padded, Iv(parameters, key), PaddingMode.None))
                End Using
            End If
            Dim aesKey = CipherKey(engineId, m_KeyLength)
            ' AES-CFB128 over any length (RFC 3826): each block is XORed with E(previous
            ' ciphertext block), the first with E(IV); the last block may be short.
            Using aes = System.Security.Cryptography.Aes.Create()
                aes.Key = aesKey
                Dim result(data.Length - 1) As Byte
                Dim feedback = Iv(parameters, aesKey)
                For offset = 0 To data.Length - 1 Step 16
                    Dim stream = aes.EncryptEcb(feedback, PaddingMode.None)
                    Dim n = Math.Min(16, data.Length - offset)
                    For i = 0 To n - 1
                        result(offset + i) = CByte(data(offset + i) Xor stream(i))
                    Next
                    If n = 16 Then feedback = If(encrypt, result, data).Skip(offset).Take(16).ToArray()
                Next
                Return result
            End Using
        End Function
    End Class

    Public NotInheritable Class DESPrivacyProvider
        Implements IPrivacyProvider
        Private ReadOnly m_Privacy As UsmPrivacy

        Public Sub New(phrase As OctetString, auth As IAuthenticationProvider)
            m_Privacy = New UsmPrivacy(phrase, auth, 0)
            AuthenticationProvider = auth
        End Sub
        Public ReadOnly Property AuthenticationProvider As IAuthenticationProvider Implements IPrivacyProvider.AuthenticationProvider
        Public ReadOnly Property Salt As OctetString Implements IPrivacyProvider.Salt
            Get
                Return UsmPrivacy.NextSalt()
            End Get
        End Property
        Public Function Encrypt(scopedPdu As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Encrypt
            Return m_Privacy.Transform(scopedPdu, parameters, True)
        End Function
        Public Function Decrypt(encrypted As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Decrypt
            Return m_Privacy.Transform(encrypted, parameters, False)
        End Function
    End Class

    Public NotInheritable Class AESPrivacyProvider
        Implements IPrivacyProvider
        Private ReadOnly m_Privacy As UsmPrivacy

        Public Sub New(phrase As OctetString, auth As IAuthenticationProvider)
            m_Privacy = New UsmPrivacy(phrase, auth, 16)
            AuthenticationProvider = auth
        End Sub
        Public ReadOnly Property AuthenticationProvider As IAuthenticationProvider Implements IPrivacyProvider.AuthenticationProvider
        Public ReadOnly Property Salt As OctetString Implements IPrivacyProvider.Salt
            Get
                Return UsmPrivacy.NextSalt()
            End Get
        End Property
        Public Function Encrypt(scopedPdu As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Encrypt
            Return m_Privacy.Transform(scopedPdu, parameters, True)
        End Function
        Public Function Decrypt(encrypted As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Decrypt
            Return m_Privacy.Transform(encrypted, parameters, False)
        End Function
    End Class

    Public NotInheritable Class AES192PrivacyProvider
        Implements IPrivacyProvider
        Private ReadOnly m_Privacy As UsmPrivacy

        Public Sub New(phrase As OctetString, auth As IAuthenticationProvider)
            m_Privacy = New UsmPrivacy(phrase, auth, 24)
            AuthenticationProvider = auth
        End Sub
        Public ReadOnly Property AuthenticationProvider As IAuthenticationProvider Implements IPrivacyProvider.AuthenticationProvider
        Public ReadOnly Property Salt As OctetString Implements IPrivacyProvider.Salt
            Get
                Return UsmPrivacy.NextSalt()
            End Get
        End Property
        Public Function Encrypt(scopedPdu As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Encrypt
            Return m_Privacy.Transform(scopedPdu, parameters, True)
        End Function
        Public Function Decrypt(encrypted As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Decrypt
            Return m_Privacy.Transform(encrypted, parameters, False)
        End Function
    End Class

    Public NotInheritable Class AES256PrivacyProvider
        Implements IPrivacyProvider
        Private ReadOnly m_Privacy As UsmPrivacy

        Public Sub New(phrase As OctetString, auth As IAuthenticationProvider)
            m_Privacy = New UsmPrivacy(phrase, auth, 32)
            AuthenticationProvider = auth
        End Sub
        Public ReadOnly Property AuthenticationProvider As IAuthenticationProvider Implements IPrivacyProvider.AuthenticationProvider
        Public ReadOnly Property Salt As OctetString Implements IPrivacyProvider.Salt
            Get
                Return UsmPrivacy.NextSalt()
            End Get
        End Property
        Public Function Encrypt(scopedPdu As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Encrypt
            Return m_Privacy.Transform(scopedPdu, parameters, True)
        End Function
        Public Function Decrypt(encrypted As Byte(), parameters As SecurityParameters) As Byte() Implements IPrivacyProvider.Decrypt
            Return m_Privacy.Transform(encrypted, parameters, False)
        End Function
    End Class

    Public Module PrivacyProviderExtension
        ''' <summary>The msgFlags security level a provider pair gives.</summary>
        <Extension>
        Public Function ToSecurityLevel(privacy As IPrivacyProvider) As Levels
            If privacy Is Nothing OrElse TypeOf privacy.AuthenticationProvider Is DefaultAuthenticationProvider Then Return Levels.None
            If TypeOf privacy Is DefaultPrivacyProvider Then Return Levels.Authentication
            Return Levels.Authentication Or Levels.Privacy
        End Function
    End Module

    ''' <summary>The USM users a receiver knows, by user name.</summary>
    Public NotInheritable Class UserRegistry
        Private ReadOnly m_Users As New Dictionary(Of String, IPrivacyProvider)

        Public Sub Add(userName As OctetString, privacy As IPrivacyProvider)
            m_Users(Convert.ToHexString(userName.GetRaw())) = privacy
        End Sub

        ''' <summary>The user's provider pair, or Nothing for an unknown user.</summary>
        Public Function Find(userName As OctetString) As IPrivacyProvider
            Dim p As IPrivacyProvider = Nothing
            If userName IsNot Nothing AndAlso m_Users.TryGetValue(Convert.ToHexString(userName.GetRaw()), p) Then Return p
            Return Nothing
        End Function
    End Class

End Namespace
