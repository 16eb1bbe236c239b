Imports System.Security.Cryptography
Imports System.Text

'================================================================================================
'   MCP (Model Context Protocol) API Key Module
'   Provides API key generation and validation for MCP client connections
'
'   API Key Format: oasmcp_<encrypted_payload>
'   Payload: username|encrypted_password|timestamp
'   Encryption: AES-256 with derived key
'
'   Security Integration:
'   - Uses existing OASSecurity system for user validation
'================================================================================================

''' <summary>
''' MCP API Key management for client authentication.
''' Keys are tied to user credentials and validated against the security system.
''' </summary>
Friend Class MCPApiKeys

    ' ============================================================================================
    ' Constants
    ' ============================================================================================

    Private Const API_KEY_PREFIX As String = "oasmcp_"
    Private Const ENCRYPTION_KEY As String = "<MCP_API_KEY_ENCRYPTION_SECRET>"
    Private Const SEPARATOR As String = "|"

    ' ============================================================================================
    ' API Key Generation
    ' ============================================================================================

    ''' <summary>
    ''' Generate an API key for a user with their encrypted password.
    ''' </summary>
    ''' <param name="username">The username</param>
    ''' <param name="encryptedPassword">The encrypted password from OASSecurity</param>
    ''' <returns>API key string or Nothing on failure</returns>
    Friend Shared Function GenerateApiKey(username As String, encryptedPassword As String) As String
        Try
            ' Create timestamp for key creation
            Dim timestamp As String = DateTime.UtcNow.ToString("yyyyMMddHHmmss")

            ' Create the payload: username|encrypted_password|timestamp
            Dim payload As String = username & SEPARATOR & encryptedPassword & SEPARATOR & timestamp

            ' Encrypt the payload
            Dim encryptedPayload As String = EncryptString(payload)

            ' Return the API key with prefix
            Return API_KEY_PREFIX & encryptedPayload

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' ============================================================================================
    ' API Key Validation
    ' ============================================================================================

    ''' <summary>
    ''' Validate an API key and extract credentials.
    ''' This performs a two-step validation:
    ''' 1. Decrypt and validate the key format
    ''' 2. Validate the credentials against OASSecurity
    ''' </summary>
    ''' <param name="apiKey">The API key to validate</param>
    ''' <param name="username">Output: the username read from the key</param>
    ''' <param name="encryptedPassword">Output: the encrypted password read from the key</param>
    ''' <returns>True if the API key is valid and credentials are verified</returns>
    Friend Shared Function ValidateApiKey(apiKey As String, ByRef username As String, ByRef encryptedPassword As String) As Boolean
        username = ""
        encryptedPassword = ""

        Try
            ' Check prefix
            If String.IsNullOrEmpty(apiKey) Then
                If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key: Empty key provided")
                Return False
            End If

            If Not apiKey.StartsWith(API_KEY_PREFIX) Then
                If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key: Key doesn't start with expected prefix")
                Return False
            End If

            ' Remove prefix
            Dim encryptedPayload As String = apiKey.Substring(API_KEY_PREFIX.Length)

            ' Decrypt the payload
            If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key: Attempting to decrypt key, length: " & encryptedPayload.Length.ToString)
            Dim payload As String = DecryptString(encryptedPayload)

            If String.IsNullOrEmpty(payload) Then
                If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key: Decryption failed - returned empty payload")
                Return False
            End If
            If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key: Decryption succeeded, parsing payload")

            ' Parse the payload
            Dim parts As String() = payload.Split({SEPARATOR}, StringSplitOptions.None)
            If parts.Length < 3 Then
                If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key: Invalid payload format - expected 3 parts, got " & parts.Length.ToString)
                Return False
            End If

            username = parts(0)
            encryptedPassword = parts(1)
            ' parts(2) is the timestamp

            ' Validate credentials against OASSecurity
            If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key: Parsed - Username: " & username & ", validating against security system")
            If OASSecurity.Securities IsNot Nothing AndAlso OASSecurity.Securities.Ready Then
                Dim isValid As Boolean = OASSecurity.Securities.CheckIfValidUser(username, encryptedPassword)
                If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key: Security validation result: " & isValid.ToString)
                Return isValid
            End If

            If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key: Security system not ready")

            ' Security system is not available
            Return False

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("MCP API Key validation error: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Create an API key for a user who already exists in the security system.
    ''' Gets the encrypted password from OASSecurity and generates a key.
    ''' </summary>
    ''' <param name="username">The username</param>
    ''' <returns>API key string or Nothing if user not found or key generation fails</returns>
    Friend Shared Function CreateApiKeyForUser(username As String) As String
        Try
            If String.IsNullOrEmpty(username) Then
                Return Nothing
            End If

            ' Check if security system is ready
            If OASSecurity.Securities Is Nothing OrElse Not OASSecurity.Securities.Ready Then
                Return Nothing
            End If

            ' Get the encrypted password for this user
            Dim encryptedPassword As String = OASSecurity.Securities.GetEncryptedPasswordForUser(username)
            If String.IsNullOrEmpty(encryptedPassword) Then
                Return Nothing
            End If

            ' Generate the API key
            Return GenerateApiKey(username, encryptedPassword)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get or generate a stable API key for a user.
    ''' The payload holds no changing timestamp - it's based only on username and encrypted password.
    ''' </summary>
    ''' <param name="username">The username</param>
    ''' <returns>API key string or empty string on failure</returns>
    Friend Shared Function GetStableApiKeyForUser(username As String) As String
        Try
            If String.IsNullOrEmpty(username) Then
                Return ""
            End If

            ' Check if security system is ready
            If OASSecurity.Securities Is Nothing OrElse Not OASSecurity.Securities.Ready Then
                Return ""
            End If

            ' Get the encrypted password for this user
            Dim encryptedPassword As String = OASSecurity.Securities.GetEncryptedPasswordForUser(username)
            If String.IsNullOrEmpty(encryptedPassword) Then
                Return ""
            End If

            ' Generate a stable API key (without timestamp that changes)
            Return GenerateStableApiKey(username, encryptedPassword)

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Generate an API key whose payload doesn't change.
    ''' This is based on username and encrypted password only (no timestamp).
    ''' </summary>
    Private Shared Function GenerateStableApiKey(username As String, encryptedPassword As String) As String
        Try
            ' Create the payload without timestamp - username|encrypted_password|0
            Dim stablePayload As String = username & SEPARATOR & encryptedPassword & SEPARATOR & "0"

            ' Encrypt the payload
            Dim encryptedPayload As String = EncryptString(stablePayload)

            ' Return the API key with prefix
            Return API_KEY_PREFIX & encryptedPayload

        Catch ex As Exception
            Return ""
        End Try
    End Function


    ' ============================================================================================
    ' Encryption Helpers
    ' ============================================================================================

    ''' <summary>
    ''' Encrypt a string using AES encryption
    ''' </summary>
    Private Shared Function EncryptString(plainText As String) As String
        Try
            Using aesAlg As Aes = Aes.Create()
                aesAlg.Key = DeriveKey(ENCRYPTION_KEY)
                aesAlg.GenerateIV()

                Using encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)
                    Dim plainBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
                    Dim cipherBytes As Byte() = encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length)

                    ' Prepend IV to cipher text
                    Dim result As Byte() = New Byte(aesAlg.IV.Length + cipherBytes.Length - 1) {}
                    Array.Copy(aesAlg.IV, 0, result, 0, aesAlg.IV.Length)
                    Array.Copy(cipherBytes, 0, result, aesAlg.IV.Length, cipherBytes.Length)

                    ' URL-safe Base64 encoding
                    Return Convert.ToBase64String(result).Replace("+", "-").Replace("/", "_").Replace("=", "")
                End Using
            End Using

        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Decrypt a string using AES decryption
    ''' </summary>
    Private Shared Function DecryptString(encryptedText As String) As String
        Try
            ' Restore Base64 padding
            Dim base64 As String = encryptedText.Replace("-", "+").Replace("_", "/")
            Select Case base64.Length Mod 4
                Case 2 : base64 &= "=="
                Case 3 : base64 &= "="
            End Select

            Dim fullCipher As Byte() = Convert.FromBase64String(base64)

            If fullCipher.Length < 17 Then ' At least IV (16) + some data
                If OASLogs.m_LogTransactionsNetworking Then OASLogs.LogTransaction("MCP API Key Decrypt: Data too short - " & fullCipher.Length.ToString & " bytes")
                Return Nothing
            End If

            Using aesAlg As Aes = Aes.Create()
                aesAlg.Key = DeriveKey(ENCRYPTION_KEY)

                ' Extract IV from the beginning
                Dim iv As Byte() = New Byte(15) {}
                Array.Copy(fullCipher, 0, iv, 0, 16)
                aesAlg.IV = iv

                ' Extract cipher text
                Dim cipherText As Byte() = New Byte(fullCipher.Length - 17) {}
                Array.Copy(fullCipher, 16, cipherText, 0, cipherText.Length)

                Using decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)
                    Dim plainBytes As Byte() = decryptor.TransformFinalBlock(cipherText, 0, cipherText.Length)
                    Return Encoding.UTF8.GetString(plainBytes)
                End Using
            End Using

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("MCP API Key Decrypt error: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Derive an encryption key from a password using SHA-256
    ''' </summary>
    Private Shared Function DeriveKey(password As String) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(password))
        End Using
    End Function

    ' ============================================================================================
    ' Cleartext Password Support
    ' ============================================================================================

    ''' <summary>
    ''' Create an API key from a cleartext password.
    ''' Encrypts the cleartext and computes the AB value used by the security system.
    ''' </summary>
    ''' <param name="username">The username</param>
    ''' <param name="cleartextPassword">The cleartext password</param>
    ''' <returns>API key string or Nothing if validation or encryption fails</returns>
    Friend Shared Function CreateApiKeyFromCredentials(username As String, cleartextPassword As String) As String
        Try
            ' Encrypt the cleartext password using ClassSecEncrypt
            Dim secEncrypt As New ClassSecEncrypt(ClassSecurities.PasswordEncryptionKey)
            Dim encryptedPassword As String = secEncrypt.EncryptData(cleartextPassword)

            ' Compute the AB value for compatibility with OASSecurity.Securities
            Dim abValue As String = BrilaRel.ABFunctions.ComputeABAsString(username, encryptedPassword)

            ' Validate user exists and password is correct using the AB value
            If OASSecurity.Securities IsNot Nothing AndAlso OASSecurity.Securities.Ready Then
                If Not OASSecurity.Securities.CheckIfValidUser(username, abValue) Then
                    Return Nothing
                End If
            End If

            ' Generate the API key using the computed AB value
            Return GenerateApiKey(username, abValue)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
