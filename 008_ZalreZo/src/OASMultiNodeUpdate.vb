' Updates a list of remote engines over TCP by sending each one an engine zip and an Update
' Service zip, and keeps the list, the run settings and each node's last result in a JSON file.
' All shared state sits in static fields guarded by s_lock: State loads it lazily, the Save
' methods change it, and GetState copies it into an anonymous object for the panel. Test and
' RunUpdate both probe nodes through Probe and ApplyProbe. StartUpdate hands the selected nodes to
' RunUpdate on a background task, which resolves, downloads and uploads the packages and then
' calls StartVerify. StartVerify polls each engine until ConfirmSentUpdate settles the outcome,
' then counts its bad tags after a settle delay.
Imports System.Net.Sockets
Imports ProtoBuf

Friend Class OASMultiNodeUpdate

	''' <summary>
	''' ApplyProbe refuses engines whose OASVersion is below this value; GetVersionOn also passes
	''' this value as the command number of its version request.
	''' </summary>
	Private Const MIN_PROTOBUF_VERSION As Integer = 300
	''' <summary>
	''' At or above this engine version, ApplyCred sends the credential hash with an empty user;
	''' below it, it sends the user name and the encrypted password.
	''' </summary>
	Private Const MIN_AB_PAYLOAD_VERSION As Integer = 311
	''' <summary>
	''' Milliseconds that PortReachable waits for a TCP connect; Connect divides it by 1000 for its
	''' error text, so 3000 reads as 3 s.
	''' </summary>
	Private Const CONNECT_CHECK_MS As Integer = 3000

	' After installing, the engine restarts, so a probe soon after the upload
	' can fail even though the engine is fine. A post-install check therefore
	' waits before its first probe, and counts bad tags only once the engine
	' is verified on the new version and has had time to settle.
	Private Const VERIFY_FIRST_DELAY_S As Integer = 30
	''' <summary>
	''' Pause between post-install probes; with the 30 s first delay and the 15 minute limit this
	''' gives at most about 59 probes, ignoring the time each probe takes.
	''' </summary>
	Private Const VERIFY_INTERVAL_S As Integer = 15
	''' <summary>
	''' Wait after a probe first confirms the target version, before the after-update bad tag count
	''' is taken.
	''' </summary>
	Private Const BADTAG_SETTLE_S As Integer = 60
	''' <summary>
	''' LoadPublishedVersions appends each notes file name directly to this base, so it must end
	''' with a slash.
	''' </summary>
	Friend Const RELEASE_NOTES_URL As String = "https://solbetix.com/docs/data/"
	''' <summary>
	''' Majors below this are left out of the published list unless they are the newest major.
	''' </summary>
	Private Const FIRST_PUBLISHED_MAJOR As Integer = 17
	''' <summary>
	''' Full name of the group whose totals CountBadTagsOn reads; the match is exact and
	''' case-sensitive.
	''' </summary>
	Private Const ROOT_GROUP_NAME As String = "!@#*^%gxrzbt*&%Group"
	''' <summary>
	''' Time allowed after an upload: ConfirmSentUpdate marks a still-unconfirmed update as not
	''' applied after this, and StartVerify gives up once it has passed.
	''' </summary>
	Friend Shared ReadOnly NotAppliedAfter As TimeSpan = TimeSpan.FromMinutes(15)

	''' <summary>
	''' Guards the saved state, the run flags and the cached server versions, which panel requests,
	''' the run task and the verify tasks all share.
	''' </summary>
	Private Shared ReadOnly s_lock As New Object()
	''' <summary>
	''' Loaded on first use by State and kept for the life of the process; SaveState writes it back.
	''' </summary>
	Private Shared s_state As SavedState = Nothing
	''' <summary>
	''' True from StartUpdate until the Finally block of RunUpdate; while it is set, SaveConfig and
	''' a second StartUpdate are refused.
	''' </summary>
	Private Shared s_running As Boolean = False
	''' <summary>
	''' Set by RequestStop; RunUpdate checks it before each node, so the node already in progress
	''' still finishes.
	''' </summary>
	Private Shared s_stopRequested As Boolean = False
	' Cancelled by CancelVerify to end all pending post-install checks.
	Private Shared s_verifyCts As New Threading.CancellationTokenSource()
	' The newest published versions of the packages, cached by CheckLatest.
	Private Shared s_serverLatestEngine As String = Nothing
	''' <summary>
	''' Newest Update Service folder reported by the server; ResolveUpdatePackage uses it when no
	''' pre-release update folder is set.
	''' </summary>
	Private Shared s_serverLatestUpdate As String = Nothing
	''' <summary>
	''' One-line run summary for the panel; RunUpdate sets it per node and ends with the totals.
	''' </summary>
	Private Shared s_runMessage As String = ""

	' A run updates a set of remote engines to an engine package chosen on
	' this machine: for each engine, the engine package and the Update
	' Service package of the platform it reports, held in (or downloaded to)
	' the downloads folder, are sent to the engine, which installs them
	' itself.

	' Each supported platform: its label, sub-folder names, and the zips its
	' update folders hold.
	Friend Shared ReadOnly Platforms() As PlatformInfo = New PlatformInfo() _
	 {New PlatformInfo("Windows", "windows/", "windows-update/", "oas-windows.zip", "oas-update-windows.zip"),
	  New PlatformInfo("Windows .NET Core", "win-core/", "win-core-update/", "oas-win.zip", "oas-update-win.zip"),
	  New PlatformInfo("Linux x64", "linux/", "linux-update/", "oas-linux.zip", "oas-update-linux.zip"),
	  New PlatformInfo("Linux arm", "linux-arm/", "linux-arm-update/", "oas-linux-arm.zip", "oas-update-linux-arm.zip"),
	  New PlatformInfo("Linux arm64", "linux-arm64/", "linux-arm64-update/", "oas-linux-arm64.zip", "oas-update-linux-arm64.zip")}

	''' <summary>
	''' Matches folder names such as V18.01.0003, case-insensitively; other folders in the downloads
	''' directory are ignored.
	''' </summary>
	Private Shared ReadOnly VersionFolderRegex As New Text.RegularExpressions.Regex("^V\d+\.\d+\.\d+$", Text.RegularExpressions.RegexOptions.IgnoreCase)

	''' <summary>
	''' Key last accepted by CheckLatest; while it is empty, GetState reports no pre-release folders
	''' and EngineBase and UpdateBase use the normal server.
	''' </summary>
	Private Shared s_prereleaseKey As String = ""
	''' <summary>
	''' Pre-release engine folder; EngineBase compares folders against it.
	''' </summary>
	Private Shared s_prereleaseEngine As String = Nothing
	''' <summary>
	''' Pre-release Update Service folder; stays Nothing when the pre-release build base is the
	''' normal server.
	''' </summary>
	Private Shared s_prereleaseUpdate As String = Nothing

	' Majors of the release notes that are never offered as a package.
	Private Shared ReadOnly UnpublishedMajors() As Integer = {18}

	' The published versions, newest first - every version of the newest
	' major and the newest version of each older one - with their release
	' dates, read from the release notes.
	Friend Class PublishedVersion
		''' <summary>
		''' Folder name in the same V&lt;major&gt;.&lt;2-digit minor&gt;.&lt;4-digit build&gt; form
		''' as the downloads folders, so the two can be compared.
		''' </summary>
		Friend Folder As String
		''' <summary>
		''' Date text as given in the notes; empty when the entry has none.
		''' </summary>
		Friend ReleaseDate As String
	End Class
	''' <summary>
	''' Nothing until the first load succeeds, and unchanged by a failed load.
	''' </summary>
	Private Shared s_publishedVersions As List(Of PublishedVersion) = Nothing
	''' <summary>
	''' While this is non-empty, EnsurePublishedVersions starts no new background load; a successful
	''' load clears it.
	''' </summary>
	Private Shared s_publishedVersionsError As String = ""
	''' <summary>
	''' True while a background load started by EnsurePublishedVersions runs, so a second one is not
	''' started.
	''' </summary>
	Private Shared s_publishedVersionsLoading As Boolean = False

	Private Shared Function StatePath() As String
		Return System.IO.Path.Combine(OASSystem.configFilesDir, "MultiNodeUpdate.json")
	End Function

	Private Shared Function LegacyStatePath() As String
		Return System.IO.Path.Combine(OASSystem.configFilesDir, "MultiServerUpdate.json")
	End Function

	''' <summary>
	''' Loads the saved state once, reading the legacy file only when the new one is absent; a
	''' missing, unreadable or empty file yields defaults, so this never returns Nothing.
	''' </summary>
	Private Shared Function State() As SavedState
		If s_state Is Nothing Then
			' The panel was built when this was the Multi-Server Update; carry
			' its saved state over from the old file the first time around.
			Dim path As String
			If Not System.IO.File.Exists(StatePath()) AndAlso
					System.IO.File.Exists(LegacyStatePath()) Then
				path = LegacyStatePath()
			Else
				path = StatePath()
			End If
			Try
				' A read or parse failure is logged and the defaults below are used; the next
				' SaveState writes to the new path, which leaves the legacy file untouched.
				If System.IO.File.Exists(path) Then
					s_state = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SavedState)(System.IO.File.ReadAllText(path))
				End If
			Catch ex As Exception
				OASLogs.LogSystemError(0, True, "Multi-Node Update", "State", "Load", 1, "Could not read " & path & ": " & ex.Message, False, False, "")
			End Try
			If s_state Is Nothing Then s_state = New SavedState()
			' A file that holds null for Nodes leaves the list Nothing, and every caller iterates
			' it, so it is replaced with an empty list.
			If s_state.Nodes Is Nothing Then s_state.Nodes = New List(Of NodeState)()
			For Each n In s_state.Nodes
				' ParsedVersion is not saved, so it is rebuilt here from the saved display string;
				' any text that is not three numeric parts gives Nothing.
				n.ParsedVersion = ParseDisplayVersion(n.CurrentVersion)
			Next
		End If
		Return s_state
	End Function

	''' <summary>
	''' Writes the whole state as indented JSON under s_lock; a write failure is only logged, and
	''' callers carry on with the in-memory state.
	''' </summary>
	Private Shared Sub SaveState()
		SyncLock s_lock
			Try
				System.IO.File.WriteAllText(StatePath(), Newtonsoft.Json.JsonConvert.SerializeObject(State(), Newtonsoft.Json.Formatting.Indented))
			Catch ex As Exception
				OASLogs.LogSystemError(0, True, "Multi-Node Update", "State", "Save", 1, "Could not write " & StatePath() & ": " & ex.Message, False, False, "")
			End Try
		End SyncLock
	End Sub

	Private Shared Function FindNode(ByVal node As String) As NodeState
		' Matches the node text as entered, including any :port, ignoring case; returns the first
		' match or Nothing.
		Return State().Nodes.FirstOrDefault(Function(x) String.Equals(x.Node, node, StringComparison.OrdinalIgnoreCase))
	End Function

	''' <summary>
	''' Called on each panel refresh: it first restarts any unverified sent updates, may start the
	''' background published-versions load, and then builds one snapshot under s_lock so flags and
	''' node fields agree. Passwords appear only as hasSharedPassword and hasSavedPassword flags.
	''' </summary>
	Friend Shared Function GetState() As Object
		' Runs before s_lock is taken here; it takes the lock itself.
		ResumePendingVerification()
		SyncLock s_lock
			EnsurePublishedVersions()
			Dim s = State()
			Return New With {
			 .engineVersion = s.EngineVersion, .downloadMissing = s.DownloadMissing, .skipCurrent = s.SkipCurrent,
			 .savePasswords = s.SavePasswords, .sharedUser = s.SharedUser, .hasSharedPassword = (s.SharedEncPassword <> ""),
			 .running = s_running, .stopRequested = s_stopRequested, .message = s_runMessage,
			 .downloadsFolder = JalbeRaVersion.DownloadsFolder(),
			 .serverLatestEngine = s_serverLatestEngine, .serverLatestUpdate = s_serverLatestUpdate,
			 .prereleaseEngine = If(s_prereleaseKey <> "", s_prereleaseEngine, Nothing),
			 .prereleaseUpdate = If(s_prereleaseKey <> "", s_prereleaseUpdate, Nothing),
			 .packages = PackageListing(),
			 .publishedVersions = If(s_publishedVersions, New List(Of PublishedVersion)()).Select(Function(p) New With {.folder = p.Folder, .[date] = p.ReleaseDate}).ToList(),
			 .publishedVersionsLoading = s_publishedVersionsLoading, .publishedVersionsError = s_publishedVersionsError,
			 .nodes = s.Nodes.Select(Function(n) New With {
			  .node = n.Node, .selected = n.Selected, .user = n.User, .hasSavedPassword = (n.EncPassword <> ""),
			  .platform = n.Platform, .currentVersion = n.CurrentVersion, .lastTestedUtc = n.LastTestedUtc,
			  .lastTestOk = n.LastTestOk, .lastLogin = n.LastLogin.ToString(), .lastOutcome = n.LastOutcome.ToString(),
			  .lastTarget = n.LastTarget, .lastTimeUtc = n.LastTimeUtc, .lastMessage = n.LastMessage,
			  .badTags = n.BadTags, .badTagsUtc = n.BadTagsUtc, .badTagsBefore = n.BadTagsBefore,
			  .badTagsAfter = n.BadTagsAfter, .badTagsNote = n.BadTagsNote, .status = n.Status,
			  .progress = n.Progress, .verifying = n.Verifying, .testing = n.Testing, .isLocal = IsLocalNode(n.Node)}).ToList()}
		End SyncLock
	End Function

	''' <summary>
	''' Turning saving off wipes the shared password and every row's password. Turning it on
	''' encrypts only the passwords that are supplied, so an empty value keeps the saved one, and a
	''' blank shared user clears the shared password. Rows are matched with FindNode, and unknown
	''' rows are ignored. The result is always an empty string.
	''' </summary>
	Friend Shared Function SavePasswordSettings(ByVal savePasswords As Boolean, ByVal sharedUser As String, ByVal sharedPassword As String, ByVal rowPasswords As IEnumerable(Of Tuple(Of String, String))) As String
		SyncLock s_lock
			Dim s = State()
			s.SavePasswords = savePasswords
			s.SharedUser = If(sharedUser, "").Trim()
			If Not savePasswords Then
				s.SharedEncPassword = ""
				For Each n In s.Nodes
					n.EncPassword = ""
				Next
			Else
				If Not String.IsNullOrEmpty(sharedPassword) Then s.SharedEncPassword = NodeCred.EncryptPassword(sharedPassword)
				If s.SharedUser = "" Then s.SharedEncPassword = ""
				For Each r In If(rowPasswords, Enumerable.Empty(Of Tuple(Of String, String))())
					Dim n = FindNode(If(r.Item1, ""))
					If n IsNot Nothing AndAlso Not String.IsNullOrEmpty(r.Item2) Then n.EncPassword = NodeCred.EncryptPassword(r.Item2)
				Next
			End If
		End SyncLock
		' Called after s_lock is released; SaveState takes the lock itself.
		SaveState()
		Return ""
	End Function

	''' <summary>
	''' Returns Nothing unless saving is on and the row has both a user and a saved password; the
	''' cred it returns carries the hash built by FromEncrypted.
	''' </summary>
	Friend Shared Function SavedRowCred(ByVal node As String) As NodeCred
		SyncLock s_lock
			If Not State().SavePasswords Then Return Nothing
			Dim n = FindNode(node)
			If n IsNot Nothing AndAlso n.User <> "" AndAlso n.EncPassword <> "" Then
				Return NodeCred.FromEncrypted(n.User, n.EncPassword)
			End If
			Return Nothing
		End SyncLock
	End Function

	''' <summary>
	''' Returns Nothing unless saving is on and both a shared user and a shared password are saved.
	''' </summary>
	Friend Shared Function SavedSharedCred() As NodeCred
		SyncLock s_lock
			Dim s = State()
			If Not s.SavePasswords OrElse s.SharedUser = "" OrElse s.SharedEncPassword = "" Then Return Nothing
			Return NodeCred.FromEncrypted(s.SharedUser, s.SharedEncPassword)
		End SyncLock
	End Function

	''' <summary>
	''' Replaces the node list with the given rows in their order. Blank names and case-insensitive
	''' duplicates are dropped. Existing NodeState objects are reused, so their history and runtime
	''' fields survive, and a changed user clears that row's saved password. Refused while a run is
	''' in progress.
	''' </summary>
	Friend Shared Function SaveConfig(ByVal nodes As IEnumerable(Of Tuple(Of String, Boolean, String)),
	 ByVal engineVersion As String, ByVal downloadMissing As Boolean, ByVal skipCurrent As Boolean) As String
		SyncLock s_lock
			If s_running Then Return "An update run is in progress."
			Dim s = State()
			Dim list As New List(Of NodeState)()
			For Each t In nodes
				Dim ns = If(t.Item1, "").Trim()
				If ns = "" OrElse list.Any(Function(x) String.Equals(x.Node, ns, StringComparison.OrdinalIgnoreCase)) Then Continue For
				Dim n = FindNode(ns)
				If n Is Nothing Then n = New NodeState() With {.Node = ns}
				n.Selected = t.Item2
				Dim newUser = If(t.Item3, "").Trim()
				' Ordinal comparison, so even a change in letter case drops the saved password.
				If Not String.Equals(n.User, newUser, StringComparison.Ordinal) Then n.EncPassword = ""
				n.User = newUser
				list.Add(n)
			Next
			' Rows dropped from the list have their verify task cancelled; VerifyCancelledByUser
			' is not set, so that task leaves its status as it was.
			For Each n In s.Nodes.Where(Function(x) Not list.Contains(x)).ToList()
				If n.VerifyCts IsNot Nothing Then n.VerifyCts.Cancel()
			Next
			s.Nodes = list
			s.EngineVersion = engineVersion
			s.DownloadMissing = downloadMissing
			s.SkipCurrent = skipCurrent
		End SyncLock
		SaveState()
		Return ""
	End Function

	' What platform package a machine's version probe reported.
	Private Shared Function PlatformFromProbe(ByVal info As BrilaRel.Response_GetVersion_6) As PlatformInfo
		' On Linux, any ProcessorType other than arm and arm64 falls through to Linux x64;
		' elsewhere IsNetCore picks the .NET Core package and otherwise Windows. The indexes
		' depend on the order of Platforms.
		If info.LinuxOS Then
			Select Case info.ProcessorType
				Case "arm" : Return Platforms(3)
				Case "arm64" : Return Platforms(4)
			End Select
			Return Platforms(2)
		ElseIf info.IsNetCore Then
			Return Platforms(1)
		End If
		Return Platforms(0)
	End Function

	' The version folders in the downloads directory, newest first.
	Private Shared Function VersionFolders() As List(Of String)
		' An IO error returns only the folders found so far, possibly none; sorting ascending and
		' then reversing gives newest first.
		Dim result As New List(Of String)()
		Try
			Dim root = JalbeRaVersion.DownloadsFolder()
			If System.IO.Directory.Exists(root) Then
				For Each d In System.IO.Directory.GetDirectories(root)
					Dim folder = System.IO.Path.GetFileName(d)
					If VersionFolderRegex.IsMatch(folder) Then result.Add(folder)
				Next
			End If
		Catch
		End Try
		' Sorting is numeric, so V18.01.0010 comes after V18.01.0002 even where a plain text sort
		' would differ.
		result.Sort(AddressOf CompareVersionFolders)
		result.Reverse()
		Return result
	End Function

	' Every file in the downloads directory and in each version folder, so
	' the package panel can list what is there and when it was written. The
	' folder string is empty for files directly in the downloads directory.
	Friend Shared Function FolderListing() As Object
		Dim root = JalbeRaVersion.DownloadsFolder()
		Dim files As New List(Of Object)()
		Dim exists = System.IO.Directory.Exists(root)
		If exists Then
			Try
				For Each f In System.IO.Directory.GetFiles(root)
					Dim i As New System.IO.FileInfo(f)
					files.Add(New With {.folder = "", .name = i.Name, .size = i.Length, .modifiedUtc = i.LastWriteTimeUtc})
				Next
				For Each folder In VersionFolders()
					For Each f In System.IO.Directory.GetFiles(System.IO.Path.Combine(root, folder))
						Dim i As New System.IO.FileInfo(f)
						files.Add(New With {.folder = folder, .name = i.Name, .size = i.Length, .modifiedUtc = i.LastWriteTimeUtc})
					Next
				Next
			Catch ex As Exception
				' When an error happens partway through, the files gathered so far are returned
				' along with the message.
				Return New With {.path = root, .exists = exists, .[error] = ex.Message, .files = files}
			End Try
		End If
		Return New With {.path = root, .exists = exists, .files = files}
	End Function

	' Each version folder on this machine, with the platforms whose engine
	' and Update Service packages it holds.
	Private Shared Function PackageListing() As Object
		' Runs on every GetState call and checks 10 files per version folder, one engine zip and
		' one update zip for each of the five platforms.
		Dim root = JalbeRaVersion.DownloadsFolder()
		Return VersionFolders().Select(Function(f) New With {
		 .folder = f, .engine = Platforms.Where(Function(p) System.IO.File.Exists(System.IO.Path.Combine(root, f, p.EngineZip))).Select(Function(p) p.DisplayName).ToList(),
		 .update = Platforms.Where(Function(p) System.IO.File.Exists(System.IO.Path.Combine(root, f, p.UpdateZip))).Select(Function(p) p.DisplayName).ToList()}).ToList()
	End Function

	''' <summary>
	''' Compares as versions when both names parse; otherwise falls back to a case-insensitive
	''' ordinal text comparison, so names that do not parse sort by their text.
	''' </summary>
	Friend Shared Function CompareVersionFolders(ByVal a As String, ByVal b As String) As Integer
		Dim va = ParseFolderVersion(a), vb = ParseFolderVersion(b)
		If va IsNot Nothing AndAlso vb IsNot Nothing Then Return va.CompareTo(vb)
		Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
	End Function

	''' <summary>
	''' Strips one leading V or v, so V18.01.0003 gives 18.1.3; a name that is not three numeric
	''' parts gives Nothing.
	''' </summary>
	Friend Shared Function ParseFolderVersion(ByVal folder As String) As Version
		If String.IsNullOrEmpty(folder) Then Return Nothing
		Return ParseDisplayVersion(If(folder.StartsWith("V", StringComparison.OrdinalIgnoreCase), folder.Substring(1), folder))
	End Function

	''' <summary>
	''' Needs exactly three dot-separated integers; leading zeros are allowed, so 18.01.0003 and
	''' 18.1.3 parse to equal Versions.
	''' </summary>
	Private Shared Function ParseDisplayVersion(ByVal s As String) As Version
		If String.IsNullOrEmpty(s) Then Return Nothing
		Dim p = s.Split("."c)
		If p.Length <> 3 Then Return Nothing
		Dim a As Integer, b As Integer, c As Integer
		If Integer.TryParse(p(0), a) AndAlso Integer.TryParse(p(1), b) AndAlso Integer.TryParse(p(2), c) Then Return New Version(a, b, c)
		Return Nothing
	End Function

	' A four-part assembly version: its major, minor and fourth part become
	' the major, minor and build.
	Private Shared Function ParseAssemblyVersion(ByVal s As String) As Version
		If String.IsNullOrEmpty(s) Then Return Nothing
		Dim p = s.Split("."c)
		If p.Length < 4 Then Return Nothing
		Dim a As Integer, b As Integer, c As Integer
		If Integer.TryParse(p(0), a) AndAlso Integer.TryParse(p(1), b) AndAlso Integer.TryParse(p(3), c) Then Return New Version(a, b, c)
		Return Nothing
	End Function

	' A version for display: 18.01.0000.
	Private Shared Function DisplayVersion(ByVal v As Version) As String
		' Pads the minor to two digits and the build to four, the inverse of ParseDisplayVersion;
		' wider values are written in full.
		Return v.Major.ToString() & "." & v.Minor.ToString("00") & "." & v.Build.ToString("0000")
	End Function

	' Where a version folder comes from: the pre-release base when it is the
	' pre-release version, otherwise the normal file server.
	Private Shared Function EngineBase(ByVal folder As String) As String
		' Compares the folder with the pre-release engine folder, ignoring case; RunUpdate appends
		' the platform sub-folder, the folder and the zip name to the base returned.
		SyncLock s_lock
			If s_prereleaseKey <> "" AndAlso String.Equals(folder, s_prereleaseEngine, StringComparison.OrdinalIgnoreCase) Then
				Return JalbeRaVersion.DownloadBase(s_prereleaseKey)
			End If
		End SyncLock
		Return "https://filedownloads.solbetix.com/"
	End Function

	''' <summary>
	''' Because s_prereleaseUpdate is Nothing when the pre-release build lives on the normal server,
	''' update folders then always come from the normal server.
	''' </summary>
	Private Shared Function UpdateBase(ByVal folder As String) As String
		SyncLock s_lock
			If s_prereleaseKey <> "" AndAlso String.Equals(folder, s_prereleaseUpdate, StringComparison.OrdinalIgnoreCase) Then
				Return JalbeRaVersion.DownloadBase(s_prereleaseKey)
			End If
		End SyncLock
		Return "https://filedownloads.solbetix.com/"
	End Function

	' Finds the newest published versions of the packages - normal and
	' pre-release - caches them for the panel, and loads the published
	' versions list.
	Friend Shared Function CheckLatest(Optional ByVal prereleaseKey As String = "", Optional ByVal clearPrerelease As Boolean = False) As String
		' A Nothing result means the key was rejected; an empty result means no key was given.
		Dim key = JalbeRaVersion.NormalizePrereleaseKey(prereleaseKey)
		If key Is Nothing Then Return "The pre-release key should be 32 letters and digits (0-9, a-f), as given in the pre-release email."
		' With no key given, the key kept from the last call is used again, so a plain refresh
		' keeps the pre-release; clearPrerelease turns it off.
		If key = "" AndAlso Not clearPrerelease Then
			SyncLock s_lock
				key = s_prereleaseKey
			End SyncLock
		End If
		If key = "" Then
			SyncLock s_lock
				s_prereleaseKey = ""
				s_prereleaseEngine = Nothing
				s_prereleaseUpdate = Nothing
			End SyncLock
		Else
			Try
				Dim preEngine As String = "", preBuild As String = "", preUpdate As String = ""
				' ResolvePrerelease fills the three folders by reference; a non-empty return is an
				' error message, and the earlier pre-release fields stay as they were.
				Dim preError = JalbeRaVersion.ResolvePrerelease(key, preEngine, preBuild, preUpdate)
				If preError <> "" Then Return preError
				SyncLock s_lock
					s_prereleaseKey = key
					s_prereleaseEngine = preEngine
					' When the pre-release build base is the normal server, no separate update
					' folder is kept.
					s_prereleaseUpdate = If(preBuild = "https://filedownloads.solbetix.com/", Nothing, preUpdate)
				End SyncLock
			Catch ex As Exception
				Return "Could not reach the OAS download server: " & ex.Message
			End Try
		End If
		Try
			' Both lists are read before either cache field is set, so a failure on either one
			' leaves the previous pair unchanged.
			Dim latestEngine = JalbeRaVersion.LatestVersionPath(JalbeRaVersion.DownloadText("https://filedownloads.solbetix.com/oas-versions.txt"))
			Dim latestUpdate = JalbeRaVersion.LatestVersionPath(JalbeRaVersion.DownloadText("https://filedownloads.solbetix.com/oas-update-versions.txt"))
			SyncLock s_lock
				s_serverLatestEngine = latestEngine
				s_serverLatestUpdate = latestUpdate
			End SyncLock
			' The published versions are loaded only after both downloads succeed, and any error
			' message from that load becomes this call's result.
			Return LoadPublishedVersions()
		Catch ex As Exception
			Return "Could not reach the OAS download server: " & ex.Message
		End Try
	End Function

	' The published versions and their release dates, read from the release
	' notes.
	Friend Shared Function LoadPublishedVersions() As String
		Try
			Dim entries As New List(Of Tuple(Of Version, String))
			For Each notesFile In New String() _
			 {"release-notes.json", "release-notes-archive.json"}
				' A download or parse failure in either file sends the whole load to the Catch
				' below.
				Dim root = Newtonsoft.Json.Linq.JObject.Parse(JalbeRaVersion.DownloadText(RELEASE_NOTES_URL & notesFile))
				For Each r In root("releases")
					Dim v As Version = Nothing
					If Version.TryParse(CStr(r("version")), v) AndAlso
						v.Build = 0 AndAlso v.Revision >= 0 Then
						entries.Add(Tuple.Create(v, If(CStr(r("date")), "")))
					End If
				Next
			Next
			If entries.Count = 0 Then Return "The release notes list no versions."
			' One entry per version, newest first.
			entries = entries.GroupBy(Function(e) e.Item1).Select(Function(g) g.First()).OrderByDescending(Function(e) e.Item1).ToList()
			' Every version of this newest major is kept, even when the major is listed in
			' UnpublishedMajors.
			Dim newestMajor = entries(0).Item1.Major
			Dim versions As New List(Of PublishedVersion)
			Dim used As New HashSet(Of Integer)
			' Older majors keep only their first, newest entry, because used.Add returns False for
			' a major already seen; majors below FIRST_PUBLISHED_MAJOR or in UnpublishedMajors are
			' dropped. For example, 19.2, 19.1, 18.5, 17.4, 17.3 and 16.9 give 19.2, 19.1 and
			' 17.4.
			For Each e In entries
				Dim major = e.Item1.Major
				If major = newestMajor OrElse
					 (major >= FIRST_PUBLISHED_MAJOR AndAlso Not UnpublishedMajors.Contains(major) AndAlso used.Add(major)) Then
					versions.Add(New PublishedVersion With {
					 .Folder = "V" & DisplayVersion(New Version(major, e.Item1.Minor, e.Item1.Revision)),
					 .ReleaseDate = e.Item2})
				End If
			Next
			SyncLock s_lock
				s_publishedVersions = versions
				s_publishedVersionsError = ""
			End SyncLock
			Return ""
		Catch ex As Exception
			' Storing the message stops EnsurePublishedVersions from retrying on every refresh.
			Dim msg = "Could not read the published versions from https://solbetix.com/docs/data/: " & ex.Message
			SyncLock s_lock
				s_publishedVersionsError = msg
			End SyncLock
			Return msg
		End Try
	End Function

	''' <summary>
	''' Starts at most one background load at a time; GetState calls it under s_lock, so the check
	''' and the flag are set together. After a failure there is no automatic retry until a
	''' CheckLatest load succeeds.
	''' </summary>
	Private Shared Sub EnsurePublishedVersions()
		If s_publishedVersions Is Nothing AndAlso Not s_publishedVersionsLoading AndAlso s_publishedVersionsError = "" Then
			s_publishedVersionsLoading = True
			Threading.Tasks.Task.Run(Sub()
				 Try
					 LoadPublishedVersions()
				 Finally
					 ' Cleared in Finally, so a load that throws does not block later loads.
					 SyncLock s_lock
						 s_publishedVersionsLoading = False
					 End SyncLock
				 End Try
			 End Sub)
		End If
	End Sub

	' The update folder to use for a platform: when allowed to download, the
	' newest published one (the pre-release when keyed) if it is newer than
	' the newest held; otherwise the newest held, and it must be on this
	' machine.
	Private Shared Function ResolveUpdatePackage(ByVal p As PlatformInfo, ByVal allowDownload As Boolean) As String
		Dim root = JalbeRaVersion.DownloadsFolder()
		' The newest local folder that holds this platform's update zip; folders holding only
		' other platforms are passed over.
		Dim held = VersionFolders().FirstOrDefault(Function(f) System.IO.File.Exists(System.IO.Path.Combine(root, f, p.UpdateZip)))
		If allowDownload Then
			' Asks the server only when nothing is known at all; CheckLatest's error text is
			' ignored here, so a failed query falls through to the held folder or to the exception
			' below.
			If s_serverLatestUpdate Is Nothing AndAlso s_prereleaseUpdate Is Nothing AndAlso held Is Nothing Then
				CheckLatest()
			End If
			' A pre-release update folder, when set, wins over the normal newest folder even if it
			' sorts lower.
			Dim latest = If(s_prereleaseUpdate, s_serverLatestUpdate)
			' With V18.01.0005 held and V18.01.0007 published, V18.01.0007 is returned and
			' EnsurePackage then downloads it; with V18.01.0007 held, the held folder is used.
			If latest IsNot Nothing AndAlso (held Is Nothing OrElse CompareVersionFolders(latest, held) > 0) Then Return latest
		End If
		If held Is Nothing Then Throw New Exception("No Update Service package for " & p.DisplayName &
		 " (" & p.UpdateZip & ") in " & root)
		Return held
	End Function

	' Makes sure a package zip is on disk, downloading it from the server
	' when missing and permitted.
	Private Shared Sub EnsurePackage(ByVal n As NodeState, ByVal label As String, ByVal localPath As String, ByVal url As String, ByVal allowDownload As Boolean)
		' An existing file is used as it is if it opens as a zip; it is never compared with the
		' server copy.
		If System.IO.File.Exists(localPath) Then
			If Not IsValidZip(localPath) Then
				Throw New Exception(label & " on disk is not a valid zip: " & localPath)
			End If
			Return
		End If
		If Not allowDownload Then
			Throw New Exception(label & " for " & n.Platform & " is not in the folder: " & localPath)
		End If
		n.Status = "Downloading " & label & " for " & n.Platform & "..."
		' Downloads into a .part file and moves it into place only when complete, so an
		' interrupted download never leaves a partial file under the final name.
		Dim partPath = localPath & ".part"
		Try
			System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(localPath))
			Using client = New System.Net.Http.HttpClient()
				client.DefaultRequestHeaders.Add("User-Agent", "OAS-Config-App")
				client.Timeout = TimeSpan.FromMinutes(30)
				' ResponseHeadersRead lets the body be streamed in 80 KB chunks instead of being
				' buffered whole in memory.
				Using response = client.GetAsync(url, System.Net.Http.HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
					response.EnsureSuccessStatusCode()
					Dim total = response.Content.Headers.ContentLength
					Using source = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
						Using dest = New System.IO.FileStream(partPath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
							Dim buffer(81919) As Byte
							Dim totalRead As Long = 0
							Dim bytesRead As Integer
							Do
								bytesRead = source.Read(buffer, 0, buffer.Length)
								If bytesRead <= 0 Then Exit Do
								dest.Write(buffer, 0, bytesRead)
								totalRead += bytesRead
								' Progress is set only when the server sends a Content-Length; 25
								' MB read of 50 MB shows 50.
								If total.HasValue AndAlso total.Value > 0 Then
									n.Progress = CInt(totalRead * 100 \ total.Value)
								End If
							Loop
						End Using
					End Using
				End Using
			End Using
			' File.Move does not overwrite, so any file already at the final path is removed
			' first.
			If System.IO.File.Exists(localPath) Then System.IO.File.Delete(localPath)
			System.IO.File.Move(partPath, localPath)
		Catch ex As Exception
			Try
				' Cleanup errors are swallowed, so the download error reported below is the
				' original one.
				If System.IO.File.Exists(partPath) Then System.IO.File.Delete(partPath)
			Catch
			End Try
			Throw New Exception("Download of " & label & " failed: " & ex.Message & " (" & url & ")")
		End Try
		' Checked again after the move; an invalid download is deleted, so the next run fetches it
		' again.
		If Not IsValidZip(localPath) Then
			Try
				System.IO.File.Delete(localPath)
			Catch
			End Try
			Throw New Exception("Downloaded " & label & " is not a valid zip.")
		End If
	End Sub

	Private Shared Function IsValidZip(ByVal filePath As String) As Boolean
		Try
			' Only opening the archive is tested; entry contents are not read.
			Using System.IO.Compression.ZipFile.OpenRead(filePath)
			End Using
			Return True
		Catch
			Return False
		End Try
	End Function

	Private Shared Function SplitHostPort(ByVal node As String, ByVal defaultPort As Integer) As Tuple(Of String, Integer)
		Dim h As String = node, p As Integer = defaultPort
		Dim idx = node.LastIndexOf(":"c)
		Dim parsedPort As Integer
		' A port is taken only when there is exactly one colon followed by an integer, so
		' host:5000 gives (host, 5000), while ::1 has several colons and keeps the default port.
		If idx > -1 AndAlso node.IndexOf(":"c) = idx AndAlso Integer.TryParse(node.Substring(idx + 1), parsedPort) Then
			h = node.Substring(0, idx)
			p = parsedPort
		End If
		Return Tuple.Create(h, p)
	End Function

	' A row is this machine when its host is a loopback address or this
	' machine's name.
	Friend Shared Function IsLocalNode(ByVal node As String) As Boolean
		' Only the host matters here, so port 0 is passed; an address of this machine other than a
		' loopback one is not recognised.
		Dim h = SplitHostPort(node, 0).Item1.ToLowerInvariant()
		Return h = "localhost" OrElse h = "127.0.0.1" OrElse h = "::1" OrElse h = Environment.MachineName.ToLowerInvariant()
	End Function

	' Whether a port answers within CONNECT_CHECK_MS. The check uses an async
	' connect with a timeout, so an unreachable node cannot stall a panel
	' request while it waits.
	Private Shared Function PortReachable(ByVal host As String, ByVal port As Integer) As Boolean
		' The client is disposed on return, so this connection is only a check and Connect opens
		' its own afterwards; a timeout and a failed connect both give False.
		Using c As New TcpClient()
			Try
				Return c.ConnectAsync(host, port).Wait(CONNECT_CHECK_MS) AndAlso c.Connected
			Catch
				Return False
			End Try
		End Using
	End Function

	' Connects to a node on its port (the client TCP port unless the row
	' names one), then on the backup port; a port that does not answer is
	' skipped.
	Private Shared Function Connect(ByVal node As String, ByRef usedPort As Integer) As BrilaRel.OASTCP.OASTCPClient
		' Tries the row's port (or the client TCP port), then the backup port. If the two are
		' equal, the same port is tried twice and the error text lists it once through Distinct.
		' The message keeps only the last failure reason.
		Dim hp = SplitHostPort(node, ModuleCommon.ClientTCPPortNumber)
		Dim portsTried As New List(Of String)()
		Dim reason As String = ""
		For Each p In {hp.Item2, ModuleCommon.ClientBackupPortNumber}
			portsTried.Add(p.ToString())
			If Not PortReachable(hp.Item1, p) Then
				reason = "no answer within " & (CONNECT_CHECK_MS \ 1000).ToString() & " s"
				Continue For
			End If
			Try
				Dim tcp As New BrilaRel.OASTCP.OASTCPClient()
				tcp.Connect(hp.Item1, p)
				' usedPort is set only on a successful connect.
				usedPort = p
				Return tcp
			Catch ex As Exception
				reason = ex.Message
			End Try
		Next
		Throw New Exception("Cannot connect to " & hp.Item1 & " on port " & String.Join(" or ", portsTried.Distinct()) & " (" & reason & "). Check the engine is running, the address, and that the firewall allows the port.")
	End Function

	Private Shared Function Send(ByVal tcp As BrilaRel.OASTCP.OASTCPClient,
	 ByVal command As Integer, ByVal payload As Byte(), Optional ByVal progress As Action(Of Integer, Integer) = Nothing) As Byte()
		' Wraps the payload in a version-1 packet serialized with protobuf-net and sends it with
		' empty user and password arguments; the progress overload reports done and total counts,
		' which RunUpdate turns into a percentage.
		Dim pkt As New BrilaRel.OASPacket()
		pkt.Version = CShort(1)
		pkt.CommandNumber = CShort(command)
		pkt.DataAsBytes = payload
		Dim ms As New IO.MemoryStream()
		Serializer.Serialize(ms, pkt)
		If progress Is Nothing Then
			Return tcp.SecureBrilaRel(ms.ToArray(), "", "", True)
		End If
		Return tcp.SecureBrilaRelWithProgress(ms.ToArray(), "", "", True, progress)
	End Function

	Private Shared Function GetVersionOn(ByVal tcp As BrilaRel.OASTCP.OASTCPClient) As BrilaRel.Response_GetVersion_6
		Dim ms As New IO.MemoryStream()
		' Sends the integer 6 as the payload and reads back a Response_GetVersion_6; an empty
		' reply, or one with OASVersion below 1, is an error.
		Serializer.Serialize(Of Integer)(ms, 6)
		Dim info = Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New IO.MemoryStream(Send(tcp, MIN_PROTOBUF_VERSION, ms.ToArray(), Nothing)))
		If info Is Nothing OrElse info.OASVersion < 1 Then Throw New Exception("Engine did not return version information.")
		Return info
	End Function

	' Fills the user and password pair a remote call is sent with: the hash
	' at an updated engine, the user and encrypted password at an older one.
	' Returns False when the cred is empty, or when an older engine has no
	' encrypted password to send.
	Private Shared Function ApplyCred(ByVal cred As NodeCred, ByVal engineVersion As Integer, ByRef user As String, ByRef pwd As String) As Boolean
		If cred.IsEmpty Then Return False
		' For an engine at 311 or above, the user goes out empty and the password field carries
		' the hash; at 310, the user and encrypted password go out.
		If engineVersion >= MIN_AB_PAYLOAD_VERSION Then
			user = ""
			pwd = cred.Hash
		ElseIf cred.EncPassword <> "" Then
			user = cred.User
			pwd = cred.EncPassword
		Else
			Return False
		End If
		Return True
	End Function

	Private Shared Function CheckLoginOn(ByVal tcp As BrilaRel.OASTCP.OASTCPClient,
	 ByVal cred As NodeCred, ByVal engineVersion As Integer) As LoginCheck
		' No user gives NoUser; a reply whose StringValue is not Success, or any exception, gives
		' Unknown; otherwise BoolValue picks Ok or Rejected. Exceptions are swallowed, so a failed
		' check does not end the probe.
		If cred.IsEmpty Then Return LoginCheck.NoUser
		Try
			Dim txType As New BrilaRel.Ver_User_Pass_String()
			txType.Version = CShort(1)
			Dim user = "", pwd = ""
			If Not ApplyCred(cred, engineVersion, user, pwd) Then Return LoginCheck.Unknown
			txType.UserName = user
			txType.EncryptedPassword = pwd
			Dim ms As New IO.MemoryStream()
			Serializer.Serialize(ms, txType)
			Dim result = Serializer.Deserialize(Of BrilaRel.String_Bool)(New IO.MemoryStream(Send(tcp, 26, ms.ToArray(), Nothing)))
			If result Is Nothing OrElse result.StringValue <> "Success" Then Return LoginCheck.Unknown
			Return If(result.BoolValue, LoginCheck.Ok, LoginCheck.Rejected)
		Catch
			Return LoginCheck.Unknown
		End Try
	End Function

	Private Shared Function CountBadTagsOn(ByVal tcp As BrilaRel.OASTCP.OASTCPClient,
	 ByVal cred As NodeCred, ByVal engineVersion As Integer, ByRef errorMessage As String) As Integer?
		' Requests the group list with an empty reference group and browse type, and returns the
		' root group's NumberOfBadTags. With an empty cred, the request goes out with no user or
		' password. Every failure returns Nothing, with a short reason in errorMessage.
		Try
			Dim txType As New BrilaRel.Get_Group_Names()
			txType.Version = CShort(3)
			txType.ReferenceGroup = ""
			txType.BrowseType = ""
			Dim user = "", pwd = ""
			If Not cred.IsEmpty AndAlso Not ApplyCred(cred, engineVersion, user, pwd) Then
				errorMessage = "this engine is older than " & MIN_AB_PAYLOAD_VERSION.ToString() & "; enter its user and password in the row"
				Return Nothing
			End If
			txType.UserName = user
			txType.EncryptedPassword = pwd
			Dim ms As New IO.MemoryStream()
			Serializer.Serialize(ms, txType)
			Dim result = Serializer.Deserialize(Of BrilaRel.Get_GroupNQsResult)(New IO.MemoryStream(Send(tcp, 76, ms.ToArray(), Nothing)))
			If result Is Nothing Then
				errorMessage = "no response"
				Return Nothing
			ElseIf Not result.Success Then
				' Keeps only the first non-empty line of the engine's error text for the status
				' line.
				errorMessage = (If(result.ErrorString, "refused").Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)).FirstOrDefault()
				Return Nothing
			End If
			' The root group holds the whole-engine totals.
			Dim root = (If(result.GroupNQs, Array.Empty(Of BrilaRel.GroupNQ)())).FirstOrDefault(
			 Function(g) g IsNot Nothing AndAlso g.FullName = ROOT_GROUP_NAME)
			If root Is Nothing Then
				errorMessage = "the engine did not return its tag totals"
				Return Nothing
			End If
			Return root.NumberOfBadTags
		Catch ex As Exception
			errorMessage = ex.Message
			Return Nothing
		End Try
	End Function

	Private Shared Function CountBadTags(ByVal node As String, ByVal cred As NodeCred, ByRef errorMessage As String) As Integer?
		' Opens a fresh connection for a single count and reads the version first, because the
		' credential form ApplyCred chooses depends on it.
		Try
			Dim port As Integer
			Dim tcp = Connect(node, port)
			Try
				Return CountBadTagsOn(tcp, cred, GetVersionOn(tcp).OASVersion, errorMessage)
			Finally
				Try
					tcp.Close()
				Catch
				End Try
			End Try
		Catch ex As Exception
			errorMessage = ex.Message
			Return Nothing
		End Try
	End Function

	Private Shared Function BadTagsText(ByVal count As Integer) As String
		' 1 gives "1 bad tag"; 0 and 2 give the plural.
		Return count.ToString() & " bad tag" & If(count = 1, "", "s")
	End Function

	' A probe opens one connection: it reads the engine's version, then, when
	' asked, checks the login and counts the bad tags.
	Private Class ProbeResult
		Friend Info As BrilaRel.Response_GetVersion_6
		Friend Port As Integer
		''' <summary>
		''' Stays NotChecked when no login check was requested.
		''' </summary>
		Friend Login As LoginCheck = LoginCheck.NotChecked
		''' <summary>
		''' Nothing when no count was taken or the count failed; in the latter case BadTagsError
		''' says why.
		''' </summary>
		Friend BadTags As Integer?
		Friend BadTagsError As String = ""
		''' <summary>
		''' True whenever a count was attempted, even a failed one, so ApplyProbe can record the
		''' failure note.
		''' </summary>
		Friend CountedBadTags As Boolean
		Friend ElapsedMs As Long
		''' <summary>
		''' Nothing on success; set when the connect or the version read failed.
		''' </summary>
		Friend ErrorMessage As String
	End Class

	Private Shared Function Probe(ByVal node As String, ByVal cred As NodeCred, ByVal checkLogin As Boolean,
	 Optional ByVal countTags As Boolean = False) As ProbeResult
		' Never throws: connect and version failures go into ErrorMessage, and the later steps
		' report through their own fields. The connection is closed whatever happens, and
		' ElapsedMs covers the whole probe, including any retry on the backup port.
		Dim result As New ProbeResult()
		Dim sw = Stopwatch.StartNew()
		Try
			Dim tcp = Connect(node, result.Port)
			Try
				Try
					result.Info = GetVersionOn(tcp)
				Catch ex As Exception
					' The connection opened but the engine did not answer.
					Throw New Exception("Connected on port " & result.Port.ToString() & " but the engine did not respond: " & ex.Message)
				End Try
				If checkLogin Then result.Login = CheckLoginOn(tcp, cred, result.Info.OASVersion)
				If countTags AndAlso result.Login <> LoginCheck.Rejected Then
					result.CountedBadTags = True
					result.BadTags = CountBadTagsOn(tcp, cred, result.Info.OASVersion, result.BadTagsError)
				End If
			Finally
				Try
					tcp.Close()
				Catch
				End Try
			End Try
		Catch ex As Exception
			result.ErrorMessage = ex.Message
		End Try
		result.ElapsedMs = sw.ElapsedMilliseconds
		Return result
	End Function

	Private Shared Function LoginText(ByVal login As LoginCheck, ByVal user As String) As String
		' Status text for a login result; NotChecked gives an empty string.
		Select Case login
			Case LoginCheck.Ok : Return "login OK (" & user & ")"
			Case LoginCheck.Rejected : Return "LOGIN REJECTED for " & user & " — user missing on this engine or wrong password"
			Case LoginCheck.NoUser : Return "no user — updates need a user if this engine has security"
			Case LoginCheck.Unknown : Return "login could not be checked"
			Case Else : Return ""
		End Select
	End Function

	' Records a probe in the node's state. Returns True when the engine is
	' online and new enough for a remote update.
	Private Shared Function ApplyProbe(ByVal n As NodeState, ByVal r As ProbeResult, ByVal cred As NodeCred) As Boolean
		' A failed probe clears the platform and version, so a stale version is never compared
		' later. A successful probe refreshes version, platform and package, then lets
		' ConfirmSentUpdate settle any pending outcome. A failed tag count keeps the last count
		' and only sets a note.
		SyncLock s_lock
			n.LastTestedUtc = DateTime.UtcNow
			If r.ErrorMessage IsNot Nothing Then
				n.LastTestOk = False
				n.LastLogin = LoginCheck.NotChecked
				n.Platform = ""
				n.CurrentVersion = ""
				n.ParsedVersion = Nothing
				n.Status = "Error: " & r.ErrorMessage
				Return False
			End If
			n.LastTestOk = True
			' A probe that skipped the login check keeps the last known login result.
			If r.Login <> LoginCheck.NotChecked Then n.LastLogin = r.Login
			n.OASVersion = r.Info.OASVersion
			' Package is not saved, so RunUpdate can use it only because it probes each node just
			' before.
			n.Package = PlatformFromProbe(r.Info)
			n.Platform = n.Package.DisplayName
			n.ParsedVersion = ParseAssemblyVersion(r.Info.AssemblyVersion)
			' An assembly version that does not parse is shown as the raw text.
			n.CurrentVersion = If(n.ParsedVersion IsNot Nothing, DisplayVersion(n.ParsedVersion), If(r.Info.AssemblyVersion, ""))
			ConfirmSentUpdate(n)
			If r.CountedBadTags Then
				If r.BadTags IsNot Nothing Then
					n.BadTags = r.BadTags
					n.BadTagsUtc = DateTime.UtcNow
					n.BadTagsNote = ""
				Else
					n.BadTagsNote = "Bad tags not read: " & r.BadTagsError
				End If
			End If
			' Platform and version are still recorded for an engine that is too old, so the panel
			' can show them.
			If n.OASVersion < MIN_PROTOBUF_VERSION Then
				n.Status = "Engine is too old for remote update; update it from its own Configure > License > Update Version."
				Return False
			End If
			' For example: Online — port 5000, 42 ms; login OK (ops); 3 bad tags.
			n.Status = "Online — port " & r.Port.ToString() & ", " & r.ElapsedMs.ToString() & " ms" & If(r.Login = LoginCheck.NotChecked, "", "; " & LoginText(r.Login, cred.User)) & If(r.BadTags IsNot Nothing, "; " & BadTagsText(r.BadTags.Value), "")
			Return True
		End SyncLock
	End Function

	Private Shared Function SendUpdate(ByVal node As String, ByVal cred As NodeCred,
	 ByVal engineVersion As Integer, ByVal engineBytes As Byte(), ByVal updateBytes As Byte(),
	 ByVal p As PlatformInfo, ByVal progress As Action(Of Integer, Integer)) As String
		' Opens its own connection and reads the version on it before the update request. The
		' engine version from the earlier probe picks the credential form. The sub-directory names
		' are the zip names without .zip. Returns an empty string on success or a message on
		' refusal; connect and transport errors are thrown to the caller.
		Dim port As Integer
		Dim tcp = Connect(node, port)
		Try
			GetVersionOn(tcp)
			Dim txType As New BrilaRel.Update_Version()
			txType.Version = CShort(1)
			Dim user = "", pwd = ""
			If Not ApplyCred(cred, engineVersion, user, pwd) Then Return "This engine is older than " & MIN_AB_PAYLOAD_VERSION.ToString() & "; enter its user and password in the row."
			txType.UserName = user
			txType.EncryptedPassword = pwd
			txType.OASBytes = engineBytes
			txType.UpdateBytes = updateBytes
			txType.EngineZipSubDirectory = System.IO.Path.GetFileNameWithoutExtension(p.EngineZip)
			txType.UpdateZipSubDirectory = System.IO.Path.GetFileNameWithoutExtension(p.UpdateZip)
			Dim ms As New IO.MemoryStream()
			Serializer.Serialize(ms, txType)
			Dim result = Serializer.Deserialize(Of BrilaRel.Result_And_ErrorString)(New IO.MemoryStream(Send(tcp, 18, ms.ToArray(), progress)))
			If result Is Nothing Then Return "No response from engine."
			Return If(result.Success, "", If(result.ErrorString, "Update refused."))
		Finally
			Try
				tcp.Close()
			Catch
			End Try
		End Try
	End Function

	' Probes every chosen node at once to check each is online, its login
	' and its bad tags.
	Friend Shared Function Test(ByVal nodes As IEnumerable(Of String), ByVal creds As Func(Of String, NodeCred)) As String
		Dim list As List(Of NodeState)
		SyncLock s_lock
			' Unknown names and nodes already under test are left out, so overlapping Test calls
			' do not probe the same node twice at once.
			list = nodes.Select(Function(x) FindNode(x)).Where(Function(x) x IsNot Nothing AndAlso Not x.Testing).Distinct().ToList()
			For Each n In list
				n.Testing = True
				n.Status = "Connecting..."
			Next
		End SyncLock
		Try
			Task.WaitAll(list.Select(Function(n) Task.Run(Sub()
				 ' The creds callback runs on the worker task, once per node.
				 Dim cred = creds(n.Node)
				 ApplyProbe(n, Probe(n.Node, cred, True, True), cred)
			 End Sub)).ToArray())
		Finally
			' Testing is cleared in Finally, so a throwing probe cannot leave rows marked as
			' testing.
			SyncLock s_lock
				For Each n In list
					n.Testing = False
				Next
			End SyncLock
			SaveState()
		End Try
		Return ""
	End Function

	Friend Shared Function StartUpdate(ByVal creds As Func(Of String, NodeCred)) As String
		Dim nodes As List(Of NodeState)
		Dim engineVer As String
		Dim allowDownload As Boolean
		Dim skipCurrent As Boolean
		' Checks the saved settings under s_lock, sets s_running, then starts RunUpdate in the
		' background and returns at once; an empty string means the run started.
		SyncLock s_lock
			If s_running Then Return "An update run is already in progress."
			Dim s = State()
			engineVer = s.EngineVersion
			If String.IsNullOrEmpty(engineVer) Then Return "Select an OAS Engine package."
			' Local nodes go last, so this machine's own engine is updated after all the others;
			' OrderBy is stable, so rows keep their order within each group.
			nodes = s.Nodes.Where(Function(x) x.Selected).OrderBy(Function(x) If(IsLocalNode(x.Node), 1, 0)).ToList()
			If nodes.Count = 0 Then Return "Check at least one engine."
			allowDownload = s.DownloadMissing
			' Only the folder is checked when downloads are off; EnsurePackage checks each zip
			' later.
			If Not allowDownload AndAlso Not System.IO.Directory.Exists(System.IO.Path.Combine(JalbeRaVersion.DownloadsFolder(), engineVer)) Then
				Return engineVer & " is not in " & JalbeRaVersion.DownloadsFolder() & ". Turn on Download missing packages to get it from the OAS file server."
			End If
			skipCurrent = s.SkipCurrent
			s_running = True
			s_stopRequested = False
			s_runMessage = "Updating " & nodes.Count.ToString() & " engine(s) to " & engineVer & "..."
		End SyncLock
		' Credentials are gathered once per node here, before the run starts; ToDictionary relies
		' on node names being unique ignoring case, which SaveConfig ensures.
		Dim credByNode = nodes.ToDictionary(Function(x) x.Node, Function(x) creds(x.Node), StringComparer.OrdinalIgnoreCase)
		OASLogs.LogSystemError(0, False, "Multi-Node Update", "Run", "Start", 1, "Updating " & String.Join(", ", nodes.Select(Function(x) x.Node)) & " to " & engineVer, False, False, "")
		Task.Run(Sub() RunUpdate(nodes, credByNode, engineVer, allowDownload, skipCurrent))
		Return ""
	End Function

	Friend Shared Sub RequestStop()
		' Has effect only during a run: the node in progress finishes, and the remaining nodes are
		' marked not started.
		SyncLock s_lock
			If s_running Then
				s_stopRequested = True
				s_runMessage = "Stopping after the current engine..."
			End If
		End SyncLock
	End Sub

	Private Shared Sub RunUpdate(ByVal nodes As List(Of NodeState), ByVal credByNode As Dictionary(Of String, NodeCred),
	 ByVal engineVer As String, ByVal allowDownload As Boolean, ByVal skipCurrent As Boolean)
		' Updates nodes one at a time. Each node is probed again, and fails or is skipped on a
		' failed probe, a rejected login or, with skipCurrent, a matching version. Otherwise its
		' packages are resolved, downloaded if allowed, read and uploaded, and a verify task is
		' started. packageBytes caches each zip's bytes by path, so nodes on the same platform
		' reuse them.
		Dim packageBytes As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
		Dim sent = 0, skipped = 0, failed = 0
		' Nothing when the folder name does not parse, and then no node is ever skipped as
		' current.
		Dim targetVersion = ParseFolderVersion(engineVer)
		Try
			For Each n In nodes
				If s_stopRequested Then
					n.Status = "Not started (stopped)"
					Continue For
				End If
				SyncLock s_lock
					s_runMessage = "Updating " & n.Node & "..."
					n.Progress = 0
					n.Status = "Connecting..."
				End SyncLock
				Dim cred = credByNode(n.Node)
				' A False result covers both an unreachable engine and one too old for a remote
				' update.
				If Not ApplyProbe(n, Probe(n.Node, cred, True, True), cred) Then
					n.RecordResult(UpdateOutcome.Failed, engineVer, n.Status)
					failed += 1
					Continue For
				ElseIf n.LastLogin = LoginCheck.Rejected Then
					n.Status = "Not updated: login rejected for " & cred.User & " on this engine. Check the user exists there and the password, then Test."
					n.RecordResult(UpdateOutcome.Failed, engineVer, "login rejected — user missing on this engine or wrong password")
					failed += 1
					Continue For
				ElseIf skipCurrent AndAlso targetVersion IsNot Nothing AndAlso targetVersion.Equals(n.ParsedVersion) Then
					n.Status = "Already on " & engineVer & " — skipped"
					n.Progress = 100
					n.RecordResult(UpdateOutcome.Current, engineVer, "")
					skipped += 1
					Continue For
				End If
				Try
					Dim p = n.Package
					Dim root = JalbeRaVersion.DownloadsFolder()
					' The update folder may differ from engineVer: it is the newest Update Service
					' package, not one matched to the engine version.
					Dim updateDir = ResolveUpdatePackage(p, allowDownload)
					Dim engineLocal = System.IO.Path.Combine(root, engineVer, p.EngineZip)
					Dim updateLocal = System.IO.Path.Combine(root, updateDir, p.UpdateZip)
					EnsurePackage(n, "Update Service package", updateLocal,
					 UpdateBase(updateDir) & p.UpdateSubFolder & updateDir & "/" & p.UpdateZip, allowDownload)
					EnsurePackage(n, "Engine package", engineLocal,
					 EngineBase(engineVer) & p.SubFolder & engineVer & "/" & p.EngineZip, allowDownload)
					n.Status = "Reading packages..."
					' Each zip is read whole into memory and kept until the run ends.
					If Not packageBytes.ContainsKey(updateLocal) Then packageBytes(updateLocal) = System.IO.File.ReadAllBytes(updateLocal)
					If Not packageBytes.ContainsKey(engineLocal) Then packageBytes(engineLocal) = System.IO.File.ReadAllBytes(engineLocal)
					n.Status = "Uploading to engine..."
					n.Progress = 0
					Dim err = SendUpdate(n.Node, cred, n.OASVersion,
					 packageBytes(engineLocal), packageBytes(updateLocal), p,
					 Sub(done, total)
						 ' done * 100L forces Long arithmetic, so large byte counts do not
						 ' overflow Integer; 30 of 60 gives 50.
						 If total > 0 Then n.Progress = CInt(done * 100L \ total)
					 End Sub)
					If err <> "" Then Throw New Exception(err)
					n.Progress = 100
					n.Status = "Upload complete — engine is updating and will restart; checking automatically."
					n.RecordResult(UpdateOutcome.Sent, engineVer, "")
					' No count before the update when the last count could not
					' be read.
					n.BadTagsBefore = If(n.BadTagsNote <> "", CType(Nothing, Integer?), n.BadTags)
					' The count is taken again once this update is verified.
					n.BadTagsAfter = Nothing
					sent += 1
					' Saved before the verify task starts, so the Sent outcome survives a restart
					' and ResumePendingVerification can pick it up.
					SaveState()
					' The run's cred is passed on, so the after-update count can use it even when
					' passwords are not saved.
					StartVerify(n, cred)
				Catch ex As ApplicationException When ex.Message = "Network Error"
					' The engine dropped the connection during the upload.
					n.Status = "Error: Network Error — the engine dropped the connection during the upload."
					n.RecordResult(UpdateOutcome.Failed, engineVer, n.Status)
					failed += 1
				Catch ex As Exception
					n.Status = "Error: " & ex.Message
					n.RecordResult(UpdateOutcome.Failed, engineVer, ex.Message)
					failed += 1
				End Try
			Next
		Catch ex As Exception
			' Reached only for errors outside the per-node Try.
			OASLogs.LogSystemError(0, True, "Multi-Node Update", "Run", "Processing", 1, "Update run stopped: " & ex.Message, False, False, "")
		Finally
			packageBytes.Clear()
			SyncLock s_lock
				s_running = False
				s_stopRequested = False
				s_runMessage = "Done. Sent: " & sent.ToString() & ", skipped: " & skipped.ToString() & ", failed: " & failed.ToString() & "."
			End SyncLock
			SaveState()
			' Logged as an error when any node failed.
			OASLogs.LogSystemError(0, (failed > 0), "Multi-Node Update", "Run", "Result", 1, s_runMessage, False, False, "")
		End Try
	End Sub

	' Settles a sent, failed or not applied update against the version a
	' later probe reports. Returns True when the outcome changed.
	Private Shared Function ConfirmSentUpdate(ByVal n As NodeState) As Boolean
		' Nothing can be settled without a parsed current version and a LastTarget that parses.
		If n.ParsedVersion Is Nothing Then Return False
		Dim ver = ParseFolderVersion(n.LastTarget)
		If ver Is Nothing Then Return False
		' A failed or not-applied update that the engine now reports anyway is upgraded to
		' Succeeded, and the old message is kept in brackets.
		If n.LastOutcome = UpdateOutcome.Failed OrElse n.LastOutcome = UpdateOutcome.NotApplied Then
			If Not ver.Equals(n.ParsedVersion) Then Return False
			n.LastMessage = "confirmed by a later test (was " &
			 If(n.LastOutcome = UpdateOutcome.Failed, "Failed", "Not applied") & ": " & n.LastMessage & ")"
			n.LastOutcome = UpdateOutcome.Succeeded
			Return True
		End If
		If n.LastOutcome <> UpdateOutcome.Sent Then Return False
		' For Sent, a matching version gives Succeeded. Otherwise the outcome stays Sent until
		' NotAppliedAfter has passed since the upload: an engine still on the old version 16
		' minutes after the upload becomes NotApplied.
		If ver.Equals(n.ParsedVersion) Then
			n.LastOutcome = UpdateOutcome.Succeeded
		ElseIf n.LastTimeUtc.HasValue AndAlso (DateTime.UtcNow - n.LastTimeUtc.Value) > NotAppliedAfter Then
			n.LastOutcome = UpdateOutcome.NotApplied
			n.LastMessage = "engine still reports " & n.CurrentVersion
		Else
			Return False
		End If
		Return True
	End Function

	' Restarts the post-install checks of updates still marked sent.
	Private Shared Sub ResumePendingVerification()
		Dim pending As List(Of NodeState)
		SyncLock s_lock
			' Runs on every GetState, so checks lost to a restart resume on the next panel
			' refresh; rows the user cancelled are left alone, and StartVerify rechecks Verifying
			' itself.
			pending = State().Nodes.Where(Function(x) x.LastOutcome = UpdateOutcome.Sent AndAlso Not x.Verifying AndAlso Not x.VerifyCancelledByUser).ToList()
		End SyncLock
		For Each n In pending
			StartVerify(n)
		Next
	End Sub

	' Starts the post-install check for a node: probe the engine until it
	' reports the target version, then count the bad tags once it has had
	' time to settle. An engine that does not get there is given up on after
	' NotAppliedAfter.
	Private Shared Sub StartVerify(ByVal n As NodeState, Optional ByVal cred As NodeCred = Nothing)
		' Without a cred from the run, the saved row or shared cred is used, else an empty one; it
		' is only used for the tag count, since the verify probes send no credentials.
		If cred Is Nothing Then cred = If(SavedRowCred(n.Node), If(SavedSharedCred(), New NodeCred()))
		Dim token As Threading.CancellationToken
		SyncLock s_lock
			' Allows only one verify task per node, and only while the outcome is Sent.
			If n.Verifying OrElse n.LastOutcome <> UpdateOutcome.Sent Then Return
			n.Verifying = True
			n.VerifyCancelledByUser = False
			' Linked to s_verifyCts, so CancelVerify with no node stops every task at once while a
			' single node can still be cancelled on its own.
			n.VerifyCts = Threading.CancellationTokenSource.CreateLinkedTokenSource(s_verifyCts.Token)
			token = n.VerifyCts.Token
		End SyncLock
		Task.Run(Async Function()
			 ' LastTimeUtc is the upload time set by RecordResult; a check resumed after a restart
			 ' counts all delays from that time.
			 Dim uploadedAt = If(n.LastTimeUtc, DateTime.UtcNow)
			 Try
				 ' The first probe waits until VERIFY_FIRST_DELAY_S after the
				 ' upload, while the engine restarts; later probes follow every
				 ' VERIFY_INTERVAL_S.
				 Dim firstDelay = TimeSpan.FromSeconds(VERIFY_FIRST_DELAY_S) - (DateTime.UtcNow - uploadedAt)
				 If firstDelay > TimeSpan.Zero Then
					 Await Task.Delay(firstDelay, token)
				 End If
				 Dim online As Boolean = False
				 ' Ensures at least one probe before giving up, even when a check resumes long
				 ' after NotAppliedAfter.
				 Dim pastFirstConnect As Boolean = False
				 Do
					 Dim elapsed = DateTime.UtcNow - uploadedAt
					 If elapsed > NotAppliedAfter AndAlso pastFirstConnect Then
						 SyncLock s_lock
							 ' online reflects only the last probe: an engine that answered but
							 ' still runs the old version becomes NotApplied through
							 ' ConfirmSentUpdate, and one that did not answer becomes Failed.
							 If online Then
								 ConfirmSentUpdate(n)
							 ElseIf n.LastOutcome = UpdateOutcome.Sent Then
								 n.LastOutcome = UpdateOutcome.Failed
								 n.LastMessage = "engine did not come back online within " &
								  CInt(NotAppliedAfter.TotalMinutes).ToString() & " minutes of the upload"
							 End If
							 n.Status = "Gave up waiting for " & n.LastTarget & " after " &
							  CInt(NotAppliedAfter.TotalMinutes).ToString() & " minutes."
						 End SyncLock
						 Exit Do
					 End If
					 n.Status = "Verifying update — " & elapsed.ToString("m\:ss") & " since upload..."
					 ' Sends no credentials and skips the login and tag checks, so only the
					 ' version is read.
					 Dim r = Probe(n.Node, New NodeCred(), False, False)
					 ' A cancel that happens during the probe is caught here, before the result is
					 ' applied.
					 token.ThrowIfCancellationRequested()
					 pastFirstConnect = True
					 If r.ErrorMessage Is Nothing Then
						 online = True
						 ApplyProbe(n, r, New NodeCred())
						 ' ApplyProbe has already called ConfirmSentUpdate, which sets Succeeded
						 ' once the reported version equals LastTarget.
						 If n.LastOutcome = UpdateOutcome.Succeeded Then
							 n.Status = "Updated to " & n.CurrentVersion & " — verified. Counting bad tags in " &
							  BADTAG_SETTLE_S.ToString() & " s..."
							 ' Counting tags before the engine has settled on the
							 ' new version reports a false count.
							 Await Task.Delay(TimeSpan.FromSeconds(BADTAG_SETTLE_S), token)
							 Dim settleCheckError = ""
							 Dim settleTags = CountBadTags(n.Node, cred, settleCheckError)
							 SyncLock s_lock
								 If settleTags IsNot Nothing Then
									 n.BadTagsAfter = settleTags
									 n.BadTags = settleTags
									 n.BadTagsUtc = DateTime.UtcNow
									 n.BadTagsNote = ""
									 n.Status = "Updated to " & n.CurrentVersion & " — verified; " & BadTagsText(settleTags.Value) &
									  " after the update" & If(n.BadTagsBefore IsNot Nothing, " (" & n.BadTagsBefore.Value.ToString() & " before)", "") & "."
								 Else
									 n.BadTagsNote = "Bad tags after the update not read: " & settleCheckError & ". Click Test to count them."
									 n.Status = "Updated to " & n.CurrentVersion & " — verified. " & n.BadTagsNote
								 End If
							 End SyncLock
							 Exit Do
						 End If
						 n.Status = "Verifying update — engine still on " & n.CurrentVersion & "..."
					 Else
						 online = False
					 End If
					 Await Task.Delay(TimeSpan.FromSeconds(VERIFY_INTERVAL_S), token)
				 Loop
				 ' Reached only when the loop ends normally; a cancel or error skips this save,
				 ' but the Sent outcome was saved before the task started.
				 SaveState()
			 Catch ex As OperationCanceledException
				 ' A cancel caused by SaveConfig dropping the row leaves the status as it was.
				 If n.VerifyCancelledByUser Then n.Status = "Automatic check cancelled — click Test to confirm."
			 Catch ex As Exception
				 n.Status = "Automatic check stopped: " & ex.Message & " Click Test to confirm."
			 Finally
				 SyncLock s_lock
					 ' Disposed under s_lock, so CancelVerify never sees a disposed source still
					 ' attached to the node.
					 If n.VerifyCts IsNot Nothing Then n.VerifyCts.Dispose()
					 n.VerifyCts = Nothing
					 n.Verifying = False
				 End SyncLock
			 End Try
		 End Function)
	End Sub

	Friend Shared Sub CancelVerify(ByVal node As String)
		SyncLock s_lock
			' An empty node cancels every check through the shared source and replaces it, so
			' later checks link to a fresh one; a named node cancels only its own source.
			' VerifyCancelledByUser is not saved, so a cancelled check comes back only after a
			' restart.
			If String.IsNullOrEmpty(node) Then
				For Each n In State().Nodes.Where(Function(x) x.Verifying)
					n.VerifyCancelledByUser = True
				Next
				s_verifyCts.Cancel()
				s_verifyCts = New Threading.CancellationTokenSource()
			Else
				Dim n = FindNode(node)
				If n IsNot Nothing AndAlso n.VerifyCts IsNot Nothing Then
					n.VerifyCancelledByUser = True
					n.VerifyCts.Cancel()
				End If
			End If
		End SyncLock
	End Sub

	Friend Enum LoginCheck
		NotChecked
		Ok
		Rejected
		''' <summary>
		''' The cred had no user or no hash, so no login was sent.
		''' </summary>
		NoUser
		''' <summary>
		''' The reply was missing or not Success, an older engine had no encrypted password to send,
		''' or the request threw.
		''' </summary>
		Unknown
	End Enum

	Friend Enum UpdateOutcome
		None
		''' <summary>
		''' Upload accepted; waiting for the engine to report the target version.
		''' </summary>
		Sent
		Succeeded
		Failed
		''' <summary>
		''' The engine answered after NotAppliedAfter but still reported a different version.
		''' </summary>
		NotApplied
		Current
	End Enum

	' One engine row. Fields without JsonIgnore are saved; UpdateOutcome.Current
	' means the engine was already on the target version.
	Friend Class NodeState
		''' <summary>
		''' Host, optionally followed by :port; FindNode and the run's credential map both key on
		''' it, ignoring case.
		''' </summary>
		Public Node As String = ""
		Public Selected As Boolean = True
		Public User As String = ""
		''' <summary>
		''' Saved encrypted password; cleared when the user changes or when saving is turned off.
		''' </summary>
		Public EncPassword As String = ""
		Public Platform As String = ""
		Public CurrentVersion As String = ""
		''' <summary>
		''' Version number from the last good probe; compared with MIN_PROTOBUF_VERSION and
		''' MIN_AB_PAYLOAD_VERSION.
		''' </summary>
		Public OASVersion As Integer = 0
		Public LastTestedUtc As DateTime?
		Public LastTestOk As Boolean
		Public LastLogin As LoginCheck = LoginCheck.NotChecked
		Public LastOutcome As UpdateOutcome = UpdateOutcome.None
		''' <summary>
		''' Version folder name of the last run for this node, such as V18.01.0003.
		''' </summary>
		Public LastTarget As String
		''' <summary>
		''' For Sent, the upload time from which StartVerify and ConfirmSentUpdate measure
		''' NotAppliedAfter.
		''' </summary>
		Public LastTimeUtc As DateTime?
		Public LastMessage As String
		Public BadTags As Integer?
		Public BadTagsUtc As DateTime?
		''' <summary>
		''' Count from before the upload, or Nothing when that count could not be read.
		''' </summary>
		Public BadTagsBefore As Integer?
		Public BadTagsAfter As Integer?
		''' <summary>
		''' The fields from here down are runtime only; probes rebuild them, and a restart resets
		''' them.
		''' </summary>
		<Newtonsoft.Json.JsonIgnoreAttribute()>
		Public BadTagsNote As String = ""
		<Newtonsoft.Json.JsonIgnoreAttribute()>
		Public Status As String = ""
		<Newtonsoft.Json.JsonIgnoreAttribute()>
		Public Progress As Integer = 0
		<Newtonsoft.Json.JsonIgnoreAttribute()>
		Public Verifying As Boolean
		<Newtonsoft.Json.JsonIgnoreAttribute()>
		Public Testing As Boolean
		<Newtonsoft.Json.JsonIgnoreAttribute()>
		Friend VerifyCts As Threading.CancellationTokenSource
		<Newtonsoft.Json.JsonIgnoreAttribute()>
		Friend VerifyCancelledByUser As Boolean
		<Newtonsoft.Json.JsonIgnoreAttribute()>
		Friend Package As PlatformInfo
		''' <summary>
		''' Rebuilt from CurrentVersion by State when the file is loaded.
		''' </summary>
		<Newtonsoft.Json.JsonIgnoreAttribute()>
		Friend ParsedVersion As Version

		''' <summary>
		''' Sets outcome, target and time together; an "Error: " prefix is stripped from the
		''' message, so the status text can be passed in as it is.
		''' </summary>
		Friend Sub RecordResult(ByVal outcome As UpdateOutcome, ByVal target As String, ByVal message As String)
			LastOutcome = outcome
			LastTarget = target
			LastTimeUtc = DateTime.UtcNow
			LastMessage = If(message, "").Replace("Error: ", "")
		End Sub
	End Class

	Friend Class SavedState
		Public Version As Integer = 1
		''' <summary>
		''' Chosen version folder name, such as V18.01.0003; StartUpdate refuses to run while it is
		''' empty.
		''' </summary>
		Public EngineVersion As String
		Public DownloadMissing As Boolean = True
		Public SkipCurrent As Boolean = True
		Public SavePasswords As Boolean = False
		Public SharedUser As String = ""
		Public SharedEncPassword As String = ""
		''' <summary>
		''' SaveConfig replaces this list in the order the rows were given.
		''' </summary>
		Public Nodes As New List(Of NodeState)()
	End Class

	Friend Class NodeCred
		''' <summary>
		''' The user, the hash built from the user and encrypted password, and the encrypted
		''' password that ApplyCred sends to older engines.
		''' </summary>
		Friend User As String = "", Hash As String = "", EncPassword As String = ""

		Friend ReadOnly Property IsEmpty As Boolean
			Get
				' A cred missing either the user or the hash counts as empty and sends no login.
				Return User = "" OrElse Hash = ""
			End Get
		End Property

		Friend Shared Function FromPlain(ByVal userName As String, ByVal plainPassword As String) As NodeCred
			' Encrypts first, so a cred from a plain password matches one rebuilt from the saved
			' encrypted form.
			Return FromEncrypted(userName, EncryptPassword(plainPassword))
		End Function

		Friend Shared Function FromEncrypted(ByVal userName As String, ByVal encryptedPassword As String) As NodeCred
			' The hash is computed once here from the user and the encrypted password.
			Return New NodeCred() With {.User = userName, .EncPassword = encryptedPassword,
			 .Hash = BrilaRel.ABFunctions.ComputeABAsString(userName, encryptedPassword)}
		End Function

		' The encrypted form saved settings and updates both carry.
		Friend Shared Function EncryptPassword(ByVal plainPassword As String) As String
			' Nothing is treated as an empty password.
			Return New ClassSecEncrypt(ClassSecurities.PasswordEncryptionKey).EncryptData(If(plainPassword, ""))
		End Function
	End Class

	' One supported operating system's engine and update packages.
	Friend Class PlatformInfo
		Friend DisplayName As String
		''' <summary>
		''' Server path segment placed before the version folder for engine zips; it ends with a
		''' slash so RunUpdate can append the folder.
		''' </summary>
		Friend SubFolder As String
		''' <summary>
		''' The same kind of segment for Update Service zips.
		''' </summary>
		Friend UpdateSubFolder As String
		''' <summary>
		''' Engine zip file name; without its extension it is also the engine sub-directory sent in
		''' the update.
		''' </summary>
		Friend EngineZip As String
		Friend UpdateZip As String

		Friend Sub New(ByVal displayText As String, ByVal subFolderName As String,
		 ByVal updateSubFolderName As String, ByVal engineZipName As String, ByVal updateZipName As String)
			Me.DisplayName = displayText
			Me.SubFolder = subFolderName
			Me.UpdateSubFolder = updateSubFolderName
			Me.EngineZip = engineZipName
			Me.UpdateZip = updateZipName
		End Sub
	End Class

End Class
