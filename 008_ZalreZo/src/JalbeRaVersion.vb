Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

Class JalbeRaVersion

	Friend Const UPDATE_HTTP_FOLDER As String = "https://downloads.example/"

	Friend Const PRERELEASE_FOLDER As String = "prerelease/"

	Friend Const PRERELEASE_KEY_INVALID As String = "The pre-release key should be 32 letters and digits (0-9, a-f), as given in the pre-release email."

	' Shown when the key's version manifest is not found on the download server.
	Friend Const PRERELEASE_KEY_UNKNOWN As String = "That pre-release key was not recognised by the OAS download server. Check it was entered exactly as given."

	Private Shared m_SystemErrorUpdateOASVersion01 As Boolean = False
	Private Shared m_SystemErrorUpdateOASVersion02 As Boolean = False

	Friend Shared SystemErrorUpdateOASVersion02 As Boolean = False
	Friend Shared SystemErrorUpdateOASVersion03 As Boolean = False


	Friend Shared UpdateInProgress As Boolean = False
	Friend Shared UpdateStatusChecked As Boolean = False
	Friend Shared StartUpdate As Boolean = False
	Friend Shared UpdateZipFilePath As String = ""
	Friend Shared OASZipFilePath As String = ""

	Friend Shared UpdateZipSubDirectory As String = ""
	Friend Shared OASZipSubDirectory As String = ""

	Friend Shared UpdateVersionTimer As Timer = New Timer(AddressOf UpdateOASVersion, Nothing, Timeout.Infinite, Timeout.Infinite)

	Friend Shared VersionUpdateList As New List(Of Object)

	Friend Shared VersionUpdateSuccess As Boolean = False
	Friend Shared VersionUpdateFailure As Boolean = False

	''' <summary>
	''' Entry point from the web app for updating the version.
	''' </summary>
	''' <param name="SecUserName"></param>
	''' <param name="SecPasswordEncrypted"></param>
	''' <param name="Values"></param>
	Friend Shared Function SecureUpdateOASVersion(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Values() As Object) As Object()

		Dim SystemError(1) As String
		Try

			Dim AccessMessage As String = ""

			If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "UpdateOASVersion", AccessMessage, True) = False Then
				Return {"Error", "Invalid Security Access for updating version" & vbCrLf & vbCrLf & AccessMessage}
			End If

			AccessMessage = ""
			If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "StopRuntime", AccessMessage, False) = False Then
				Return {"Error", "Invalid Security Access for stopping Runtime" & vbCrLf & vbCrLf & AccessMessage}
			End If

			Return localUpdateOASVersion(Values)

		Catch ex As Exception
			If OASLogs.m_LogErrors = True Then OASLogs.LogError("UpdateOASVersion: Main Exception: " & ex.Message)
			SystemError(0) = "Error"
			SystemError(1) = "Error updating version."
			Return SystemError
		End Try
	End Function

	''' <summary>
	''' Maps the running platform to the client sub-directory names on the download server and
	''' the per-platform zip file names. Mirrors the paths in oas-versions.txt /
	''' oas-update-versions.txt.
	''' </summary>
	Private Shared Sub GetPlatformPaths(ByRef subFolder As String, ByRef updateSubFolder As String, ByRef oasZip As String, ByRef updateZip As String)

		Dim windowsCore As Boolean = True

		If OASSystem.LinuxOS Then

			Select Case OASSystem.NETCoreProcessType

				Case "arm"

					subFolder = "linux-arm/"
					updateSubFolder = "linux-arm-update/"
					oasZip = "oas-linux-arm.zip"
					updateZip = "oas-update-linux-arm.zip"

				Case "arm64"

					subFolder = "linux-arm64/"
					updateSubFolder = "linux-arm64-update/"
					oasZip = "oas-linux-arm64.zip"
					updateZip = "oas-update-linux-arm64.zip"

				Case Else

					subFolder = "linux/"
					updateSubFolder = "linux-update/"
					oasZip = "oas-linux.zip"
					updateZip = "oas-update-linux.zip"

			End Select

		ElseIf windowsCore Then

			subFolder = "win-core/"
			updateSubFolder = "win-core-update/"
			oasZip = "oas-win.zip"
			updateZip = "oas-update-win.zip"

		Else

			subFolder = "windows/"
			updateSubFolder = "windows-update/"
			oasZip = "oas-windows.zip"
			updateZip = "oas-update-windows.zip"

		End If

	End Sub

	''' <summary>
	''' The version of this OAS package as major.minor.revision (without the leading V).
	''' </summary>
	Private Shared Function CurrentProductVersion() As String
		Try
			Dim Version As Version = System.Reflection.Assembly.GetEntryAssembly.GetName.Version
			Return Version.Major.ToString & "." & Version.Minor.ToString("00") & "." & Version.Revision.ToString("0000")
		Catch
			Return ""
		End Try
	End Function

	Private Shared m_DownloadInProgress As Boolean = False
	Private Shared ReadOnly m_DownloadLock As New Object

	' A pre-release key is 32 letters and digits, as given in the pre-release email.
	Private Shared ReadOnly PrereleaseKeyRegex As New Regex("^[0-9a-f]{32}$")

	' A single line of an oas-versions.txt / oas-update-versions.txt file: a "V" followed by
	' a major.minor.build version.
	Private Shared ReadOnly ManifestLineRegex As New Regex("^V\d+\.\d+\.\d+$")

	''' <summary>
	''' Downloads a single small text file (e.g. oas-versions.txt) from the download server.
	''' </summary>
	Friend Shared Function DownloadText(ByVal url As String) As String
		Using client As New HttpClient
			client.DefaultRequestHeaders.Add("User-Agent", "OAS-Config-App")
			client.Timeout = TimeSpan.FromSeconds(60)
			Return client.GetStringAsync(url).GetAwaiter().GetResult()
		End Using
	End Function

	''' <summary>
	''' Validates a pre-release key: empty means the public release. Returns the normalised
	''' key, or Nothing if it is invalid.
	''' </summary>
	Friend Shared Function NormalizePrereleaseKey(ByVal key As String) As String
		Dim k As String = If(key, "").Trim.ToLowerInvariant
		If k = "" Then Return ""
		If PrereleaseKeyRegex.IsMatch(k) = False Then Return Nothing
		Return k
	End Function

	''' <summary>
	''' Returns the download folder for a pre-release key: the public folder for an empty key,
	''' otherwise the key's unguessable sub-folder.
	''' </summary>
	Friend Shared Function DownloadBase(ByVal prereleaseKey As String) As String
		If String.IsNullOrEmpty(prereleaseKey) Then Return UPDATE_HTTP_FOLDER
		Return UPDATE_HTTP_FOLDER & PRERELEASE_FOLDER & prereleaseKey & "/"
	End Function

	''' <summary>
	''' Downloads a version manifest (oas-versions.txt / oas-update-versions.txt), returning
	''' its text, or Nothing if the file does not exist or is forbidden (404 / 403 -- an
	''' inactive or absent key).
	''' </summary>
	Friend Shared Function TryDownloadManifest(ByVal url As String) As String
		Using client As New HttpClient
			client.DefaultRequestHeaders.Add("User-Agent", "OAS-Config-App")
			client.Timeout = TimeSpan.FromSeconds(60)
			Using response As HttpResponseMessage = client.GetAsync(url).GetAwaiter().GetResult()
				If response.StatusCode = HttpStatusCode.NotFound OrElse response.StatusCode = HttpStatusCode.Forbidden Then Return Nothing
				response.EnsureSuccessStatusCode()
				Dim manifest As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
				' Guard against a 200 that returns something other than the manifest (e.g. a
				' portal error page or an unexpected redirect target).
				If ManifestLineRegex.IsMatch(LatestVersionPath(manifest)) = False Then Return Nothing
				Return manifest
			End Using
		End Using
	End Function

	''' <summary>
	''' Resolves a pre-release key to its engine path, update base and update path, from the
	''' key's own manifests. Returns "" on success, or a user-facing message on failure. The
	''' update folder defaults to the public release when the key has no update manifest.
	''' </summary>
	Friend Shared Function ResolvePrerelease(ByVal prereleaseKey As String, ByRef enginePath As String, ByRef updateBase As String, ByRef updatePath As String) As String
		Dim base As String = DownloadBase(prereleaseKey)
		Dim manifest As String = TryDownloadManifest(base & "oas-versions.txt")
		If manifest Is Nothing Then Return PRERELEASE_KEY_UNKNOWN
		enginePath = LatestVersionPath(manifest)

		Dim updateManifest As String = TryDownloadManifest(base & "oas-update-versions.txt")
		If updateManifest IsNot Nothing Then
			updateBase = base
			updatePath = LatestVersionPath(updateManifest)
		Else
			updateBase = UPDATE_HTTP_FOLDER
			updatePath = LatestVersionPath(DownloadText(UPDATE_HTTP_FOLDER & "oas-update-versions.txt"))
		End If

		Return ""
	End Function

	''' <summary>
	''' Returns the latest (highest major.minor.build) version path line of a version manifest,
	''' including any leading "V". For the zero-padded dotted format of the lines, the last
	''' line after sorting is the latest.
	''' </summary>
	Friend Shared Function LatestVersionPath(ByVal manifest As String) As String
		Dim lines As New List(Of String)(
			manifest.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
		If lines.Count = 0 Then Return ""
		lines.Sort()
		Return lines(lines.Count - 1).Trim
	End Function

	''' <summary>
	''' Entry point from the web app: compares the running version with the latest version,
	''' which comes from the main release, or from a pre-release key's own version manifests.
	''' </summary>
	Friend Shared Function SecureGetUpdateVersionInfo(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, Optional ByVal PrereleaseKey As String = "") As Object()
		Dim AccessMessage As String = ""
		If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "UpdateOASVersion", AccessMessage, True) = False Then
			Return {"Error", "Invalid Security Access for updating version" & vbCrLf & vbCrLf & AccessMessage}
		End If

		Dim prereleaseKeyValue As String = NormalizePrereleaseKey(PrereleaseKey)
		If prereleaseKeyValue Is Nothing Then Return {"Error", PRERELEASE_KEY_INVALID}

		Dim LicenceExpired As Boolean = (New Date(OASLicense.ExpirationYear, OASLicense.ExpirationMonth, OASLicense.ExpirationDay) < DateTime.Now)
		Dim CurrentVersion As String = CurrentProductVersion()

		' Latest version -- for the public release, and for a pre-release key, from the
		' key's own version manifest.
		Dim AvailableVersion As String = ""
		Try
			If prereleaseKeyValue = "" Then
				AvailableVersion = LatestVersionPath(DownloadText(UPDATE_HTTP_FOLDER & "oas-versions.txt"))
			Else
				Dim manifest As String = TryDownloadManifest(DownloadBase(prereleaseKeyValue) & "oas-versions.txt")
				If manifest Is Nothing Then Return {"Error", PRERELEASE_KEY_UNKNOWN}
				AvailableVersion = LatestVersionPath(manifest)
			End If
			AvailableVersion = If(AvailableVersion.StartsWith("V"), AvailableVersion.Substring(1), AvailableVersion)
		Catch ex As Exception
			Return {"Error", "Could not reach the OAS download server: " & ex.Message}
		End Try

		Return {"Success", CurrentVersion, AvailableVersion, LicenceExpired}
	End Function

	''' <summary>
	''' Entry point: downloads the latest version and updates it locally (the same mechanism
	''' as a file transfer). The downloads are performed one at a time, from a background
	''' thread -- this call returns immediately.
	''' </summary>
	''' <param name="PrereleaseKey">Empty for the public release, or a pre-release key.</param>
	Friend Shared Function SecureDownloadAndUpdateOASVersion(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, Optional ByVal PrereleaseKey As String = "") As Object()
		' Captured by the background thread.
		Dim userName As String = SecUserName
		Dim passwordEncrypted As String = SecPasswordEncrypted

		Dim AccessMessage As String = ""
		If OASUsers.ValidUserID(userName, passwordEncrypted, "UpdateOASVersion", AccessMessage, True) = False Then
			Return {"Error", "Invalid Security Access for updating version" & vbCrLf & vbCrLf & AccessMessage}
		End If

		Dim prereleaseKeyValue As String = NormalizePrereleaseKey(PrereleaseKey)
		If prereleaseKeyValue Is Nothing Then Return {"Error", PRERELEASE_KEY_INVALID}

		If New Date(OASLicense.ExpirationYear, OASLicense.ExpirationMonth, OASLicense.ExpirationDay) < DateTime.Now Then
			Return {"Error", "Maintenance has expired; update not allowed."}
		End If

		SyncLock m_DownloadLock
			If UpdateInProgress OrElse m_DownloadInProgress Then Return {"Error", "Update is already in progress."}
			m_DownloadInProgress = True
		End SyncLock

		' URL paths, mirroring the layout of oas-versions.txt / oas-update-versions.txt,
		' resolved for the public release or a pre-release key.
		Dim OASSubPath As String = ""
		Dim UpdateSubPath As String = ""
		Dim OASZipName As String = ""
		Dim UpdateZipName As String = ""
		GetPlatformPaths(OASSubPath, UpdateSubPath, OASZipName, UpdateZipName)

		Dim httpBase As String = DownloadBase(prereleaseKeyValue)
		Dim updateHttpBase As String = UPDATE_HTTP_FOLDER
		Dim OASVersionPath As String = ""
		Dim UpdateVersionPath As String = ""

		Try
			If prereleaseKeyValue = "" Then
				OASVersionPath = LatestVersionPath(DownloadText(UPDATE_HTTP_FOLDER & "oas-versions.txt"))
				UpdateVersionPath = LatestVersionPath(DownloadText(UPDATE_HTTP_FOLDER & "oas-update-versions.txt"))
			Else
				' Pre-release: the engine and its matching update both come from the key's
				' own manifests.
				Dim resolveError As String = ResolvePrerelease(prereleaseKeyValue, OASVersionPath, updateHttpBase, UpdateVersionPath)
				If resolveError <> "" Then m_DownloadInProgress = False : Return {"Error", resolveError}
			End If

			If OASVersionPath = "" OrElse UpdateVersionPath = "" Then m_DownloadInProgress = False : Return {"Error", "Could not determine the latest version from the download server."}

			httpBase = httpBase & OASSubPath & OASVersionPath & "/" & OASZipName
			updateHttpBase = updateHttpBase & UpdateSubPath & UpdateVersionPath & "/" & UpdateZipName
		Catch ex As Exception
			m_DownloadInProgress = False
			Return {"Error", "Could not reach the OAS download server: " & ex.Message}
		End Try

		' Captured by the background thread.
		Dim OASZipSubDirectoryValue As String = OASZipName.Substring(0, OASZipName.Length - 4)
		Dim UpdateZipSubDirectoryValue As String = UpdateZipName.Substring(0, UpdateZipName.Length - 4)

		Task.Run(Sub()
					 Try
						 Dim OASVersionBytes() As Byte
						 Dim UpdateVersionBytes() As Byte

						 Using client As New HttpClient
							 client.DefaultRequestHeaders.Add("User-Agent", "OAS-Config-App")
							 client.Timeout = TimeSpan.FromMinutes(20)
							 OASVersionBytes = client.GetByteArrayAsync(httpBase).GetAwaiter().GetResult()
							 UpdateVersionBytes = client.GetByteArrayAsync(updateHttpBase).GetAwaiter().GetResult()
						 End Using

						 ' The same updater path a file transfer takes.
						 Dim stageResult() As Object = SecureUpdateOASVersion(userName, passwordEncrypted, {1, OASVersionBytes, UpdateVersionBytes, OASZipSubDirectoryValue, UpdateZipSubDirectoryValue})
						 If stageResult IsNot Nothing AndAlso stageResult.Length > 1 AndAlso CStr(stageResult(0)) = "Error" Then
							 If OASLogs.m_LogErrors = True Then OASLogs.LogError("SecureDownloadAndUpdateOASVersion (background): " & CStr(stageResult(1)))
							 OASLogs.LogSystemError(0, True, "Update Version", "Download", "Processing", 1, "Failed to stage the update: " & CStr(stageResult(1)), False, False, "")
						 End If
					 Catch ex As Exception
						 If OASLogs.m_LogErrors = True Then OASLogs.LogError("SecureDownloadAndUpdateOASVersion (background): " & ex.Message)
						 OASLogs.LogSystemError(0, True, "Update Version", "Download", "Processing", 1, "Failed to download/stage the update: " & ex.Message, False, False, "")
					 Finally
						 m_DownloadInProgress = False
					 End Try
				 End Sub)

		Return {"Success"}
	End Function

	''' <summary>
	''' Returns the downloads folder used for staging files during an update, matching the
	''' layout of the client-driven update path.
	''' </summary>
	Friend Shared Function DownloadsFolder() As String
		Dim BaseDirectory As String = OASSystem.baseDir
		BaseDirectory = BaseDirectory.Remove(BaseDirectory.Length - 1) 'Remove the trailing "/" or "\"
		Dim LastDirectory As Integer = BaseDirectory.LastIndexOf(Path.DirectorySeparatorChar)
		If LastDirectory > -1 Then BaseDirectory = BaseDirectory.Remove(LastDirectory)
		BaseDirectory = BaseDirectory & Path.DirectorySeparatorChar
		Dim DownloadsPath As String = BaseDirectory & "OASDownloads"
		If Directory.Exists(DownloadsPath) = False Then
			' Fall back to detecting any OEM Short Product Name
			Dim DownloadsPath2 As String = BaseDirectory & OEMSettings.OEM_Short_Product_Name & " Downloads"
			If Directory.Exists(DownloadsPath2) = True Then
				DownloadsPath = DownloadsPath2
			End If
		End If
		Return DownloadsPath
	End Function


	''' <summary>
	''' Receives the OAS Version/Update Zip file bytes and writes those to file so that the updating can proceed.
	''' </summary>
	''' <param name="Values"> Contains byte data for the OAS client version, and the OAS Update program version.
	''' </param>
	Private Shared Function localUpdateOASVersion(ByVal Values() As Object) As Object()

		Dim SystemError(1) As Object
		If UpdateInProgress = True Then
			SystemError(0) = "Error"
			SystemError(1) = "Update is already in progress."
			Return SystemError
		End If
		Try
			If New Date(OASLicense.ExpirationYear, OASLicense.ExpirationMonth, OASLicense.ExpirationDay) < DateTime.Now Then
				SystemError(0) = "Error"
				SystemError(1) = "Maintenance has expired."
				Return SystemError
			End If

			Dim MajorVersion As Integer = CInt(Values(0))
			Dim OASVersionBytes() As Byte = CType(Values(1), Byte())
			Dim UpdateVersionBytes() As Byte = CType(Values(2), Byte())
			OASZipSubDirectory = CStr(Values(3))
			UpdateZipSubDirectory = CStr(Values(4))

			Dim FilePath As String = DownloadsFolder()

			OASZipFilePath = FilePath & Path.DirectorySeparatorChar & "transferred-oas-file.zip"
			UpdateZipFilePath = FilePath & Path.DirectorySeparatorChar & "transferred-update-file.zip"

			If Not Directory.Exists(FilePath) Then
				Try
					Directory.CreateDirectory(FilePath)
				Catch ex As Exception
					SystemError(0) = "Error"
					SystemError(1) = "Error creating directory " & FilePath & vbCrLf & ex.Message
					Return SystemError
				End Try
			End If

			Try
				File.WriteAllBytes(OASZipFilePath, OASVersionBytes)
				File.WriteAllBytes(UpdateZipFilePath, UpdateVersionBytes)
			Catch ex As Exception
				SystemError(0) = "Error"
				SystemError(1) = "Error writing transferred files to directory " & FilePath & vbCrLf & ex.Message
				Return SystemError
			End Try

			StartUpdate = True

			Dim returnValues(0) As Object
			returnValues(0) = "Success"
			Return returnValues

		Catch ex As Exception
			If OASLogs.m_LogErrors = True Then OASLogs.LogError("Update OAS Version: Main Exception: " & ex.Message)
			SystemError(0) = "Error"
			SystemError(1) = "Error Updating OAS Version." & vbCrLf & ex.Message
			Return SystemError
		End Try
	End Function

	Private Shared Sub UpdateOASVersion(ByVal state As Object)
		Try
			'Stop the Main Timer.
			UpdateVersionTimer.Change(Timeout.Infinite, Timeout.Infinite)

			If UpdateInProgress = True Then Exit Sub
			UpdateInProgress = True

			If m_SystemErrorUpdateOASVersion01 = True Then
				m_SystemErrorUpdateOASVersion01 = False
				OASLogs.LogSystemError(0, False, "Update Version", "Main", "Processing", 1, "Starting OAS Version Update", False, False, "")
			End If

			Dim UpdateVersion As New ClassOASVersionUpdate()
			If UpdateVersion.Start() = True Then Exit Sub
		Catch ex As Exception
			OASLogs.LogSystemErrorWithStack(0, True, "Update Version", "Main", "Processing", 1, "Failure updating OAS Version" & ex.Message, False, False, "", New StackFrame(0, True))
			m_SystemErrorUpdateOASVersion01 = True
		End Try
		UpdateInProgress = False
	End Sub

	''' <summary>
	''' Reads the version Update status if such exists.
	''' </summary>
	Friend Shared Sub ReadUpdateStatus()
		VersionUpdateList.Clear()
		Dim sr As StreamReader = Nothing
		Dim NewLine As String = "blank"
		Dim Failure As Boolean = False
		Dim Success As Boolean = False
		Dim ErrorMessage As String = ""

		Try
			Dim Filename As String = OASSystem.baseDir & "UpdateStatus.txt"
			If Not File.Exists(Filename) Then
				If m_SystemErrorUpdateOASVersion02 = True Then
					m_SystemErrorUpdateOASVersion02 = False
					OASLogs.LogSystemError(0, False, "Update Version", "Status", "Result", 1, "Update Status Reset", False, False, "")
				End If
				Exit Sub
			End If

			sr = New StreamReader(Filename)

			While NewLine IsNot Nothing
				NewLine = sr.ReadLine
				If NewLine IsNot Nothing Then
					If NewLine.Length > 0 Then
						If NewLine.StartsWith("Failure:") Then
							ErrorMessage = NewLine
							Failure = True
						ElseIf NewLine.StartsWith("Success:") Then
							Success = True
							ErrorMessage = NewLine
							Failure = False
						End If
						VersionUpdateList.Add(NewLine)
					End If
				End If
			End While
			sr.Close()

		Catch ex As Exception
			Try
				If sr IsNot Nothing Then sr.Close()
			Catch ex2 As Exception

			End Try
		End Try


		If Failure = True Then
			m_SystemErrorUpdateOASVersion02 = True
			OASLogs.LogSystemErrorWithStack(0, True, "Update Version", "Status", "Result", 1, ErrorMessage, False, False, "", New StackFrame(0, True))
		ElseIf m_SystemErrorUpdateOASVersion02 = True Then
			m_SystemErrorUpdateOASVersion02 = False
			If Success = True Then
				OASLogs.LogSystemError(0, False, "Update Version", "Status", "Result", 1, ErrorMessage, False, False, "")
			Else
				OASLogs.LogSystemError(0, False, "Update Version", "Status", "Result", 1, "Update Status Reset", False, False, "")
			End If
		End If
		VersionUpdateSuccess = Success
		VersionUpdateFailure = Failure

	End Sub
End Class

Public Class OASVersion

	Friend Shared VersionNumber As Integer = 315
End Class
