Imports System.IO
Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' Tamper-evident audit trail.
'''
''' Append-only durable log of security-relevant events with a hash chain.
''' Each entry carries the hash of the previous entry's serialized bytes:
''' plain SHA-256 for version 1 entries, HMAC-SHA-256 keyed by the
''' engine-private chain key for version 2 entries.
''' A single writer thread drains a producer-consumer queue and the log
''' rotates daily by file name.
'''
''' Old-version entries stay verifiable because the verifier applies the
''' algorithm named by each entry's Version field.
''' </summary>
Friend Class AuditTrail

#Region "File / chain constants"

    ' Audit filename base. Daily files are named "FENREVEL-YYYY-MM-DD.Audit".
    ' Audit is always stored on local disk as append-only protobuf records.
    Friend Const FILE_NAME As String = "FENREVEL.Audit"
    ''' <summary>
    ''' Default stamp for new entries. WriteSingleEntry replaces it with s_currentWriterVersion
    ''' before writing.
    ''' </summary>
    Friend Const CURRENT_SCHEMA_VERSION As Integer = 1
    Friend Shared s_filePath As String

    ' SHA-256 output is 32 bytes. Genesis hash is 32 zero bytes.
    Friend Const HASH_BYTES As Integer = 32

    ' Entry-format versions:
    '   1 = keyless SHA-256 chain
    '   2 = HMAC-SHA-256 chain keyed by audit-chain.key
    '
    ' s_currentWriterVersion is set by LoadOrGenerateChainKey at Initialize
    ' — version 2 once the chain key is loaded, version 1 if the key file
    ' couldn't be loaded or created. The writer reads this to stamp each
    ' new entry's Version field; the verifier reads each entry's Version
    ' field to know which algorithm to apply.
    Friend Const ENTRY_VERSION_KEYLESS_SHA As Integer = 1
    Friend Const ENTRY_VERSION_HMAC As Integer = 2

#End Region

#Region "Background writer thread / queue / state"

    Private Const FLUSH_INTERVAL_MS As Integer = 1000
    ''' <summary>
    ''' Queue depth that triggers an early drain. Shutdown also uses it as its join timeout in
    ''' milliseconds.
    ''' </summary>
    Private Const QUEUE_HIGH_WATER As Integer = 5000

    ' BlockingCollection gives a clean producer/consumer handoff with
    ' TryTake semantics. The writer thread drains every
    ' FLUSH_INTERVAL_MS or when explicitly flushed (or on shutdown).
    Friend Shared s_queue As BlockingCollection(Of AuditEntry)
    Friend Shared s_writerThread As Thread
    Private Shared ReadOnly s_lock As New Object()
    Private Shared ReadOnly s_drainLock As New Object()
    Friend Shared s_initialized As Boolean = False

    ' Hash of the most recently written entry on disk. New entries take
    ' this as their prior-entry-hash. Updated after each successful write.
    Friend Shared s_lastEntryHash As Byte() = GenesisHash

    ' Size of the current file after the last write.
    Friend Shared s_currentFileSize As Long = 0

    ''' <summary>
    ''' Shared all-zero 32-byte array. ComputeHash and several defaults return this same
    ''' instance, so its contents must never be modified.
    ''' </summary>
    Friend Shared ReadOnly GenesisHash(HASH_BYTES - 1) As Byte

    ' Engine-private chain key. Loaded from disk at Initialize, generated
    ' and persisted on first run. Nothing while the keyless v1 path is
    ' in effect.
    Friend Shared s_chainKey As Byte() = Nothing
    ''' <summary>
    ''' Stays keyless SHA-256 until LoadOrGenerateChainKey loads or creates a key.
    ''' </summary>
    Friend Shared s_currentWriterVersion As Integer = ENTRY_VERSION_KEYLESS_SHA

    ' Date currently backing s_filePath. Used by the daily-rollover check
    ' at write time.
    Friend Shared s_currentFileDate As Date = Date.MinValue

    ' Filename pattern. Captured groups: 1=year, 2=month, 3=day.
    Friend Shared ReadOnly s_fileNameRegex As New System.Text.RegularExpressions.Regex(
        "^FENREVEL-(\d{4})-(\d{2})-(\d{2})\.Audit$",
        System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
        System.Text.RegularExpressions.RegexOptions.Compiled)

    Friend Shared s_shutdownRequested As Boolean = False
    ''' <summary>
    ''' AutoResetEvent: one Set wakes one wait and then resets, so repeated Sets before the
    ''' writer wakes collapse into one drain.
    ''' </summary>
    Friend Shared s_drainEvent As New System.Threading.AutoResetEvent(False)

#End Region

