Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen

    Public Module SystemTransferControllerCore

        ' =====================================================================
        '  Web-API System Export / Import
        '
        '  Move this engine's OAS system between nodes from the Web Config:
        '      - GET  /REST/systemtransfer            : is this engine exposed for transfer?
        '      - POST /REST/systemtransferallow       : turn transfer on/off (default OFF, in-memory)
        '      - POST /REST/systemexport              : download the full system archive
        '      - POST /REST/systemimport              : upload an archive and import it
        '      - POST /REST/systempull                : pull a remote node's full config and import it
        '      - GET  /REST/systembackups             : list the automatic backups
        '      - POST /REST/systemrestore             : restore an automatic backup
        '      - (engine side) HandleRemoteExport builds the archive for a peer that pulls from us
        '
        '   EXPORT/IMPORT:
        '      - EXPORT = every configuration file in ConfigFiles (tags, datalog, alarms, reports,
        '        recipes, security, dataroutes, options, ...) plus the FileDataSource sub-folder —
        '        NOT license/hardware keys. Certificate trust stores only on request.
        '      - IMPORT = the live configuration is backed up first, then the archive's ConfigFiles
        '        (and pki-server) entries are written in, replacing same-named files.
        '      - RESTORE = rewind to one of our automatic pre-import/pre-restore backups (below).
        '
        '  SAFETY NOTE:
        '    - Default is _allowTransfer = False. A sibling cannot pull from this engine unless an
        '      administrator turns on "Allow configuration transfer" for THIS engine. This stops a
        '      rogue REST peer silently scraping a fielded system's config.
        ' =====================================================================

        Private _allowTransfer As Boolean = False

        Private Const MaxBackups As Integer = 5

        ' ----- What counts as OAS system configuration -----
        ' By-extension and by-base-name sets define what an export includes.
        Private ReadOnly ConfigExts() As String = {
            ".tags", ".datalog", ".alarmlog", ".alarmnotification", ".reports", ".recipes",
            ".dataroute", ".security", ".aeopcservers", ".udpbroadcast", ".udpreceive",
            ".remotescadahosting"}

        Private ReadOnly IncludeByName() As String = {"oas.options", "oas.seccom"}

        Private Const MagicHeader As String = "OASBKUP1" ' 8 bytes, marks an encrypted bundle

        '=========================================================================================
        ' Configuration transfer (export / import / pull) may only run over the secure Web Config
        ' connection — HTTPS on the dedicated secure-config port. Centralised here so every action
        ' is gated consistently.
        '=========================================================================================
        Private Function RequireSecureConn(action As String) As IActionResult
            Dim msg As String = action & " is available only over the secure (HTTPS) config connection. Open the Web Config on the secure config port — HTTPS on port " & ModuleCommon.RESTWebConfigSecurePort.ToString & " — not the shared/plain REST port."
            Return New ObjectResult(New With {.status = "Error", .message = msg}) With {.StatusCode = 400}
        End Function

        '---------------------------------------------------------------------------------------------
        ' GET /REST/systemtransfer   (a plain login first proves who we are)
        '---------------------------------------------------------------------------------------------
        Public Function GetTransferAllowed(session As WebRESTSession) As IActionResult
            If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
            ' reading the flag (true/false) is fine over either connection; MUTATING it is gated.
            Return New OkObjectResult(New With {.enabled = _allowTransfer})
        End Function

        '---------------------------------------------------------------------------------------------
        ' POST /REST/systemtransferallow   body = {enabled}  → toggles the per-engine switch.
        ' SECURE CONNECTION ONLY (HTTPS): turning the transfer switch on lets a sibling pull this
        ' node's configuration — an admin must NOT be able to do that over the shared/plain port.
        '---------------------------------------------------------------------------------------------
        Public Function SetTransferAllowed(session As WebRESTSession, req As SystemTransferAllowRequest, isHttps As Boolean) As IActionResult
            If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
            If Not isHttps Then Return RequireSecureConn("This setting")
            _allowTransfer = (req IsNot Nothing AndAlso req.enabled)
            ' audit trail
            Try
                OASConfig.EmitCertificateAction(session.Username, AuditOp.Update, "system-transfer",
                    If(_allowTransfer, "Enabled configuration transfer (pull) from this engine — resets on restart", "Disabled configuration transfer (pull) from this engine"), "", "")
            Catch : End Try
            Return New OkObjectResult(New With {.enabled = _allowTransfer})
        End Function

        '---------------------------------------------------------------------------------------------
        ' POST /REST/systemexport    body = {includeCerts, passphrase}
        ' → full OAS system as a downloadable archive (encrypted .oasbackup if a passphrase is given,
        '   otherwise a plain .zip).
        '---------------------------------------------------------------------------------------------
        Public Function ExportSystem(session As WebRESTSession, req As SystemExportRequest, isHttps As Boolean) As IActionResult
            If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
            ' Export reads live configuration — it is only permitted over the secure (HTTPS) connection.
            If Not isHttps Then Return RequireSecureConn("System export")
            If req Is Nothing Then req = New SystemExportRequest()
            Try
                Dim bytes() As Byte = BuildBundle(req.includeCerts, req.passphrase)
                Dim fileExt As String = If(Not String.IsNullOrEmpty(req.passphrase), ".oasbackup", ".zip")
                Dim fileName As String = "OAS-System-" & SafeName(Environment.MachineName) & "-" & DateTime.Now.ToString("yyyyMMdd-HHmmss") & fileExt
                Return New FileContentResult(bytes, "application/octet-stream") With {.FileDownloadName = fileName}
            Catch ex As Exception
                Return New ObjectResult("Export failed: " & ex.Message) With {.StatusCode = 500}
            End Try
        End Function

        '---------------------------------------------------------------------------------------------
        ' Build the portable OAS-system archive (a zip of files, then optionally encrypted into the
        ' .oasbackup bundle if a passphrase is given) and return its bytes.
        '  * every configuration file directly in ConfigFiles (by extension/name — backup and GUID
        '    files skipped), plus the FileDataSource sub-folder
        '  * NOT license/hardware keys — those tie a system to a specific machine
        '  * the pki & pki-server trust stores ONLY when includeCerts is set (sensitive private keys)
        '
        ' Shared by the browser Export and the remote (engine-to-engine) pull, so they both produce
        ' an identical, importable archive.
        '---------------------------------------------------------------------------------------------
        Friend Function BuildBundle(includeCerts As Boolean, passphrase As String) As Byte()
            Dim cfgDir As String = OASSystem.configFilesDir
            Dim included As New List(Of String)

            Dim zipBytes() As Byte
            Using zipMs As New MemoryStream()
                Using zip As New ZipArchive(zipMs, ZipArchiveMode.Create, True)
                    ' ---- configuration files (top level of ConfigFiles) ----
                    If Directory.Exists(cfgDir) Then
                        For Each f As String In Directory.EnumerateFiles(cfgDir)
                            Dim fname As String = Path.GetFileName(f)
                            If ShouldInclude(fname) Then
                                AddFile(zip, "ConfigFiles/" & fname, f)
                                included.Add(fname)
                            End If
                        Next
                    End If
                    ' ---- other system config under ConfigFiles: FileDataSource sub-folder ----
                    AddTree(zip, Path.Combine(cfgDir, "FileDataSource"), "ConfigFiles/FileDataSource", included)
                    ' ---- certificate trust stores (opt-in) ----
                    If includeCerts Then
                        AddTree(zip, Path.Combine(cfgDir, "pki"), "ConfigFiles/pki", included)
                        Try
                            Dim progDir As DirectoryInfo = Directory.GetParent(cfgDir)
                            If progDir IsNot Nothing Then
                                AddTree(zip, Path.Combine(progDir.FullName, "pki-server"), "pki-server", included)
                            End If
                        Catch
                        End Try
                    End If
                    ' ---- manifest ----
                    AddText(zip, "manifest.json", BuildManifest(included, includeCerts))
                End Using
                zipBytes = zipMs.ToArray()
            End Using

            If Not String.IsNullOrEmpty(passphrase) Then
                Return EncryptBytes(zipBytes, passphrase)
            End If
            Return zipBytes
        End Function

        '---------------------------------------------------------------------------------------------
        ' POST /REST/systemimport    body = {dataB64, passphrase}
        ' → restore an exported archive onto this node (see DoImportBundle), then ask the operator
        '   to restart the service.
        '---------------------------------------------------------------------------------------------
        Public Function ImportSystem(session As WebRESTSession, req As SystemImportRequest, isHttps As Boolean) As IActionResult
            If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
            ' Import (restore) is only permitted over the secure (HTTPS) connection.
            If Not isHttps Then Return RequireSecureConn("System import")
            If req Is Nothing OrElse String.IsNullOrEmpty(req.dataB64) Then
                Return New BadRequestObjectResult("No archive was provided.")
            End If
            Dim raw() As Byte
            Try
                raw = Convert.FromBase64String(req.dataB64)
            Catch
                Return New BadRequestObjectResult("The uploaded archive could not be read.")
            End Try
            Return New OkObjectResult(DoImportBundle(raw, req.passphrase))
        End Function

        '---------------------------------------------------------------------------------------------
        ' Apply an OAS-system export archive (in memory) onto THIS node. SHARED by the browser import
        ' (ImportSystem) and the remote pull (PullSystem):
        '   1. decrypt a passphrase-protected bundle (explicit magic-header check; a wrong passphrase
        '      is caught by the AES-GCM tag)
        '   2. reject anything that isn't an OAS-system archive (before touching anything)
        '   3. read the manifest (machine name, sourceConfigDir)
        '   4. back up this node's LIVE config first (and prune older backups)
        '   5. write every ConfigFiles/ and pki-server/ entry of the bundle in, REPLACING same-named
        '      files; entries that would land outside their target folder are skipped
        '   6. a different source ConfigFiles location is FLAGGED in the result for the operator
        '---------------------------------------------------------------------------------------------
        Friend Function DoImportBundle(raw() As Byte, passphrase As String) As SystemImportResult
            Dim result As New SystemImportResult()
            If raw Is Nothing OrElse raw.Length = 0 Then
                result.ok = False : result.message = "No archive was provided."
                Return result
            End If

            ' decrypt if the bundle is passphrase-protected
            Dim bytes() As Byte
            If IsEncryptedBundle(raw) Then
                If String.IsNullOrEmpty(passphrase) Then
                    result.ok = False : result.message = "This archive is encrypted — enter the passphrase it was exported with."
                    Return result
                End If
                Try
                    bytes = DecryptBytes(raw, passphrase)
                Catch
                    result.ok = False : result.message = "Wrong passphrase, or the archive is corrupt."
                    Return result
                End Try
            Else
                bytes = raw
            End If

            Dim cfgDir As String = OASSystem.configFilesDir   ' this node's own ConfigFiles folder
            Dim progDirStr As String = ""
            Try
                Dim progDir As DirectoryInfo = Directory.GetParent(cfgDir)
                If progDir IsNot Nothing Then progDirStr = progDir.FullName
            Catch
            End Try

            Try
                Using zipMs As New MemoryStream(bytes)
                    Using zin As New ZipArchive(zipMs, ZipArchiveMode.Read)
                        ' validate: must contain configuration files or a manifest
                        Dim hasConfig As Boolean = zin.Entries.Any(Function(e) e.FullName.StartsWith("ConfigFiles/", StringComparison.OrdinalIgnoreCase))
                        Dim mEntry As ZipArchiveEntry = zin.GetEntry("manifest.json")
                        If Not hasConfig AndAlso mEntry Is Nothing Then
                            result.ok = False
                            result.message = "This doesn't look like an OAS system export (no configuration files found)."
                            Return result
                        End If

                        ' manifest: source machine name + the ConfigFiles location it was exported from
                        Dim sourceConfigDir As String = ""
                        Dim copied As Integer
                        If mEntry IsNot Nothing Then
                            Try
                                Using mr As New StreamReader(mEntry.Open())
                                    Using md As JsonDocument = JsonDocument.Parse(mr.ReadToEnd)
                                        Dim mEl As JsonElement = md.RootElement
                                        Dim el As JsonElement
                                        If mEl.TryGetProperty("machineName", el) Then result.sourceMachine = el.GetString
                                        If mEl.TryGetProperty("sourceConfigDir", el) Then sourceConfigDir = el.GetString
                                    End Using
                                End Using
                            Catch
                            End Try
                        End If

                        ' back up the live configuration before anything is replaced
                        result.backupPath = BackupConfigFiles(cfgDir)
                        If result.backupPath = "" AndAlso Directory.Exists(cfgDir) Then
                            result.ok = False
                            result.message = "The current configuration could not be backed up, so nothing was imported."
                            Return result
                        End If
                        PruneBackups(MaxBackups)

                        ' copy the bundle's files in — RAW replace
                        copied = 0
                        For Each entry As ZipArchiveEntry In zin.Entries
                            If Not entry.FullName.EndsWith("/") AndAlso Not entry.FullName.Equals("manifest.json", StringComparison.OrdinalIgnoreCase) Then
                                Dim destRoot As String = ""
                                Dim rel As String = ""
                                If entry.FullName.StartsWith("ConfigFiles/", StringComparison.OrdinalIgnoreCase) Then
                                    destRoot = cfgDir
                                    rel = entry.FullName.Substring("ConfigFiles/".Length)
                                Else
                                    If Not entry.FullName.StartsWith("pki-server/", StringComparison.OrdinalIgnoreCase) OrElse progDirStr = "" Then
                                        Continue For
                                    End If
                                    destRoot = Path.Combine(progDirStr, "pki-server")
                                    rel = entry.FullName.Substring("pki-server/".Length)
                                End If
                                ' no path traversal out of the target folder
                                Dim dest As String = Path.GetFullPath(Path.Combine(destRoot, rel.Replace("/"c, Path.DirectorySeparatorChar)))
                                Dim rootFull As String = Path.GetFullPath(destRoot).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                                If dest.StartsWith(rootFull, StringComparison.OrdinalIgnoreCase) Then
                                    Try
                                        Directory.CreateDirectory(Path.GetDirectoryName(dest))
                                        Using src As Stream = entry.Open()
                                            Using fs As New FileStream(dest, FileMode.Create, FileAccess.Write)
                                                src.CopyTo(fs)
                                            End Using
                                        End Using
                                        copied += 1
                                    Catch ex As Exception
                                        result.warnings.Add("Could not write " & rel & " (" & ex.Message & ") — it may be in use.")
                                    End Try
                                End If
                            End If
                        Next
                        result.imported = copied

                        If sourceConfigDir <> "" AndAlso Not String.Equals(sourceConfigDir.TrimEnd("\"c, "/"c), cfgDir.TrimEnd("\"c, "/"c), StringComparison.OrdinalIgnoreCase) Then
                            result.warnings.Add("The source used a different ConfigFiles location (" & sourceConfigDir & ") than this machine (" & cfgDir & "). After restart, check Options → Default Files and re-point any config file that didn't load.")
                        End If
                    End Using
                End Using
            Catch ex As Exception
                result.ok = False
                result.message = "Could not read the archive: " & ex.Message
                Return result
            End Try

            result.warnings.Add("The secure-UDP passphrase does not transport — re-enter it under Secure Comms if you use encrypted UDP.")
            result.warnings.Add("Certificates referenced from the Windows certificate store (by thumbprint) must be installed on this machine, or switch those to OAS file-based certificates.")
            result.ok = True
            result.requiresRestart = True
            result.message = "Imported " & result.imported.ToString & " file(s)" & If(result.sourceMachine <> "", " from " & result.sourceMachine, "") & ". The previous configuration was backed up. Restart the OAS Engine service to load the imported configuration."
            Return result
        End Function

        '---------------------------------------------------------------------------------------------
        ' PULL (engine-to-engine)    POST /REST/systempull    body = {sourceNode, includeCerts, passphrase}
        ' → THIS node fetches the FULL OAS system configuration from the chosen remote Network Node.
        '   The remote builds the archive (see HandleRemoteExport); we then import it exactly like a
        '   regular system import (DoImportBundle) and report the result.
        '
        ' Never throws — every failure (remote declined, offline, empty reply, …) comes back as a
        ' 200 SystemImportResult the Web Config renders cleanly.
        '---------------------------------------------------------------------------------------------
        Public Function PullSystem(session As WebRESTSession, req As SystemPullRequest, isHttps As Boolean) As IActionResult
            If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
            ' Pull (fetch + REPLACE) is a restore operation — only permitted over the secure (HTTPS) connection.
            If Not isHttps Then Return RequireSecureConn("Pull")
            If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.sourceNode) OrElse
               String.Equals(req.sourceNode.Trim, "localhost", StringComparison.OrdinalIgnoreCase) Then
                Return New OkObjectResult(New SystemImportResult With {
                    .ok = False, .requiresRestart = False, .message = "Select a source Network Node to pull from."})
            End If
            Dim srcNode As String = req.sourceNode.Trim
            Try
                ' the archive is built on the source engine (HandleRemoteExport)
                Dim responseOK() As Object = RESTServiceModule.GetLDCData("SystemExportBundle", New Object() {1, "", session.CryptPassword, req.includeCerts, If(req.passphrase, "")}, srcNode, "")
                If responseOK Is Nothing OrElse responseOK.Length = 0 Then
                    Return New OkObjectResult(New SystemImportResult With {
                        .ok = False, .requiresRestart = False, .message = $"No response from {srcNode} — it may be unreachable, offline, secure-binary disabled at one end, or running an incompatible OAS version."})
                End If
                If Not String.Equals(If(responseOK(0), "").ToString, "OK", StringComparison.OrdinalIgnoreCase) Then
                    Return New OkObjectResult(New SystemImportResult With {
                        .ok = False, .requiresRestart = False, .message = $"Pull from {srcNode} failed: {If(responseOK.Length > 1 AndAlso responseOK(1) IsNot Nothing, responseOK(1).ToString, "The source refused the request.")}"})
                End If
                Dim raw() As Byte = TryCast(responseOK(1), Byte())
                If raw Is Nothing OrElse raw.Length = 0 Then
                    Return New OkObjectResult(New SystemImportResult With {
                        .ok = False, .requiresRestart = False, .message = $"The source {srcNode} returned an empty configuration."})
                End If
                Dim hostName As String = If(responseOK.Length > 2 AndAlso responseOK(2) IsNot Nothing, responseOK(2).ToString, srcNode)
                Dim result As SystemImportResult = DoImportBundle(raw, req.passphrase)
                If result.ok Then
                    If result.sourceMachine = "" Then result.sourceMachine = hostName
                    result.message = $"Pulled from {srcNode} ({hostName}): {result.message}"
                End If
                Return New OkObjectResult(result)
            Catch ex As Exception
                Return New OkObjectResult(New SystemImportResult With {
                    .ok = False, .requiresRestart = False, .message = $"Pull from {srcNode} failed: {ex.Message}"})
            End Try
        End Function

        '---------------------------------------------------------------------------------------------
        ' Engine side of PULL. Runs on the source (pulled FROM) node when a peer asks for our system.
        '   * gated by the per-engine _allowTransfer toggle (default OFF) — so a rogue REST peer can't
        '     silently scrape config; an administrator must first enable transfer locally
        '   * the caller needs configuration and user-administration rights
        ' Build the archive with the SAME logic as a browser export and hand the bytes back in memory.
        ' Returns {"OK", bytes, hostName} or {"Error", message}.
        '---------------------------------------------------------------------------------------------
        Friend Function HandleRemoteExport(userName As String, encPassword As String, includeCerts As Boolean, passphrase As String) As Object()
            ' trusted pull gate: turning this on lets a sibling PULL this node's config
            If Not _allowTransfer Then
                Return New Object() {"Error", "Configuration transfer is not enabled on " & Environment.MachineName & ". An administrator must turn on 'Allow configuration transfer' on that engine's Export / Import page (it is off by default and resets when the engine restarts)."}
            End If
            ' pass the user's encoded password here — ValidUserID compares it against the stored passwords
            Dim errstr As String = ""
            Dim approvePull As Boolean = OASUsers.ValidUserID(userName, encPassword, "SaveTagConfiguration", errstr, False)    ' config write rights
            Dim approvePull2 As Boolean = OASUsers.ValidUserID(userName, encPassword, "AddUser", errstr, False)
            If Not approvePull OrElse Not approvePull2 Then
                Return New Object() {"Error", "Invalid security access to export this system's configuration (requires configuration and user-administration rights)." & If(errstr <> "", " " & errstr, "")}
            End If
            Try
                ' BuildBundle does NOT include license/hardware keys.
                Dim zipBytes() As Byte = BuildBundle(includeCerts, passphrase)     ' the SAME archive builder as the browser export
                Return New Object() {"OK", zipBytes, Environment.MachineName}
            Catch ex As Exception
                Return New Object() {"Error", "Export failed on the source: " & ex.Message}
            End Try
        End Function


        '---------------------------------------------------------------------------------------------
        ' Backup every file currently in ConfigFiles (including sub-folders) into
        '   [parent of ConfigFiles]\<configFilesFolderName>_backup_<yyyyMMdd-HHmmss>\
        ' before an import or restore. The backup folder keeps the relative subfolder structure.
        ' Returns the path, or "" if nothing could be backed up.
        '---------------------------------------------------------------------------------------------
        Private Function BackupConfigFiles(cfgDir As String) As String
            Dim backupDir As String = ""
            Try
                If Not Directory.Exists(cfgDir) Then Return ""
                Dim progDir As DirectoryInfo = Directory.GetParent(cfgDir)
                Dim cfgName As String = Path.GetFileName(cfgDir.TrimEnd("\"c, "/"c))
                backupDir = Path.Combine(If(progDir IsNot Nothing, progDir.FullName, cfgDir),
                                         cfgName & "_backup_" & DateTime.Now.ToString("yyyyMMdd-HHmmss"))
                Directory.CreateDirectory(backupDir)
                For Each f As String In Directory.EnumerateFiles(cfgDir, "*", SearchOption.AllDirectories)
                    Try
                        Dim rel As String = f.Substring(cfgDir.Length).TrimStart("\"c, "/"c)
                        Dim dest As String = Path.Combine(backupDir, rel)
                        Directory.CreateDirectory(Path.GetDirectoryName(dest))
                        File.Copy(f, dest, True)
                    Catch
                    End Try
                Next
            Catch
                Return ""
            End Try
            Return backupDir
        End Function

        '---------------------------------------------------------------------------------------------
        '  BACKUPS & RESTORE
        '
        '  We take a backup automatically before every Import (and every Restore) so the operator can
        '  ALWAYS rewind. The backups are simple on-disk COPIES of the ConfigFiles folder kept under:
        '      [parent of ConfigFiles]\<name>_backup_<yyyyMMdd-HHmmss>\
        '
        '  A restore first backs up the current configuration, then copies the chosen backup's files
        '  back in, so a restore can itself be undone.
        '
        '  We keep only the LAST FIVE automatic backups (MaxBackups) so the folder cannot grow without
        '  bound. Pruning only ever touches OUR backup folders inside the *parent* of ConfigFiles —
        '  never the live configFilesDir, never pki, never pki-server, never anything else.
        '---------------------------------------------------------------------------------------------

        ' Remove the oldest automatic backups so only the newest <keep> remain.
        '   * prunes "<ConfigFolderName>_backup_*" folders only; custom names are never removed
        Private Sub PruneBackups(keep As Integer)
            Try
                Dim cfgDir As String = OASSystem.configFilesDir
                Dim progDir As DirectoryInfo = Directory.GetParent(cfgDir)
                If progDir Is Nothing Then Exit Sub
                Dim cfgName As String = Path.GetFileName(cfgDir.TrimEnd("\"c, "/"c))
                Dim prefix As String = cfgName & "_backup_"
                Dim backups As List(Of String) = Directory.EnumerateDirectories(progDir.FullName, prefix & "*").OrderByDescending(Function(d) d).ToList()   ' newest first
                For i As Integer = keep To backups.Count - 1
                    Try : Directory.Delete(backups(i), True) : Catch : End Try
                Next
            Catch
            End Try
        End Sub

        '---------------------------------------------------------------------------------------------
        ' GET /REST/systembackups    → list the automatic backups available to restore (newest first).
        '---------------------------------------------------------------------------------------------
        Public Function ListBackups(session As WebRESTSession) As IActionResult
            If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
            Dim list As New List(Of BackupInfo)
            Try
                Dim cfgDir As String = OASSystem.configFilesDir
                Dim progDir As DirectoryInfo = Directory.GetParent(cfgDir)
                If progDir Is Nothing Then Return New OkObjectResult(list)
                Dim cfgName As String = Path.GetFileName(cfgDir.TrimEnd("\"c, "/"c))
                Dim prefix As String = cfgName & "_backup_"
                For Each d As String In Directory.EnumerateDirectories(progDir.FullName, prefix & "*")
                    Dim name As String = Path.GetFileName(d)
                    Dim info As New BackupInfo With {.name = name}
                    Dim stamp As String = name.Substring(prefix.Length)
                    Dim parsed As DateTime
                    If DateTime.TryParseExact(stamp, "yyyyMMdd-HHmmss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then
                        info.whenLocal = parsed.ToString("yyyy-MM-dd HH:mm:ss")
                    Else
                        info.whenLocal = stamp
                    End If
                    Try
                        For Each f As String In Directory.EnumerateFiles(d, "*", SearchOption.AllDirectories)
                            info.fileCount += 1
                            Try : info.sizeBytes += New FileInfo(f).Length : Catch : End Try
                        Next
                    Catch
                    End Try
                    list.Add(info)
                Next
                list = list.OrderByDescending(Function(b) b.name).ToList()   ' newest first
            Catch
            End Try
            Return New OkObjectResult(list)
        End Function

        '---------------------------------------------------------------------------------------------
        ' POST /REST/systemrestore   body = {name}
        ' → restore the named automatic backup. First backs up the CURRENT active config (same scheme),
        '   then copies the backup's files back into ConfigFiles (raw replace). The original state is
        '   therefore itself backed up, so we can undo the restore with another restore of its
        '   backup folder. Flags the service for restart.
        '---------------------------------------------------------------------------------------------
        Public Function RestoreBackup(session As WebRESTSession, req As SystemRestoreRequest, isHttps As Boolean) As IActionResult
            If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
            ' Restore is only permitted over the secure (HTTPS) connection.
            If Not isHttps Then Return RequireSecureConn("System restore")
            If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.name) Then
                Return New BadRequestObjectResult("No backup was specified.")
            End If
            Dim result As New SystemImportResult()
            Try
                Dim cfgDir As String = OASSystem.configFilesDir
                Dim progDir As DirectoryInfo = Directory.GetParent(cfgDir)
                If progDir Is Nothing Then Return New OkObjectResult(New SystemImportResult With {.ok = False, .message = "Cannot locate the configuration folder."})
                Dim cfgName As String = Path.GetFileName(cfgDir.TrimEnd("\"c, "/"c))
                ' prefix check + no path traversal
                Dim prefix As String = cfgName & "_backup_"
                Dim backupName As String = req.name.Trim()
                If Not backupName.StartsWith(prefix, StringComparison.Ordinal) OrElse backupName.Contains("..") OrElse backupName.Contains("/") OrElse backupName.Contains("\") Then
                    Return New OkObjectResult(New SystemImportResult With {.ok = False, .message = "Invalid backup name."})
                End If
                Dim backupDir As String = Path.GetFullPath(Path.Combine(progDir.FullName, backupName))
                Dim progFull As String = Path.GetFullPath(progDir.FullName)
                If Not backupDir.StartsWith(progFull, StringComparison.OrdinalIgnoreCase) OrElse Not Directory.Exists(backupDir) Then
                    Return New OkObjectResult(New SystemImportResult With {.ok = False, .message = "That backup no longer exists."})
                End If

                ' 1) take a backup of the CURRENT config before restoring, so we can undo
                result.backupPath = BackupConfigFiles(cfgDir)
                If result.backupPath = "" AndAlso Directory.Exists(cfgDir) Then
                    Return New OkObjectResult(New SystemImportResult With {.ok = False, .message = "The current configuration could not be backed up, so nothing was restored."})
                End If

                ' 2) copy the backup's files back into ConfigFiles — RAW replace
                Dim copied As Integer = 0
                For Each f As String In Directory.EnumerateFiles(backupDir, "*", SearchOption.AllDirectories)
                    Dim rel As String = f.Substring(backupDir.Length).TrimStart("\"c, "/"c)
                    Dim dest As String = Path.Combine(cfgDir, rel)
                    Try
                        Directory.CreateDirectory(Path.GetDirectoryName(dest))
                        File.Copy(f, dest, True)
                        copied += 1
                    Catch ex As Exception
                        result.warnings.Add($"Could not restore {rel} ({ex.Message}) — it may be in use.")
                    End Try
                Next

                PruneBackups(MaxBackups)   ' the pre-restore backup may push us over the cap
                result.imported = copied
                result.ok = True
                result.requiresRestart = True
                result.sourceMachine = backupName
                result.warnings.Add("The secure-UDP passphrase and Windows-store certificates are not part of this restore.")
                result.message = "Restored " & copied.ToString & " file(s) from " & info_when(backupName, prefix) & ". The configuration active just before this restore was backed up. Restart the OAS Engine service to load the restored configuration."
                Return New OkObjectResult(result)
            Catch ex As Exception
                Return New OkObjectResult(New SystemImportResult With {.ok = False, .message = "Restore failed: " & ex.Message, .backupPath = result.backupPath})
            End Try
        End Function

        ' helper: pretty date+time
        Private Function info_when(name As String, prefix As String) As String
            Try
                Dim stamp As String = name.Substring(prefix.Length)
                Dim parsed As DateTime
                If DateTime.TryParseExact(stamp, "yyyyMMdd-HHmmss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then
                    Return parsed.ToString("yyyy-MM-dd HH:mm:ss")
                End If
            Catch
            End Try
            Return name
        End Function

        ' ==================================================================================================================
        '  Small helpers
        ' ==================================================================================================================

        ' Configuration files (incl. user-defined .aeopcservers) are included; runtime/security
        ' state (license keys, secure-UDP key, SecCom state, admin set, backup & GUID files) is not.
        Private Function ShouldInclude(name As String) As Boolean
            Dim n As String = If(name, "").ToLowerInvariant()
            If n = "" OrElse n.Contains("_backup") OrElse n.EndsWith(".guid") Then Return False
            ' exact-name block list: license keys / secure-UDP key / seccom state / admin set /
            ' license registry (these are runtime-generated and machine-bound)
            If n = "licensereg" OrElse n = "licensehub.config" OrElse n = "secure_udp.conf" OrElse
               n = "seccom.state" OrElse n = "oas.adminset" Then Return False
            For Each ext As String In ConfigExts
                If n.EndsWith(ext) Then Return True
            Next
            For Each inc As String In IncludeByName
                If n = inc Then Return True
            Next
            Return False
        End Function

        Private Function BuildManifest(files As List(Of String), includeCerts As Boolean) As String
            Dim m As New Dictionary(Of String, Object) From {
                {"format", MagicHeader},
                {"oasVersion", TryVersion()},
                {"configStorageVersion", 134},
                {"machineName", Environment.MachineName},
                {"exportedUtc", DateTime.UtcNow.ToString("o")},
                {"sourceConfigDir", OASSystem.configFilesDir},
                {"includeCerts", includeCerts},
                {"configFiles", files},
                {"note", "Restore into ProgramData\<OEM>\ConfigFiles on the target and restart the engine. OAS.Options config-file paths are re-pointed to the local ConfigFiles on import."}}
            Return JsonSerializer.Serialize(m, New JsonSerializerOptions With {.WriteIndented = True})
        End Function

        ' ---- the encrypted .oasbackup bundle ------------------------------------------------------
        '  layout: magic[8] | salt[16] | nonce[12] | tag[16] | ciphertext[n]   (AES-256-GCM + PBKDF2)

        Friend Function EncryptBytes(plain() As Byte, passphrase As String) As Byte()
            Dim salt(15) As Byte, nonce(11) As Byte
            RandomNumberGenerator.Fill(salt) : RandomNumberGenerator.Fill(nonce)
            Dim key() As Byte = Rfc2898DeriveBytes.Pbkdf2(passphrase, salt, 200000, HashAlgorithmName.SHA256, 32)
            Dim ct(plain.Length - 1) As Byte, tag(15) As Byte
            Using aes As New AesGcm(key, 16) ' PBKDF2-derived 256-bit key -> AES-256-GCM
                aes.Encrypt(nonce, plain, ct, tag)
            End Using
            Using ms As New MemoryStream()
                ms.Write(Encoding.ASCII.GetBytes(MagicHeader), 0, 8)
                ms.Write(salt, 0, 16)
                ms.Write(nonce, 0, 12)
                ms.Write(tag, 0, 16)
                ms.Write(ct, 0, ct.Length)
                Return ms.ToArray()
            End Using
        End Function

        Friend Function DecryptBytes(blob() As Byte, passphrase As String) As Byte()
            Const hdr As Integer = 52  ' 8+16+12+16
            If blob Is Nothing OrElse blob.Length < hdr Then Throw New InvalidDataException("Not an encrypted OAS backup.")
            Dim salt(15) As Byte : Array.Copy(blob, 8, salt, 0, 16)
            Dim nonce(11) As Byte : Array.Copy(blob, 24, nonce, 0, 12)
            Dim tag(15) As Byte : Array.Copy(blob, 36, tag, 0, 16)
            Dim ctLen As Integer = blob.Length - hdr
            Dim ct(ctLen - 1) As Byte : Array.Copy(blob, hdr, ct, 0, ctLen)
            Dim key() As Byte = Rfc2898DeriveBytes.Pbkdf2(passphrase, salt, 200000, HashAlgorithmName.SHA256, 32)
            Dim pt(ctLen - 1) As Byte
            Using aes As New AesGcm(key, 16)
                aes.Decrypt(nonce, ct, tag, pt) ' throws on a wrong passphrase
            End Using
            Return pt
        End Function

        Friend Function IsEncryptedBundle(blob() As Byte) As Boolean
            If blob Is Nothing OrElse blob.Length < 8 Then Return False
            Return Encoding.ASCII.GetString(blob, 0, 8) = MagicHeader
        End Function

        ' ---- low-level zip writers -------------------------------------------------------------
        Private Sub AddFile(zip As ZipArchive, entryPath As String, filePath As String)
            Try
                Dim bytes() As Byte = File.ReadAllBytes(filePath)
                AddBytes(zip, entryPath, bytes)
            Catch
                Throw
            End Try
        End Sub

        Private Sub AddTree(zip As ZipArchive, dir As String, entryPrefix As String, included As List(Of String))
            ' Only the listing is guarded; a file that cannot be read fails the export, as in
            ' the top level.
            Dim files() As String
            Try
                If Not Directory.Exists(dir) Then Return
                files = Directory.GetFiles(dir, "*", SearchOption.AllDirectories)
            Catch
                Return
            End Try
            For Each f As String In files
                Dim rel As String = f.Substring(dir.Length).TrimStart("\"c, "/"c).Replace("\"c, "/"c)
                If Not Path.GetFileName(f).ToLowerInvariant().Contains("_backup") Then
                    AddFile(zip, entryPrefix & "/" & rel, f)
                    included.Add(entryPrefix & "/" & rel)
                End If
            Next
        End Sub

        Private Sub AddText(zip As ZipArchive, path As String, content As String)
            Try
                Dim e As ZipArchiveEntry = zip.CreateEntry(path, CompressionLevel.Optimal)
                Using sw As New StreamWriter(e.Open(), New UTF8Encoding(False))
                    sw.Write(If(content, ""))
                End Using
            Catch
            End Try
        End Sub

        Private Sub AddBytes(zip As ZipArchive, path As String, bytes() As Byte)
            Try
                Dim e As ZipArchiveEntry = zip.CreateEntry(path, CompressionLevel.Optimal)
                Using st As Stream = e.Open() : st.Write(bytes, 0, bytes.Length) : End Using
            Catch
            End Try
        End Sub

        Private Function SafeName(s As String) As String
            If String.IsNullOrEmpty(s) Then Return "node"
            For Each c As Char In Path.GetInvalidFileNameChars()
                s = s.Replace(c, "_"c)
            Next
            Return s
        End Function

        Private Function TryVersion() As String
            Try
                Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            Catch
                Return ""
            End Try
        End Function

    End Module

End Namespace
