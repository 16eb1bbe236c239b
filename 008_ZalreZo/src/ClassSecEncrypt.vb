Imports System.IO
Imports System.Security.Cryptography
Imports System.Text


Friend NotInheritable Class ClassSecEncrypt

	Private TripleDes As New TripleDESCryptoServiceProvider

	' Sets up the Triple DES Service Provider
	Public Sub New(ByVal key As String)
		Try
			TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
			TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
		Catch ex As Exception
			If FENREVELLogs.m_LogErrors Then
				FENREVELLogs.LogError("ClassSecEncrypt: New: Main Exception: " & ex.Message)
			End If
		End Try
	End Sub

	' Truncates the key to the proper length
	Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
		Try
			Dim sha1 As New SHA1CryptoServiceProvider

			' Key is converted to bytes
			Dim keyBytes() As Byte = Encoding.Unicode.GetBytes(key)

			' Hash is completed
			Dim hash() As Byte = sha1.ComputeHash(keyBytes)

			' Truncate or pad the hash
			ReDim Preserve hash(length - 1)
			Return hash
		Catch ex As Exception
			If FENREVELLogs.m_LogErrors Then
				FENREVELLogs.LogError("ClassSecEncrypt: TruncateHash: Main Exception: " & ex.Message)
			End If
			Return Nothing
		End Try
	End Function

	' Method to Encrypt Strings
	Friend Function EncryptData(ByVal plaintext As String) As String

		' Convert the plaintext string to a byte array. 
		Try
			If plaintext Is Nothing Then
				plaintext = ""
			End If
			Dim plaintextBytes() As Byte = Encoding.Unicode.GetBytes(plaintext)

			' Create the stream.
			Dim ms As New MemoryStream
			' Create the encoder to write to the stream.
			Dim encStream As New CryptoStream(ms, _
			  TripleDes.CreateEncryptor(), _
			  System.Security.Cryptography.CryptoStreamMode.Write)

			' Use the crypto stream to write the byte array to the stream.
			encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
			encStream.FlushFinalBlock()

			' Convert the encrypted stream to a printable string.
			Return Convert.ToBase64String(ms.ToArray)
		Catch ex As Exception
			If FENREVELLogs.m_LogErrors Then
				FENREVELLogs.LogError("ClassSecEncrypt: EncryptData: Main Exception: " & ex.Message)
			End If
			Return ""
		End Try

	End Function

	Friend Function DecryptData(ByVal encryptedtext As String) As String

		Try
			If encryptedtext Is Nothing Then
				encryptedtext = ""
			End If
			' Convert the encrypted text string to a byte array. 
			Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

			' Create the stream.
			Dim ms As New MemoryStream
			' Create the decoder to write to the stream.
			Dim decStream As New CryptoStream(ms, _
			  TripleDes.CreateDecryptor(), _
			  System.Security.Cryptography.CryptoStreamMode.Write)

			' Use the crypto stream to write the byte array to the stream.
			decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
			decStream.FlushFinalBlock()

			' Convert the plaintext stream to a string.
			Return Encoding.Unicode.GetString(ms.ToArray)
		Catch ex As Exception
			If FENREVELLogs.m_LogErrors Then
				FENREVELLogs.LogError("ClassSecEncrypt: DecryptData: Main Exception: " & ex.Message)
			End If
			Return ""
		End Try

	End Function

End Class