#Region "Cross-file recent enumeration (viewer service path)"

    ''' <summary>
    ''' Read the most recent up-to-<paramref name="maxEntries"/> entries
    ''' across every audit file in the audit folder, optionally filtered
    ''' by a since-UTC-ticks threshold (0 = no filter).
    '''
    ''' Behavior:
    '''   - Enumerates every file matching the daily-rotation pattern in
    '''     the audit folder, parses the date out of the filename, and
    '''     orders them newest-first.
    '''   - When sinceUtcTicks &gt; 0, skips files whose date is strictly
    '''     earlier than the cutoff's calendar day.
    '''   - Reads each surviving file via ReadAll (read-only,
    '''     FileShare.ReadWrite — never conflicts with the appender).
    '''   - Keeps entries whose ticks are &gt;= sinceUtcTicks.
    '''   - Stops reading files once 4 × maxEntries entries are collected.
    '''   - Returns at most maxEntries entries, newest-first.
    ''' </summary>
    Friend Shared Function GetRecentEntries(ByVal sinceUtcTicks As Long,
                                            ByVal maxEntries As Integer) As List(Of AuditEntry)
        Dim result As New List(Of AuditEntry)
        Try
            If maxEntries <= 0 Then
                Return result
            End If
            If Not s_initialized Then
                Initialize()
            End If
            Dim folder As String = FolderPath()
            If Not Directory.Exists(folder) Then
                Return result
            End If

            ' Collect per-file date metadata so we can sort newest-first
            ' and skip files older than the cutoff. The date comes from
            ' the filename rather than the file mtime because mtime can be
            ' touched by archive/backup tools.
            Dim candidates As New List(Of (path As String, fileDate As Date))
            Dim tmp As Date
            ' The wildcard matches more names than the daily pattern; TryParseDateFromName
            ' filters out the rest.
            For Each p As String In Directory.EnumerateFiles(folder, "FENREVEL-*.Audit")
                If TryParseDateFromName(Path.GetFileName(p), tmp) Then
                    candidates.Add((p, tmp))
                End If
            Next
            candidates.Sort(Function(a, b) b.fileDate.CompareTo(a.fileDate))

            ' A cutoff midway through a day still admits that whole day —
            ' entries older than the cutoff inside the boundary day are
            ' filtered out per-entry by the ticks comparison below.
            Dim cutoffDateLocal As Date
            If sinceUtcTicks <= 0 Then
                cutoffDateLocal = Date.MinValue
            Else
                Dim cutoffUtc As New Date(sinceUtcTicks, DateTimeKind.Utc)
                Dim cutoffLocal As Date = cutoffUtc.ToLocalTime()
                cutoffDateLocal = If(AuditOptions.TimestampUseUtc, cutoffUtc.Date, cutoffLocal.Date)
            End If

            Dim cutoffFileDate As Date = cutoffDateLocal
            For Each fileEntry In candidates
                ' The cap is checked only between files, so a single file can push the count
                ' past 4 × maxEntries before the final trim.
                If result.Count >= maxEntries * 4 Then Exit For
                ' Dates parsed from file names are compared against the cutoff's local
                ' calendar day. Files on the boundary day are read and filtered per entry.
                If sinceUtcTicks > 0 AndAlso fileEntry.fileDate < cutoffFileDate Then
                    ' Whole file is strictly older than the cutoff date.
                    ' Skip without reading any bytes.
                    Continue For
                End If
                For Each e As AuditEntry In ReadAll(fileEntry.path)
                    If sinceUtcTicks > 0 AndAlso e.TimestampUtcTicks < sinceUtcTicks Then
                        Continue For
                    End If
                    result.Add(e)
                Next
            Next

            ' Sort newest-first by entry tick, then take up to maxEntries.
            result.Sort(Function(a, b) b.TimestampUtcTicks.CompareTo(a.TimestampUtcTicks))

            If result.Count > maxEntries Then
                result = result.GetRange(0, maxEntries)
            End If
        Catch
            result = New List(Of AuditEntry)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Build the JSON snapshot for the audit-trail viewer with the most
    ''' recent up-to-maxEntries entries across every audit file in the
    ''' audit folder.
    ''' </summary>
    Friend Shared Function BuildJsonForViewer(ByVal maxEntries As Integer) As String
        ' 0 for both bounds disables the time filter.
        Return BuildJsonForViewer(maxEntries, 0L, 0L)
    End Function

    ''' <summary>
    ''' Time-range parameterized variant. <paramref name="fromUtcTicks"/>
    ''' and <paramref name="toUtcTicks"/> are inclusive UTC DateTime.Ticks
    ''' bounds (same epoch as DateTime.UtcNow.Ticks). 0 disables either
    ''' bound. When both are set the range is the closed interval
    ''' [fromUtcTicks, toUtcTicks].
    '''
    ''' Entries are compared directly against the tick bounds; file-date
    ''' math is only used to skip entire days that fall before the range.
    ''' </summary>
    Friend Shared Function BuildJsonForViewer(ByVal maxEntries As Integer,
                                              ByVal fromUtcTicks As Long,
                                              ByVal toUtcTicks As Long) As String
        If Not s_initialized Then Initialize()

        Dim doc As New AuditViewerDocument()
        doc.filePath = s_filePath
        doc.fileExists = File.Exists(s_filePath)
        doc.returned = 0
        doc.totalRead = 0
        doc.truncatedAtOffset = -1L
        doc.chainBreaks = New List(Of Integer)()
        doc.entries = New List(Of AuditViewerRow)()

        Dim folder As String = FolderPath()
        If Not Directory.Exists(folder) Then
            ' A missing folder returns the default document, which points at today's path with
            ' no entries.
            Return System.Text.Json.JsonSerializer.Serialize(doc)
        End If

        ' Enumerate per-file dates newest-first; same shape as
        ' GetRecentEntries above.
        Dim candidates As New List(Of (path As String, fileDate As Date))
        For Each p As String In Directory.EnumerateFiles(folder, "FENREVEL-*.Audit")
            Dim d As Date
            If TryParseDateFromName(Path.GetFileName(p), d) Then
                candidates.Add((p, d))
            End If
        Next
        candidates.Sort(Function(a, b) b.fileDate.CompareTo(a.fileDate))

        Dim collected As New List(Of AuditEntry)
        Dim chainBreaks As New List(Of Integer)
        Dim truncatedAtOffset As Long = -1L
        Dim hasFrom As Boolean = (fromUtcTicks > 0)
        Dim hasTo As Boolean = (toUtcTicks > 0)
        ' Lower-bound file-date for the "skip older files entirely"
        ' optimization.
        Dim cutoffDateLocal As Date
        If Not hasFrom Then
            cutoffDateLocal = Date.MinValue
        Else
            Dim tmpUtc As New Date(fromUtcTicks, DateTimeKind.Utc)
            cutoffDateLocal = If(AuditOptions.TimestampUseUtc, tmpUtc.Date, tmpUtc.ToLocalTime().Date)
        End If
        For Each fileEntry In candidates
            ' collected.Count is below maxEntries past this line, so preReadCap stays
            ' positive. maxEntries <= 0 yields a document with no entries.
            If collected.Count >= maxEntries Then Exit For
            ' Candidates are sorted newest-first, so once one file is older than the cutoff
            ' day, every later one is too, and the loop can stop.
            If hasFrom AndAlso fileEntry.fileDate < cutoffDateLocal Then Exit For
            ' Verify the whole file so we can build the chainBreaks list
            ' for the viewer.
            Dim verifyFile As ChainVerifyResult = VerifyChain(fileEntry.path)
            With doc
                ' totalRead counts every entry verified in each visited file, not only the
                ' entries returned.
                .totalRead += verifyFile.TotalEntries
                ' Files are visited newest-first, so the truncation offset reported is from
                ' the newest damaged file.
                If truncatedAtOffset < 0 AndAlso verifyFile.TruncatedAtOffset >= 0 Then
                    truncatedAtOffset = verifyFile.TruncatedAtOffset
                End If
            End With
            If verifyFile.BrokenEntryIndices IsNot Nothing AndAlso verifyFile.BrokenEntryIndices.Count > 0 Then
                ' Break indices are positions within their own file. Indices from several
                ' files are appended into one list.
                chainBreaks.AddRange(verifyFile.BrokenEntryIndices)
            End If

            ' When a range filter is active we read more than maxEntries
            ' to compensate for the after-read filter.
            Dim preReadCap As Integer = If(hasFrom OrElse hasTo,
                maxEntries * 4,
                maxEntries - collected.Count)
            Dim head = ReadRecent(fileEntry.path, preReadCap)
            If hasFrom OrElse hasTo Then
                Dim filtered As New List(Of AuditEntry)
                For Each e In ReadAll(fileEntry.path)
                    If hasFrom AndAlso e.TimestampUtcTicks < fromUtcTicks Then
                        Continue For
                    End If
                    If hasTo AndAlso e.TimestampUtcTicks > toUtcTicks Then
                        Continue For
                    End If
                    filtered.Add(e)
                Next
                head = filtered
            End If
            ' Keep only the newest entries that still fit; older files are
            ' inserted ahead of newer ones so collected stays in chain order.
            If head.Count > maxEntries - collected.Count Then
                Dim trim As Integer = head.Count - (maxEntries - collected.Count)
                head = head.GetRange(trim, head.Count - trim)
            End If
            ' Files are visited newest-first, so each older file's entries go in front and
            ' collected stays oldest-first overall.
            collected.InsertRange(0, head)
        Next

        doc.truncatedAtOffset = truncatedAtOffset
        doc.chainBreaks = chainBreaks
        doc.returned = collected.Count
        ' Both fields are recomputed after the walk. filePath names the newest daily file
        ' found, not necessarily today's.
        doc.fileExists = (collected.Count > 0) OrElse File.Exists(s_filePath)
        doc.filePath = If(candidates.Count > 0, candidates(0).path, s_filePath)
        Dim useUtc As Boolean = AuditOptions.TimestampUseUtc
        doc.useUtc = useUtc

        For Each e In collected
            Dim utc As New Date(e.TimestampUtcTicks, DateTimeKind.Utc)
            ' TimestampUtcTicks is always UTC; only the displayed text follows
            ' TimestampUseUtc.
            Dim display As Date = If(useUtc, utc, utc.ToLocalTime())
            Dim tsText As String = display.ToString("yyyy-MM-dd HH:mm:ss.fff")
            doc.entries.Add(New AuditViewerRow() With {
                .ts = e.TimestampUtcTicks,
                .tsText = tsText,
                .ver = e.Version,
                .user = e.User,
                .source = e.Source.ToString(),
                .node = e.NetworkNode,
                .scada = e.RemoteSCADAHost,
                .op = e.Operation.ToString(),
                .targetType = e.TargetType,
                .targetName = e.TargetName,
                .description = e.Description,
                .before = e.BeforeValue,
                .after = e.AfterValue,
                .clientIp = e.ClientIP})
        Next
        Return System.Text.Json.JsonSerializer.Serialize(doc)
    End Function

    ''' <summary>
    ''' JSON document for the viewer. The viewer reads object properties
    ''' by name so adding a field here is non-breaking.
    ''' </summary>
    Private Class AuditViewerDocument
        ''' <summary>
        ''' Property names are serialized as written, so these lowercase names are the JSON keys
        ''' the viewer reads.
        ''' </summary>
        Public Property useUtc As Boolean = True
        Public Property filePath As String = ""
        Public Property fileExists As Boolean
        Public Property totalRead As Integer
        Public Property returned As Integer
        Public Property chainBreaks As List(Of Integer)
        Public Property truncatedAtOffset As Long
        Public Property entries As List(Of AuditViewerRow)
    End Class

    ''' <summary>
    ''' One audit row as the viewer expects it. Strings are escaped by
    ''' System.Text.Json; no manual sanitization needed at this layer.
    ''' </summary>
    Private Class AuditViewerRow
        Public Property ts As Long
        Public Property tsText As String = ""
        Public Property ver As Integer
        Public Property user As String = ""
        Public Property source As String = ""
        Public Property node As String = ""
        Public Property scada As String = ""
        Public Property op As String = ""
        Public Property targetType As String = ""
        Public Property targetName As String = ""
        Public Property description As String = ""
        Public Property before As String = ""
        Public Property after As String = ""
        Public Property clientIp As String = ""
    End Class

#End Region

#Region "Chain verification result + verifier"

    ''' <summary>
    ''' Result of walking the file and re-computing the hash chain.
    ''' Used both for the Engine-startup integrity check and the viewer's
    ''' integrity report.
    ''' </summary>
    Friend Class ChainVerifyResult
        Public Property TotalEntries As Integer
        Public Property FirstBrokenEntryIndex As Integer = -1
        Public Property BrokenEntryIndices As New List(Of Integer)
        Public Property TruncatedAtOffset As Long = -1
        ''' <summary>
        ''' An empty or missing file reports genesis as the hash to chain from.
        ''' </summary>
        Public Property LastEntryHash As Byte() = GenesisHash

        Public ReadOnly Property Intact As Boolean
            Get
                ' Intact requires both no link breaks and no truncated tail.
                Return BrokenEntryIndices.Count = 0 AndAlso TruncatedAtOffset = -1
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Walk the length-prefixed entries of the given audit file and check
    ''' each entry's PriorEntryHash against the hash of the previous
    ''' entry's bytes, using the algorithm named by the entry's Version.
    ''' The first entry may chain from a prior file, so its link is not
    ''' checked. Also reports a truncated tail and the hash the next
    ''' entry should chain from.
    ''' </summary>
    Friend Shared Function VerifyChain(ByVal path As String) As ChainVerifyResult
        Dim result As New ChainVerifyResult()
        result.LastEntryHash = GenesisHash
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then
            Return result
        End If
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim lenBytes(3) As Byte
            Dim priorBytes As Byte() = Nothing
            Dim index As Integer = 0
            ' Entry versions only ever move forward within a file: the
            ' writer never goes back to an older algorithm once a newer one
            ' has been written.
            Dim highestVersion As Integer = 0
            While True
                Dim offset As Long = fs.Position
                Dim read As Integer = fs.Read(lenBytes, 0, 4)
                If read = 0 Then
                    Exit While
                End If
                If read < 4 Then
                    result.TruncatedAtOffset = offset
                    Exit While
                End If
                ' Big-endian 4-byte length. For example, bytes 00 00 01 2C give 300.
                Dim entryLen As Integer = (CInt(lenBytes(0)) << 24) Or (CInt(lenBytes(1)) << 16) Or
                                          (CInt(lenBytes(2)) << 8) Or CInt(lenBytes(3))
                ' A length of zero, a negative length (high bit set) or more than 16 MiB is
                ' treated as a damaged tail, not as an entry.
                If entryLen <= 0 OrElse entryLen > 16777216 Then
                    result.TruncatedAtOffset = offset
                    Exit While
                End If
                Dim payload(entryLen - 1) As Byte
                ' A short read means the last record was cut off. The offset points at that
                ' record's length prefix.
                If fs.Read(payload, 0, entryLen) < entryLen Then
                    result.TruncatedAtOffset = offset
                    Exit While
                End If
                Dim entry As AuditEntry
                Try
                    Using ms As New MemoryStream(payload)
                        entry = ProtoBuf.Serializer.Deserialize(Of AuditEntry)(ms)
                    End Using
                Catch
                    result.BrokenEntryIndices.Add(index)
                    If result.FirstBrokenEntryIndex < 0 Then
                        result.FirstBrokenEntryIndex = index
                    End If
                    ' The walk stops at the first payload that cannot be decoded. Later
                    ' entries are not counted in TotalEntries.
                    Exit While
                End Try
                ' The verifier relies on versions never decreasing within a file. An entry
                ' older than any version already seen is counted as a break, and its hash link
                ' is not checked.
                If entry.Version < highestVersion Then
                    ' An older algorithm after a newer one breaks the chain.
                    result.BrokenEntryIndices.Add(index)
                    If result.FirstBrokenEntryIndex < 0 Then
                        result.FirstBrokenEntryIndex = index
                    End If
                ElseIf index = 0 AndAlso Not HashesEqual(entry.PriorEntryHash, GenesisHash) Then
                    ' The first entry may chain from the prior day's file.
                ElseIf index > 0 Then
                    ' The link is checked with the algorithm of the entry that carries it,
                    ' applied to the previous entry's raw payload bytes. A v2 entry following
                    ' a v1 entry is therefore checked with HMAC over the v1 bytes.
                    Dim expected As Byte() = ComputeHash(priorBytes, entry.Version)
                    If Not HashesEqual(entry.PriorEntryHash, expected) Then
                        result.BrokenEntryIndices.Add(index)
                        If result.FirstBrokenEntryIndex < 0 Then
                            result.FirstBrokenEntryIndex = index
                        End If
                    End If
                End If
                If entry.Version > highestVersion Then
                    highestVersion = entry.Version
                End If
                ' The raw payload is kept, not a re-serialization, so the hash covers the
                ' exact bytes on disk.
                priorBytes = payload
                index += 1
            End While
            result.TotalEntries = index
            If priorBytes Is Nothing Then
                result.LastEntryHash = GenesisHash
            Else
                ' The next entry will be stamped with s_currentWriterVersion, so the hash it
                ' must chain from is computed with that algorithm. This is why
                ' LoadOrGenerateChainKey has to run before any VerifyChain whose result seeds
                ' s_lastEntryHash.
                result.LastEntryHash = ComputeHash(priorBytes, s_currentWriterVersion)
            End If
        End Using
        Return result
    End Function

#End Region

#Region "Default file location helpers"

    ''' <summary>
    ''' Default audit-trail file path: <c>FENREVEL.Audit</c> in the install
    ''' root, which is the parent of <see cref="FENREVELSystem.configFilesDir"/>.
    ''' Falls back to the common application data folder.
    ''' </summary>
    Friend Shared Function DefaultFilePath() As String
        ' FENREVELSystem.configFilesDir = <root> + "\settings\". Strip "settings"
        ' to get the install root.
        Try
            Dim cfd As String = FENREVELSystem.configFilesDir
            If Not String.IsNullOrEmpty(cfd) Then
                ' Same trimming as FolderPath: "<root>\settings\" yields "<root>".
                Dim root As String = Path.GetDirectoryName(cfd.TrimEnd(Path.DirectorySeparatorChar))
                If Not String.IsNullOrEmpty(root) Then
                    Return Path.Combine(root, FILE_NAME)
                End If
            End If
        Catch
        End Try
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                            "SolbeTix",
                            FILE_NAME)
    End Function

#End Region

#Region "Initialization / lifecycle / API entry points"

    ''' <summary>
    ''' Initialize the audit trail. Idempotent; safe to call multiple times.
    ''' Sets up the file path, loads the chain key, runs chain verification
    ''' on the existing file (capturing the last-known hash so new entries
    ''' chain correctly), spawns the writer thread, and records the
    ''' "engine started" entry.
    ''' </summary>
    Friend Shared Sub Initialize()
        SyncLock s_lock
            If s_initialized Then Return

            ' Ensure the audit folder exists.
            Try
                Dim folder As String = FolderPath()
                If Not Directory.Exists(folder) Then
                    Directory.CreateDirectory(folder)
                End If
            Catch
                ' Audit must never block engine startup. Folder creation
                ' failure means every write will fail, but the engine still
                ' needs to come up so its real work keeps going.
            End Try

            Dim todayDate As Date = NowForRotation().Date
            s_filePath = FilePathForDate(todayDate)
            s_currentFileDate = todayDate

            ' Loading happens before VerifyChain so the verifier and the
            ' WriteSingleEntry path always agree on the algorithm.
            LoadOrGenerateChainKey()

            ' Run chain verification over the current file (if any) — we
            ' need the last entry's hash before the first new write happens.
            Dim verifyResult As ChainVerifyResult = Nothing
            Try
                If File.Exists(s_filePath) Then
                    verifyResult = VerifyChain(s_filePath)
                    s_lastEntryHash = verifyResult.LastEntryHash
                    Dim fi As New FileInfo(s_filePath)
                    s_currentFileSize = fi.Length
                Else
                    s_currentFileSize = 0
                    ' No file for today yet: chain the first entry from the
                    ' most recent prior file's last entry, and verify that
                    ' file so a broken chain is reported at startup.
                    Dim priorPath As String = FindMostRecentBefore(todayDate)
                    If Not String.IsNullOrEmpty(priorPath) AndAlso File.Exists(priorPath) Then
                        Dim priorResult As ChainVerifyResult = VerifyChain(priorPath)
                        s_lastEntryHash = priorResult.LastEntryHash
                        verifyResult = priorResult
                    Else
                        s_lastEntryHash = GenesisHash
                    End If
                End If
            Catch
                ' If verification throws, the chain restarts from genesis. The next entry's
                ' link will not match the file's existing tail.
                s_lastEntryHash = GenesisHash
                s_currentFileSize = 0
            End Try

            ' Retention enforcement: prune any existing audit files older
            ' than AuditOptions.RetentionDays. Best-effort — a failure here
            ' must NOT block engine startup.
            Try
                PruneOldFiles()
            Catch
            End Try

            ' Both are reset so Initialize can run again after Shutdown, whose queue no longer
            ' accepts entries.
            s_shutdownRequested = False
            s_queue = New BlockingCollection(Of AuditEntry)()
            ' IsBackground means an unfinished drain cannot hold the process open; Shutdown's
            ' join is the only wait.
            s_writerThread = New Thread(AddressOf WriterLoop) With {.IsBackground = True,
                                                                    .Name = "AuditTrail.Writer"}
            s_writerThread.Start()

            ' This is set before the RecordSystem calls below. RecordEntryForced calls
            ' Initialize while s_initialized is False, and SyncLock lets the same thread
            ' re-enter, so setting it later would run initialization again.
            s_initialized = True

            Try
                AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
            Catch
            End Try

            ' Integrity-check follow-up: surface anything VerifyChain
            ' flagged as a system event whose Description carries the
            ' offset/index detail.
            If verifyResult IsNot Nothing AndAlso Not verifyResult.Intact Then
                Dim brokenDesc As String
                If verifyResult.TruncatedAtOffset >= 0 Then
                    brokenDesc = "Audit file truncated at byte offset " &
                                 verifyResult.TruncatedAtOffset.ToString() &
                                 ". File may have been edited externally or interrupted during a previous write."
                Else
                    brokenDesc = "Audit chain integrity check failed at entry index " &
                                 verifyResult.FirstBrokenEntryIndex.ToString() &
                                 " (" & verifyResult.BrokenEntryIndices.Count.ToString() &
                                 " total break(s)). Prior PriorEntryHash mismatch — " &
                                 "the file may have been edited externally."
                End If
                ' forceWrite is False, so the integrity report is recorded only when both
                ' Enabled and AuditEngineLifecycle are on.
                RecordSystem("AuditFile", FILE_NAME, brokenDesc, forceWrite:=False)
            End If

            ' Best-effort process-id capture; if Process.GetCurrentProcess()
            ' throws on some odd environment we just omit the PID detail.
            ' Include the just-verified chain summary so the audit history
            ' shows the engine's view of chain health on every startup.
            Dim pid As String = ""
            Try
                pid = "Process " & System.Diagnostics.Process.GetCurrentProcess().Id.ToString()
            Catch
            End Try
            Dim algoLabel As String = If(s_currentWriterVersion >= ENTRY_VERSION_HMAC AndAlso
                                         s_chainKey IsNot Nothing AndAlso s_chainKey.Length > 0,
                                         "HMAC-SHA-256", "keyless SHA-256")
            Dim startupDesc As String = "Engine started. " & pid & If(verifyResult IsNot Nothing,
                " Existing audit chain: " & verifyResult.TotalEntries.ToString() &
                " entries, intact=" & verifyResult.Intact.ToString() &
                ", algorithm=" & algoLabel & ".",
                " Audit chain algorithm=" & algoLabel & ".")
            RecordSystem("Engine", "FENREVEL Engine", startupDesc, forceWrite:=False)

            ' Startup diagnostic: an "AuditOptions loaded" entry that
            ' records the effective option values. Force-write so the
            ' entry lands even if AuditEngineLifecycle was off.
            Try
                Dim desc As String =
                    "AuditOptions loaded: " &
                    "Enabled=" & AuditOptions.Enabled.ToString() & ", " &
                    "TimestampUseUtc=" & AuditOptions.TimestampUseUtc.ToString() & ", " &
                    "RetentionDays=" & AuditOptions.RetentionDays.ToString() & ", " &
                    "AuditConfigCrud=" & AuditOptions.AuditConfigCrud.ToString() & ", " &
                    "AuditSaveLoad=" & AuditOptions.AuditSaveLoad.ToString() & ", " &
                    "AuditCsvImport=" & AuditOptions.AuditCsvImport.ToString() & ", " &
                    "AuditCsvExport=" & AuditOptions.AuditCsvExport.ToString() & ", " &
                    "AuditTagValueWrites=" & AuditOptions.AuditTagValueWrites.ToString() & ", " &
                    "AuditEngineLifecycle=" & AuditOptions.AuditEngineLifecycle.ToString()
                ' forceWrite bypasses both AuditEngineLifecycle and Enabled, so this entry
                ' lands even with auditing switched off.
                RecordSystem("AuditOptions", "audit-options.config", desc, forceWrite:=True)
            Catch
            End Try
        End SyncLock
    End Sub

    Private Shared Sub OnProcessExit(ByVal sender As Object, ByVal e As EventArgs)
        ' Engine-graceful-shutdown record paired with the startup entry.
        ' Crashes leave the startup entry without a matching shutdown —
        ' the absence IS the signal.
        Try
            ' The stop entry is queued before Shutdown so the writer's final drain still
            ' writes it. After Shutdown, s_shutdownRequested makes RecordEntryForced drop it.
            RecordSystem("Engine", "FENREVEL Engine", "Engine stopped gracefully.", forceWrite:=False)
        Catch
        End Try
        Try
            Shutdown()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Signal the writer thread to drain, wait for it, and stop accepting
    ''' entries. Called by the ProcessExit handler. Synchronous but
    ''' bounded — we wait at most a few seconds for the writer to drain.
    ''' </summary>
    Friend Shared Sub Shutdown()
        SyncLock s_lock
            If Not s_initialized Then Return
            ' From here on RecordEntryForced drops new entries. The writer loop ends after one
            ' final drain.
            s_shutdownRequested = True
            ' Wake the writer thread so it can perform its final drain.
            s_drainEvent.Set()
            ' Give the writer up to QUEUE_HIGH_WATER ms to drain anything
            ' queued at shutdown time. Then mark the queue complete so
            ' any straggler producers fail fast on Add().
            Try
                If s_writerThread IsNot Nothing Then
                    ' Waits at most QUEUE_HIGH_WATER milliseconds (5000). The writer is a
                    ' background thread, so it does not keep the process alive past this
                    ' point.
                    s_writerThread.Join(QUEUE_HIGH_WATER)
                End If
            Catch
            End Try
            Try
                ' CompleteAdding comes after the join, so entries queued during the drain are
                ' still accepted. Any later Add throws, and RecordEntryForced swallows that.
                If s_queue IsNot Nothing Then s_queue.CompleteAdding()
            Catch
            End Try
            s_initialized = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Convenience helper for lifecycle / config events that have no
    ''' richer payload — the description is a free-form system status
    ''' line. Recorded only when AuditEngineLifecycle is on, unless
    ''' forceWrite is set.
    ''' </summary>
    Friend Shared Sub RecordSystem(ByVal targetType As String,
                                   ByVal targetName As String,
                                   ByVal description As String,
                                   Optional ByVal forceWrite As Boolean = False)
        ' Without forceWrite the entry also passes through RecordEntry, so it needs both
        ' AuditEngineLifecycle and Enabled.
        If Not (forceWrite OrElse AuditOptions.AuditEngineLifecycle) Then Return
        Dim entry As New AuditEntry() With {
            .Version = CURRENT_SCHEMA_VERSION,
            .TimestampUtcTicks = DateTime.UtcNow.Ticks,
            .User = "<system>",
            .Source = AuditSource.SystemEvent,
            .Operation = AuditOp.SystemEvent,
            .TargetType = If(targetType, ""),
            .TargetName = If(targetName, ""),
            .Description = If(description, "")}
        If forceWrite Then
            RecordEntryForced(entry)
        Else
            RecordEntry(entry)
        End If
    End Sub

#End Region

#Region "Hashing"

    ''' <summary>
    ''' Compute the hash used to chain entries, dispatching on the entry's
    ''' algorithm Version:
    '''
    '''   * Version 1 (ENTRY_VERSION_KEYLESS_SHA): plain SHA-256 of the
    '''     payload. Kept so existing files keep verifying.
    '''   * Version 2 (ENTRY_VERSION_HMAC): HMAC-SHA-256 keyed by the
    '''     engine-private 32-byte chain key (loaded once at Initialize).
    '''
    ''' The verifier calls this with each entry's stored Version so a
    ''' mixed-version file walks correctly.
    '''
    ''' Empty / null payload → all-zero genesis hash regardless of version.
    ''' </summary>
    Friend Shared Function ComputeHash(ByVal payload As Byte(),
                                       ByVal version As Integer) As Byte()
        ' Null or empty input returns the shared genesis array, not a new hash.
        If payload Is Nothing OrElse payload.Length = 0 Then
            Return GenesisHash
        End If
        ' A version 2 request with no chain key loaded falls back to plain SHA-256, so the
        ' result depends on s_chainKey as well as on the version passed in.
        If version >= ENTRY_VERSION_HMAC AndAlso s_chainKey IsNot Nothing AndAlso s_chainKey.Length > 0 Then
            Using h As New HMACSHA256(s_chainKey)
                Return h.ComputeHash(payload)
            End Using
        Else
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                Return sha.ComputeHash(payload)
            End Using
        End If
    End Function

    ''' <summary>
    ''' Single-arg overload. Resolves to the writer's current algorithm.
    ''' </summary>
    Friend Shared Function ComputeHash(ByVal payload As Byte()) As Byte()
        Return ComputeHash(payload, s_currentWriterVersion)
    End Function

    ''' <summary>
    '''   Load the engine-private chain key from disk; generate and persist
    '''   a fresh one if absent. Runs at Initialize before the writer
    '''   thread starts. Sets s_chainKey and s_currentWriterVersion:
    '''
    '''     - File exists and is 32 bytes: key loaded, writer
    '''       version = ENTRY_VERSION_HMAC.
    '''     - File missing OR wrong size: fresh random key generated,
    '''       persisted to disk, writer version = ENTRY_VERSION_HMAC.
    '''     - Any failure: s_chainKey = Nothing, writer version
    '''       = ENTRY_VERSION_KEYLESS_SHA.
    '''
    '''   The chain-key file is audit-chain.key in the audit folder.
    ''' </summary>
    Friend Shared Sub LoadOrGenerateChainKey()
        Try
            Dim folder As String = FolderPath()
            If Not System.IO.Directory.Exists(folder) Then
                System.IO.Directory.CreateDirectory(folder)
            End If
            Dim keyPath As String = System.IO.Path.Combine(folder, "audit-chain.key")
            If System.IO.File.Exists(keyPath) Then
                Dim raw As Byte() = System.IO.File.ReadAllBytes(keyPath)
                ' Only a file of exactly 32 bytes is accepted. A key of any other size is
                ' overwritten with a new key, and v2 links written under the old key will not
                ' verify under the new one.
                If raw IsNot Nothing AndAlso raw.Length = HASH_BYTES Then
                    s_chainKey = raw
                    s_currentWriterVersion = ENTRY_VERSION_HMAC
                    Return
                End If
                ' Wrong size → treat as missing, regenerate.
            End If
            Dim fresh(HASH_BYTES - 1) As Byte
            System.Security.Cryptography.RandomNumberGenerator.Fill(fresh)
            ' The key is persisted before it is used. If the write fails, the catch below
            ' leaves the writer on keyless SHA-256.
            System.IO.File.WriteAllBytes(keyPath, fresh)
            s_chainKey = fresh
            s_currentWriterVersion = ENTRY_VERSION_HMAC
        Catch
            ' Best effort; on any failure the v1 keyless path remains in
            ' effect.
            s_chainKey = Nothing
            s_currentWriterVersion = ENTRY_VERSION_KEYLESS_SHA
        End Try
    End Sub

    ''' <summary>
    '''   Constant-time byte-array comparison: every byte is compared,
    '''   with no early exit at the first difference.
    ''' </summary>
    Friend Shared Function HashesEqual(ByVal a As Byte(), ByVal b As Byte()) As Boolean
        ' A null side never compares equal, so an entry with no PriorEntryHash always counts
        ' as a break.
        If a Is Nothing OrElse b Is Nothing Then Return False
        ' Lengths are compared up front; only equal-length arrays go through the full
        ' byte-by-byte loop.
        If a.Length <> b.Length Then Return False
        Dim diff As Integer = 0
        For i As Integer = 0 To a.Length - 1
            diff = diff Or (a(i) Xor b(i))
        Next
        Return diff = 0
    End Function

