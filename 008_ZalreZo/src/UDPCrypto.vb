' Encrypts outgoing UDP datagrams with AES-GCM and decrypts incoming ones, using a key and an
' on/off flag held in module state guarded by s_lock. Reload derives a 32-byte key from the
' passphrase with SHA-256. It runs lazily on the first IsEnabled or GetState call, or after
' WriteConfig. Encrypt and TryDecrypt never call Reload, so before the first load Encrypt passes
' data through and TryDecrypt returns Nothing. SelfTest runs one round trip through both.
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Friend Module UDPCrypto

	' ---------------------------------------------------------------------------
	'	Optional AES-256-GCM encryption for OAS UDP datagrams.
	'
	'	Wire format of an encrypted datagram:
	'		"OAS1" (4 bytes)  |  12-byte nonce  |  16-byte tag  |  ciphertext
	'
	'	Key derivation = SHA-256 of a shared passphrase, loaded from
	'	<ProgramData>\OAS\secure_udp.conf or the environment variable
	'	OAS_SECURE_UDP_PASSPHRASE.  If encryption is not enabled Encrypt
	'	simply passes data through unchanged.
	' ---------------------------------------------------------------------------

	Private ReadOnly MAGIC As Byte() = {79, 65, 83, 49}	' "OAS1"
	Private Const NONCE_LEN As Integer = 12
	Private Const TAG_LEN As Integer = 16
	Private Const HDR As Integer = 32			' 4 magic + 12 nonce + 16 tag

	Private ReadOnly s_lock As New Object
	''' <summary>
	''' Set at the start of Reload, so a failed file read still counts as loaded and is not retried
	''' automatically.
	''' </summary>
	Private s_loaded As Boolean = False
	Private s_enabled As Boolean = False
	Private s_key As Byte() = Nothing

	''' <summary>
	''' Creating the directory is a side effect here. Failures are ignored, so a later write to the
	''' returned path may throw instead.
	''' </summary>
	Private Function ConfigPath() As String

		Dim dir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "OAS")
		Try
			If IO.Directory.Exists(dir) = False Then IO.Directory.CreateDirectory(dir)
		Catch
		End Try
		Return IO.Path.Combine(dir, "secure_udp.conf")

	End Function

	''' <summary>
	''' Clears all state first, then rebuilds it. Keys are matched without regard to case and must
	''' have no space before "=". The passphrase keeps its case, and when a key appears more than
	''' once the later line wins.
	''' </summary>
	Friend Sub Reload()

		SyncLock s_lock
			s_loaded = True
			s_enabled = False
			s_key = Nothing

			Dim passphrase As String = ""
			Try
				Dim path As String = ConfigPath()
				If IO.File.Exists(path) Then
					For Each line In IO.File.ReadAllLines(path)
						Dim ln = line.Trim()
						Dim low = ln.ToLowerInvariant()
						If low.StartsWith("enabled=") Then
							' 8 and 11 are the lengths of "enabled=" and "passphrase=". For
							' example, "Enabled= TRUE" yields "true" and turns encryption on.
							Dim v = ln.Substring(8).Trim().ToLowerInvariant()
							s_enabled = (v = "1" OrElse v = "true")
						ElseIf low.StartsWith("passphrase=") Then
							passphrase = ln.Substring(11).Trim()
						End If
					Next
				End If
			Catch
			End Try

			' Environment variable overrides / supplies the passphrase.
			Dim env As String = Environment.GetEnvironmentVariable("OAS_SECURE_UDP_PASSPHRASE")
			' A non-empty variable turns encryption on even when the file says enabled=0.
			If String.IsNullOrEmpty(env) = False Then
				passphrase = env
				s_enabled = True
			End If

			' A blank passphrase leaves encryption off even when enabled=1 is set.
			If s_enabled AndAlso passphrase <> "" Then
				Using sha As SHA256 = SHA256.Create()
					s_key = sha.ComputeHash(Encoding.UTF8.GetBytes(passphrase))
				End Using
			Else
				s_enabled = False
			End If
		End SyncLock

	End Sub

	''' <summary>
	''' Overwrites the whole file with exactly two lines, then reloads so the change takes effect at
	''' once. A write failure propagates to the caller.
	''' </summary>
	Friend Sub WriteConfig(enabled As Boolean, passphrase As String)

		IO.File.WriteAllText(ConfigPath(), "enabled=" & If(enabled, "1", "0") & Environment.NewLine & "passphrase=" & passphrase & Environment.NewLine)
		Reload()

	End Sub

	Friend Function IsEnabled() As Boolean

		If s_loaded = False Then Reload()
		SyncLock s_lock
			Return (s_enabled AndAlso s_key IsNot Nothing)
		End SyncLock

	End Function

	Friend Sub GetState(ByRef enabled As Boolean, ByRef hasKey As Boolean)

		If s_loaded = False Then Reload()
		SyncLock s_lock
			enabled = s_enabled
			hasKey = (s_key IsNot Nothing)
		End SyncLock

	End Sub

	''' <summary>
	''' A fresh random nonce is drawn on every call. The ciphertext is as long as the plaintext, so
	''' a 100-byte input yields a 132-byte packet.
	''' </summary>
	Friend Function Encrypt(plain As Byte()) As Byte()

		If plain Is Nothing Then Return plain

		Dim key As Byte()
		SyncLock s_lock
			' Returning inside SyncLock still releases the lock.
			If s_enabled = False OrElse s_key Is Nothing Then Return plain
			key = s_key
		End SyncLock

		Dim nonce(NONCE_LEN - 1) As Byte
		RandomNumberGenerator.Fill(nonce)

		Dim ct(plain.Length - 1) As Byte
		Dim tag(TAG_LEN - 1) As Byte
		Using gcm As New AesGcm(key, TAG_LEN)
			gcm.Encrypt(nonce, plain, ct, tag)
		End Using

		Dim pkt(HDR + ct.Length - 1) As Byte
		Array.Copy(MAGIC, 0, pkt, 0, 4)
		Array.Copy(nonce, 0, pkt, 4, NONCE_LEN)
		Array.Copy(tag, 0, pkt, 4 + NONCE_LEN, TAG_LEN)
		Array.Copy(ct, 0, pkt, HDR, ct.Length)
		Return pkt

	End Function

	' A datagram is treated as encrypted only if it carries the OAS1 magic.
	Friend Function LooksEncrypted(packet As Byte()) As Boolean

		If packet Is Nothing OrElse packet.Length < 4 Then Return False
		For i = 0 To 3
			If packet(i) <> MAGIC(i) Then Return False
		Next
		Return True

	End Function

	' Returns the decrypted payload, or Nothing if the datagram is not an
	' encrypted OAS packet (caller should then try to parse it as plaintext).
	Friend Function TryDecrypt(packet As Byte()) As Byte()

		' A packet that has the magic prefix but is shorter than 32 bytes returns Nothing. A
		' packet of exactly 32 bytes decrypts to an empty array.
		If LooksEncrypted(packet) = False OrElse packet.Length < HDR Then Return Nothing

		Dim key As Byte()
		SyncLock s_lock
			key = s_key
		End SyncLock
		If key Is Nothing Then Return Nothing

		Try
			Dim nonce(NONCE_LEN - 1) As Byte
			Dim tag(TAG_LEN - 1) As Byte
			Array.Copy(packet, 4, nonce, 0, NONCE_LEN)
			Array.Copy(packet, 4 + NONCE_LEN, tag, 0, TAG_LEN)
			Dim ctLen As Integer = packet.Length - HDR
			Dim ct(ctLen - 1) As Byte
			Array.Copy(packet, HDR, ct, 0, ctLen)
			Dim pt(ctLen - 1) As Byte
			Using gcm As New AesGcm(key, TAG_LEN)
				gcm.Decrypt(nonce, ct, tag, pt)
			End Using
			Return pt
		Catch
			Return Nothing
		End Try

	End Function

	Friend Function SelfTest() As String

		If IsEnabled() = False Then Return "FAIL: secure UDP is not enabled (set a passphrase)."
		Try
			' The GUID makes each test message unique, so every run checks a new nonce and a new
			' ciphertext.
			Dim msg As Byte() = Encoding.UTF8.GetBytes("OAS secure UDP self-test " & Guid.NewGuid().ToString())
			Dim enc As Byte() = Encrypt(msg)
			If LooksEncrypted(enc) = False Then Return "FAIL: encrypt did not produce an encrypted packet."
			Dim dec As Byte() = TryDecrypt(enc)
			If dec Is Nothing Then Return "FAIL: decrypt returned nothing."
			If Encoding.UTF8.GetString(dec) <> Encoding.UTF8.GetString(msg) Then Return "FAIL: round-trip mismatch."
			Return "OK - AES-256-GCM round-trip succeeded (" & msg.Length.ToString() & " bytes plaintext, " & enc.Length.ToString() & " bytes on the wire)."
		Catch ex As Exception
			Return "FAIL: " & ex.Message
		End Try

	End Function

End Module
