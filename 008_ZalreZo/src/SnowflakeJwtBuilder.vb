' Builds Snowflake key-pair JWTs from an account, a user and an RSA private key. The constructor
' normalizes the account and user, loads the PEM from the given text or else from the file,
' imports the key and derives the issuer from the public key's fingerprint. Any failure along that
' path surfaces as ConfigurationException. Token() signs with that key under a lock, reusing the
' cached token until it nears expiry. After construction, m_Token and m_Expires are the only
' fields that change, and they are written only inside that lock.
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' The JWT of Snowflake's key-pair authentication: RS256-signed with the user's RSA private key
''' (PEM text, or a PEM file; PKCS#8 encrypted with the passphrase, or not), issued as
''' ACCOUNT.USER.SHA256:[base64 SHA-256 of the public key], subject ACCOUNT.USER, valid one hour.
''' Token() hands out the same token until five minutes before it expires.
''' </summary>
Public Class SnowflakeJwtBuilder

    ''' <summary>The account, user or private key cannot make a token.</summary>
    Public Class ConfigurationException
        Inherits Exception
        Public Sub New(ByVal Message As String, Optional ByVal Inner As Exception = Nothing)
            MyBase.New(Message, Inner)
        End Sub
    End Class

    ''' <summary>
    ''' Sets both the exp claim (iat plus 3600 seconds) and the cached expiry.
    ''' </summary>
    Private Shared ReadOnly Lifetime As TimeSpan = TimeSpan.FromHours(1)
    ''' <summary>
    ''' With the one-hour lifetime, a token made at minute 0 is reused for calls before minute 55; a
    ''' call at or after it builds a new one.
    ''' </summary>
    Private Shared ReadOnly RenewBefore As TimeSpan = TimeSpan.FromMinutes(5)

    Private ReadOnly m_Key As RSA
    Private ReadOnly m_Subject As String
    Private ReadOnly m_Issuer As String
    Private ReadOnly m_Lock As New Object
    ''' <summary>
    ''' An empty token forces the first Token() call to build one.
    ''' </summary>
    Private m_Token As String = ""
    Private m_Expires As DateTime = DateTime.MinValue

    Public Sub New(ByVal AccountIdentifier As String, ByVal User As String, ByVal PrivateKeyPem As String, ByVal PrivateKeyPath As String, ByVal PrivateKeyPassphrase As String)
        Dim Account As String = If(AccountIdentifier, "").Trim()
        ' A locator written with its region (xy12345.us-east-2.aws) is named without the region.
        If Account.Contains("."c) Then Account = Account.Substring(0, Account.IndexOf("."c))
        ' For example, " xy12345.us-east-2.aws " becomes "XY12345"; the user is trimmed and
        ' upper-cased the same way.
        Account = Account.ToUpperInvariant()
        Dim UserName As String = If(User, "").Trim().ToUpperInvariant()
        If Account = "" Then Throw New ConfigurationException("The account identifier is blank.")
        If UserName = "" Then Throw New ConfigurationException("The user is blank.")

        ' Inline PEM text wins; the file is read only when the text is blank.
        Dim Pem As String = If(PrivateKeyPem, "").Trim()
        If Pem = "" Then
            Dim KeyPath As String = If(PrivateKeyPath, "").Trim()
            If KeyPath = "" Then Throw New ConfigurationException("Neither a private key nor a private key file is set.")
            Try
                Pem = IO.File.ReadAllText(KeyPath).Trim()
            Catch ex As Exception
                Throw New ConfigurationException("The private key file """ & KeyPath & """ cannot be read: " & ex.Message, ex)
            End Try
        End If

        m_Key = RSA.Create()
        Try
            ' The encrypted branch is chosen by the text marker alone; a passphrase given with an
            ' unencrypted key is ignored.
            If Pem.Contains("ENCRYPTED PRIVATE KEY") Then
                If String.IsNullOrEmpty(PrivateKeyPassphrase) Then Throw New ConfigurationException("The private key is encrypted, but no passphrase is set.")
                m_Key.ImportFromEncryptedPem(Pem, PrivateKeyPassphrase)
            Else
                m_Key.ImportFromPem(Pem)
            End If
        Catch ex As ConfigurationException
            ' Rethrown as is, so the missing-passphrase message is not wrapped in the generic "not
            ' usable" one below.
            Throw
        Catch ex As Exception
            Throw New ConfigurationException("The private key is not a usable RSA key in PEM form: " & ex.Message, ex)
        End Try

        ' Standard base64, with padding, of the SHA-256 over the DER SubjectPublicKeyInfo of the
        ' public half.
        Dim Fingerprint As String = Convert.ToBase64String(SHA256.HashData(m_Key.ExportSubjectPublicKeyInfo()))
        m_Subject = Account & "." & UserName
        m_Issuer = m_Subject & ".SHA256:" & Fingerprint
    End Sub

    ''' <summary>ACCOUNT.USER.SHA256:fingerprint, to compare with the user's RSA_PUBLIC_KEY_FP.</summary>
    Public ReadOnly Property Issuer As String
        Get
            Return m_Issuer
        End Get
    End Property

    Public Function Token() As String
        SyncLock m_Lock
            Dim UtcNow As DateTime = DateTime.UtcNow
            If m_Token <> "" AndAlso UtcNow < m_Expires - RenewBefore Then Return m_Token
            ' iat and m_Expires come from the same UtcNow, so the claim and the cache agree.
            Dim Issued As Long = New DateTimeOffset(UtcNow).ToUnixTimeSeconds()
            m_Expires = UtcNow + Lifetime
            Dim Header As New JObject From {{"alg", "RS256"}, {"typ", "JWT"}}
            Dim Payload As New JObject From {{"iss", m_Issuer}, {"sub", m_Subject}, {"iat", Issued}, {"exp", Issued + CLng(Lifetime.TotalSeconds)}}
            ' The JSON is compact, with no whitespace; the signing input is the two base64url
            ' parts joined by a dot.
            Dim SigningInput As String = Base64Url(Encoding.UTF8.GetBytes(Header.ToString(Newtonsoft.Json.Formatting.None))) & "." &
                                         Base64Url(Encoding.UTF8.GetBytes(Payload.ToString(Newtonsoft.Json.Formatting.None)))
            ' ASCII suffices because base64url text is pure ASCII; SHA-256 with PKCS#1 v1.5
            ' padding is what RS256 denotes.
            Dim Signature As Byte() = m_Key.SignData(Encoding.ASCII.GetBytes(SigningInput), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            m_Token = SigningInput & "." & Base64Url(Signature)
            Return m_Token
        End SyncLock
    End Function

    ''' <summary>
    ''' For example, bytes FB FF give standard "+/8=" and base64url "-_8".
    ''' </summary>
    Private Shared Function Base64Url(ByVal Data As Byte()) As String
        Return Convert.ToBase64String(Data).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

End Class