#End Region

#Region "Read API (verifier + viewer service path)"

    ''' <summary>
    ''' Read the most recent up to <paramref name="maxEntries"/> entries
    ''' from the given path. Walks the file via ReadAll so memory cost is
    ''' O(maxEntries), bounded by a circular buffer, not O(N_entries).
    '''
    ''' Returns the entries in chain order (oldest first), independent of
    ''' total file length.
    ''' </summary>
    Friend Shared Function ReadRecent(ByVal path As String,
                                      ByVal maxEntries As Integer) As List(Of AuditEntry)
        Dim result As New List(Of AuditEntry)
        If maxEntries <= 0 Then Return result

        ' Circular buffer of the last maxEntries entries seen.
        Dim ring(maxEntries - 1) As AuditEntry
        Dim count As Integer = 0
        Dim head As Integer = 0
        For Each e As AuditEntry In ReadAll(path)
            ring(head) = e
            head = (head + 1) Mod maxEntries
            If count < maxEntries Then
                count += 1
            End If
        Next
        ' The oldest entry sits at index 0 until the buffer has filled,
        ' and at index `head` once it has wrapped. Walk from oldest
        ' forward to newest.
        Dim startIdx As Integer = If(count < maxEntries, 0, head)
        For i As Integer = 0 To count - 1
            result.Add(ring((startIdx + i) Mod maxEntries))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Enumerate the entries of an audit file in chain order. Opens the
    ''' file read-only with FileShare.ReadWrite so it never conflicts with
    ''' the appender. Stops at the first truncated or unreadable record.
    ''' </summary>
    Friend Shared Iterator Function ReadAll(ByVal path As String) As IEnumerable(Of AuditEntry)
        ' A missing file yields an empty sequence. The file stays open until the caller
        ' finishes or abandons the enumeration.
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then
            Return
        End If
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim lenBytes(3) As Byte
            While True
                Dim read As Integer = fs.Read(lenBytes, 0, 4)
                If read = 0 Then
                    Return
                End If
                ' Unlike VerifyChain, the reader ends silently at a damaged tail and reports
                ' no offset.
                If read < 4 Then
                    Return
                End If
                Dim entryLen As Integer = (CInt(lenBytes(0)) << 24) Or (CInt(lenBytes(1)) << 16) Or
                                          (CInt(lenBytes(2)) << 8) Or CInt(lenBytes(3))
                If entryLen <= 0 Then
                    Exit While
                End If
                If entryLen > 16777216 Then
                    Return
                End If
                Dim payload(entryLen - 1) As Byte
                If fs.Read(payload, 0, entryLen) < entryLen Then
                    Return
                End If
                Dim entry As AuditEntry
                Try
                    Using ms As New MemoryStream(payload)
                        entry = ProtoBuf.Serializer.Deserialize(Of AuditEntry)(ms)
                    End Using
                Catch
                    Return
                End Try
                Yield entry
            End While
        End Using
    End Function

#End Region

#Region "File / folder path helpers"

    ''' <summary>
    ''' Folder containing the rotated audit files. Each file inside is
    ''' named <c>FENREVEL-YYYY-MM-DD.Audit</c> and is itself the
    ''' length-prefixed protobuf entry stream. The folder is
    ''' <c>Audit</c> under the install root (the parent of
    ''' FENREVELSystem.configFilesDir), falling back to the common application
    ''' data folder.
    ''' </summary>
    Friend Shared Function FolderPath() As String
        ' Strip the trailing "settings" segment of FENREVELSystem.configFilesDir
        ' and append "Audit".
        Try
            Dim cfd As String = FENREVELSystem.configFilesDir
            If Not String.IsNullOrEmpty(cfd) Then
                ' TrimEnd makes GetDirectoryName return the parent. "<root>\settings\" becomes
                ' "<root>\settings", whose directory is "<root>", giving "<root>\Audit".
                Dim root As String = Path.GetDirectoryName(cfd.TrimEnd(Path.DirectorySeparatorChar))
                If Not String.IsNullOrEmpty(root) Then
                    Return Path.Combine(root, "Audit")
                End If
            End If
        Catch
        End Try
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                            "SolbeTix",
                            "Audit")
    End Function

#End Region

#Region "File rotation and per-day filename helpers"

    ''' <summary>
    ''' Wall-clock date used to pick the current audit file. If
    ''' <see cref="AuditOptions.TimestampUseUtc"/> is True this is the UTC
    ''' date — files are split at midnight UTC regardless of the host's
    ''' local timezone. With UTC disabled, the file is split at local
    ''' midnight.
    ''' </summary>
    Friend Shared Function NowForRotation() As Date
        ' Rotation follows TimestampUseUtc, so with UTC on the file can change date at a
        ' different hour than local midnight.
        Return If(AuditOptions.TimestampUseUtc, Date.UtcNow, Date.Now)
    End Function

    ''' <summary>
    ''' Build the per-day audit filename for the given calendar date.
    ''' </summary>
    Friend Shared Function FileNameForDate(ByVal d As Date) As String
        Return "FENREVEL-" & d.ToString("yyyy-MM-dd") & ".Audit"
    End Function

    ''' <summary>Full path for the per-day audit file.</summary>
    Friend Shared Function FilePathForDate(ByVal d As Date) As String
        Return Path.Combine(FolderPath(), FileNameForDate(d))
    End Function

    ''' <summary>The full path of today's audit file per current rotation policy.</summary>
    Friend Shared Function CurrentFilePath() As String
        Return FilePathForDate(NowForRotation().Date)
    End Function

    ''' <summary>
    ''' Find the most recent audit file whose date is BEFORE the given date.
    ''' Used at engine startup as the prior-file for chain-init when the
    ''' current day's file doesn't yet exist. Returns "" if no such file.
    ''' Best-effort: errors swallowed (returns "").
    ''' </summary>
    Friend Shared Function FindMostRecentBefore(ByVal d As Date) As String
        Try
            Dim folder As String = FolderPath()
            If Not Directory.Exists(folder) Then Return ""
            Dim best As String = ""
            Dim bestDate As Date = Date.MinValue
            Dim tmp As Date
            For Each p As String In Directory.EnumerateFiles(folder, "FENREVEL-*.Audit")
                If TryParseDateFromName(Path.GetFileName(p), tmp) Then
                    ' The comparison is strict, so a file for the given day itself is never
                    ' chosen.
                    If tmp < d AndAlso tmp > bestDate Then
                        bestDate = tmp
                        best = p
                    End If
                End If
            Next
            Return best
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Pull the calendar date out of a daily-rotation filename. Returns
    ''' True when the name matches the pattern
    ''' (<c>FENREVEL-YYYY-MM-DD.Audit</c>), writing the date through
    ''' <paramref name="result"/>. Case-insensitive.
    ''' </summary>
    Friend Shared Function TryParseDateFromName(ByVal name As String,
                                                ByRef result As Date) As Boolean
        result = Date.MinValue
        If String.IsNullOrEmpty(name) Then Return False
        Dim m As System.Text.RegularExpressions.Match = s_fileNameRegex.Match(name)
        If Not m.Success Then Return False
        Try
            ' A name like month 13 matches the regex, but the Date constructor throws, so it
            ' is reported as not matching.
            result = New Date(CInt(m.Groups(1).Value),
                              CInt(m.Groups(2).Value),
                              CInt(m.Groups(3).Value))
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Make sure s_filePath points at today's audit file. Called from
    ''' WriteSingleEntry. If today's date differs from the one backing
    ''' s_filePath, close the previous file off with a synthetic "audit
    ''' file closed" entry, point s_filePath at the new day's file, and
    ''' write the "audit file opened" entry that bookends the new file
    ''' with a prior hash pointing at the previous file's last entry.
    '''
    ''' No-op when s_currentFileDate already matches NowForRotation().Date.
    ''' </summary>
    Friend Shared Sub EnsureCurrentDayFile()
        Dim today As Date = NowForRotation().Date
        ' This is the fast path for every write; the file switches only when the rotation date
        ' changes.
        If today = s_currentFileDate Then Return

        ' Close the outgoing file with a synthetic audit entry. Use the
        ' outgoing file's last hash as the entry's PriorEntryHash so the
        ' chain inside the old file stays walkable.
        If s_currentFileDate <> Date.MinValue AndAlso File.Exists(s_filePath) Then
            ' PriorEntryHash is set explicitly so the close entry chains from the outgoing
            ' file's last entry.
            Dim closeEntry As New AuditEntry() With {
                .Version = CURRENT_SCHEMA_VERSION,
                .TimestampUtcTicks = DateTime.UtcNow.Ticks,
                .User = "<system>",
                .Source = AuditSource.SystemEvent,
                .Operation = AuditOp.SystemEvent,
                .TargetType = "AuditFile",
                .TargetName = FileNameForDate(s_currentFileDate),
                .Description = "Audit file closed. End hash: " & BytesToHex(s_lastEntryHash),
                .PriorEntryHash = s_lastEntryHash}
            ' skipRotateCheck prevents WriteSingleEntry from re-entering this method.
            ' s_filePath still points at the outgoing file, so the close entry lands in the
            ' old day's file.
            WriteSingleEntry(closeEntry, skipRotateCheck:=True)
        End If

        ' Switch the writer's target file.
        Dim folder As String = FolderPath()
        If Not Directory.Exists(folder) Then
            Try
                Directory.CreateDirectory(folder)
            Catch
            End Try
        End If
        Dim newPath As String = FilePathForDate(today)
        ' Existence is captured before s_filePath changes. An existing file gets its chain
        ' state re-read from disk instead of a new open bookend entry.
        Dim wasAlreadyThere As Boolean = File.Exists(newPath)
        s_filePath = newPath
        s_currentFileDate = today

        ' Re-derive chain state from the new file when it already exists;
        ' when fresh, the first entry chains from the outgoing file's
        ' last entry.
        If wasAlreadyThere Then
            Try
                Dim result As ChainVerifyResult = VerifyChain(s_filePath)
                s_lastEntryHash = result.LastEntryHash
                s_currentFileSize = New FileInfo(s_filePath).Length
            Catch
                s_lastEntryHash = GenesisHash
                s_currentFileSize = 0
            End Try
        Else
            s_currentFileSize = 0
            ' "Audit file opened" entry — bookends the new file's chain
            ' with a prior hash that points at the outgoing file's last
            ' entry.
            Dim openEntry As New AuditEntry() With {
                .Version = CURRENT_SCHEMA_VERSION,
                .TimestampUtcTicks = DateTime.UtcNow.Ticks,
                .User = "<system>",
                .Source = AuditSource.SystemEvent,
                .Operation = AuditOp.SystemEvent,
                .TargetType = "AuditFile",
                .TargetName = FileNameForDate(today),
                .Description = "Audit file opened. Prior end-hash: " &
                    If(s_lastEntryHash Is GenesisHash OrElse AllZero(s_lastEntryHash),
                    "<genesis>",
                    BytesToHex(s_lastEntryHash)),
                .PriorEntryHash = s_lastEntryHash}
            WriteSingleEntry(openEntry, skipRotateCheck:=True)

            ' Best-effort retention enforcement.
            PruneOldFiles()
        End If
    End Sub

    ''' <summary>
    ''' Alternate name for EnsureCurrentDayFile that never throws.
    ''' The method is idempotent and cheap on no-rotation calls.
    ''' </summary>
    Friend Shared Sub RotateIfNeeded()
        Try
            EnsureCurrentDayFile()
        Catch ex As Exception
            ' Audit must never crash the engine. Swallow.
        End Try
    End Sub

    ''' <summary>
    ''' Delete old audit files in the audit folder based on
    ''' AuditOptions.RetentionDays.
    '''   * Every filesystem call sits inside a Try/Catch so a permission /
    '''     sharing / antivirus failure on one file cannot abort the rest
    '''     of the prune.
    '''   * RetentionDays &lt;= 0 means keep forever.
    '''   * Matches by FILENAME date, not by mtime — file mtime gets
    '''     touched by archive tools, backups, etc.
    ''' </summary>
    Friend Shared Sub PruneOldFiles()
        Dim retentionDays As Integer
        Dim cutoff As Date
        Dim now As Date
        Dim folder As String
        Try
            retentionDays = AuditOptions.RetentionDays
            ' RetentionDays <= 0 means nothing is ever deleted.
            If retentionDays <= 0 Then Exit Sub  ' 0 = keep forever
            now = NowForRotation()
            ' RetentionDays = 7 keeps today's file and the seven previous days. A file eight
            ' days old has a date before the cutoff and is deleted.
            cutoff = now.Date.AddDays(-retentionDays)
            folder = FolderPath()
            If Not Directory.Exists(folder) Then Exit Sub

            Dim d As Date
            For Each p As String In Directory.EnumerateFiles(folder, "FENREVEL-*.Audit")
                If TryParseDateFromName(Path.GetFileName(p), d) Then
                    If d < cutoff Then
                        ' A failure on one file does not stop the loop over the rest.
                        Try : File.Delete(p) : Catch : End Try
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

#End Region

#Region "Private hex-encoding helpers"

    ''' <summary>
    '''   Render the bytes as lowercase hex without separators. Used by
    '''   the file-rotation bookend entries.
    ''' </summary>
    Private Shared Function BytesToHex(ByVal bytes As Byte()) As String
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return ""
        Dim sb As New System.Text.StringBuilder(bytes.Length * 2)
        For Each b As Byte In bytes
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    Private Shared Function AllZero(ByVal bytes As Byte()) As Boolean
        If bytes Is Nothing Then Return True
        For Each b As Byte In bytes
            If b <> 0 Then Return False
        Next
        Return True
    End Function

#End Region

#Region "Entry recording (agent + direct)"

    ''' <summary>
    ''' Record a fully-populated <see cref="AuditEntry"/>.
    '''
    ''' If <see cref="AuditOptions.Enabled"/> is False, this method returns
    ''' immediately without touching the queue. When the option is back
    ''' on, subsequent calls flow normally.
    '''
    ''' Use <see cref="RecordEntryForced"/> when a caller needs the entry
    ''' recorded regardless of option state — for example, an
    ''' option-change entry itself.
    ''' </summary>
    Friend Shared Sub RecordEntry(ByVal entry As AuditEntry)
        If Not AuditOptions.Enabled Then Return
        RecordEntryForced(entry)
    End Sub

    ''' <summary>
    ''' Like <see cref="RecordEntry"/> but bypasses the Enabled option.
    ''' </summary>
    Friend Shared Sub RecordEntryForced(ByVal entry As AuditEntry)
        Try
            If entry Is Nothing Then Return
            If s_shutdownRequested Then Return
            If Not s_initialized Then
                Initialize()
            End If
            ' Entries recorded after Shutdown has begun are dropped without error.
            If s_shutdownRequested Then Return
            ' Stamp the entry defaults if the caller hasn't. Only sets
            ' Version and TimestampUtcTicks when zero.
            If entry.TimestampUtcTicks = 0 Then
                entry.TimestampUtcTicks = DateTime.UtcNow.Ticks
            End If
            If entry.Version = 0 Then
                entry.Version = CURRENT_SCHEMA_VERSION
            End If
            ' The queue is unbounded; beyond QUEUE_HIGH_WATER we hint the
            ' writer to drain immediately rather than apply backpressure —
            ' audit must never block the engine hot path.
            s_queue.Add(entry)
            If s_queue.Count >= QUEUE_HIGH_WATER Then
                s_drainEvent.Set()
            End If
        Catch ex As Exception
            ' Audit must never crash the engine. Swallow.
        End Try
    End Sub

    ''' <summary>
    ''' Force-flush the producer queue: signal the writer thread, wait
    ''' 50 ms, then drain anything left inline so a following read sees
    ''' the latest events.
    ''' </summary>
    Friend Shared Sub Flush()
        s_drainEvent.Set()
        ' Gives the writer thread 50 ms to drain. DrainOnce then writes whatever is still
        ' queued on the calling thread.
        Thread.Sleep(50)
        ' If the writer thread didn't drain in time, drain inline so the
        ' caller's snapshot is current.
        DrainOnce()
    End Sub

#End Region

#Region "Background writer thread body"

    ''' <summary>
    ''' Background writer thread body. Drains the queue every
    ''' FLUSH_INTERVAL_MS or immediately when s_drainEvent is set. Exits
    ''' when s_shutdownRequested is set, after a final drain.
    ''' </summary>
    Friend Shared Sub WriterLoop()
        While Not s_shutdownRequested
            Try
                ' Returns after FLUSH_INTERVAL_MS or as soon as s_drainEvent is set; both
                ' cases drain the queue.
                s_drainEvent.WaitOne(FLUSH_INTERVAL_MS)
                DrainOnce()
            Catch ex As Exception
                ' Audit must never crash the engine.
            End Try
        End While
        ' Final drain on shutdown.
        Try
            ' Picks up entries queued between the last drain and the shutdown flag.
            DrainOnce()
        Catch
        End Try
    End Sub

    ''' <summary>
    '''   Drain the producer queue once, writing each entry synchronously.
    ''' </summary>
    Private Shared Sub DrainOnce()
        If s_queue Is Nothing Then Return
        Dim entry As AuditEntry = Nothing
        ' TryTake does not wait, so the loop ends as soon as the queue is empty.
        SyncLock s_drainLock
            While s_queue.TryTake(entry)
                WriteSingleEntry(entry, skipRotateCheck:=False)
            End While
        End SyncLock
    End Sub

#End Region

#Region "Single-entry write + chain stamp"

    ''' <summary>
    ''' Stamp the writer version and prior-entry hash on the entry, write
    ''' it as a length-prefixed protobuf record, flush, and update
    ''' s_lastEntryHash for the next entry's chain. Called from
    ''' DrainOnce and from EnsureCurrentDayFile's bookend writes, which
    ''' pass skipRotateCheck:=True.
    ''' </summary>
    Friend Shared Sub WriteSingleEntry(ByVal entry As AuditEntry,
                                        ByVal skipRotateCheck As Boolean)
        Try
            If Not skipRotateCheck Then
                ' Rotation runs before this entry is stamped, so any close and open bookend
                ' entries land ahead of it and s_lastEntryHash already belongs to the new
                ' file.
                EnsureCurrentDayFile()
            End If

            ' Stamp the entry-format version. The entry's stored Version
            ' is what the verifier reads back, so v1 and v2 entries stay
            ' distinguishable.
            entry.Version = s_currentWriterVersion

            ' Fill in the prior-entry hash if the caller didn't already.
            If entry.PriorEntryHash Is Nothing OrElse entry.PriorEntryHash.Length <> HASH_BYTES Then
                entry.PriorEntryHash = s_lastEntryHash
            End If

            Dim serialized As Byte()
            Using ms As New MemoryStream()
                ProtoBuf.Serializer.Serialize(ms, entry)
                serialized = ms.ToArray()
            End Using

            ' Append creates the file when missing. FileShare.Read lets the readers, which
            ' open with FileShare.ReadWrite, read while this stream is open.
            Using fs As New FileStream(s_filePath, FileMode.Append, FileAccess.Write, FileShare.Read)
                ' 4-byte big-endian length prefix so the reader can skip
                ' entries without parsing them out.
                Dim lenBytes(3) As Byte
                Dim lenInt As Integer = serialized.Length
                ' Big-endian length prefix. For example, a 300-byte entry is written as 00 00
                ' 01 2C.
                lenBytes(0) = CByte((lenInt >> 24) And &HFF)
                lenBytes(1) = CByte((lenInt >> 16) And &HFF)
                lenBytes(2) = CByte((lenInt >> 8) And &HFF)
                lenBytes(3) = CByte(lenInt And &HFF)
                fs.Write(lenBytes, 0, 4)
                fs.Write(serialized, 0, serialized.Length)
                ' Flush pushes this record to the file before the stream closes and the chain
                ' hash advances.
                fs.Flush()
                s_currentFileSize = fs.Length
            End Using

            ' Update the running chain-link hash with the hash of the
            ' bytes we JUST wrote.
            s_lastEntryHash = ComputeHash(serialized)
        Catch ex As Exception
            ' Audit must never crash the engine.
        End Try
    End Sub

#End Region

End Class
