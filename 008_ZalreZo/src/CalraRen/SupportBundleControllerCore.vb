' Builds a diagnostic zip download for a signed-in session by gathering system status, errors,
' hardware info, license, audit entries, a native configuration export, tag and driver CSVs,
' recent error logs and route-specific exports. Every gather step is wrapped so a failing source
' becomes an empty string, Nothing or a skipped entry rather than failing the request. The
' gathered values feed three things: a hand-assembled JSON report with a manifest of attachments,
' a plain-text summary, and the raw zip entries. ComputeSince gives the audit export and the log
' gathering the same time window. Everything is held in memory and returned as a single
' FileContentResult.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Text
Imports System.Text.Json
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
Public Module SupportBundleControllerCore

    ''' <summary>
    ''' Shared by every SafeJson call, so all JSON written into the bundle, including nested report
    ''' values, comes out indented.
    ''' </summary>
    Private ReadOnly JsonOpts As New JsonSerializerOptions With {.WriteIndented = True}

    ''' <summary>
    ''' Build the OAS Support Bundle zip.
    ''' </summary>
    Public Function BuildSupportBundle(ByVal session As WebRESTSession,
                                       ByVal req As SupportBundleRequest) As IActionResult

        ' An empty username ends the request with 401 before any data is gathered.
        If session.Username = "" Then
            Return New UnauthorizedResult
        End If
        ' A missing body is replaced by an empty request so the later member reads
        ' (issueStartedUtc, route, reason and so on) cannot hit a null reference.
        If req Is Nothing Then req = New SupportBundleRequest

        Dim version As String = TryVersion()
        Dim osName As String = If(OASSystem.WinOS, "windows", If(OASSystem.LinuxOS, "linux", "unknown"))
        Dim hostName As String = "localhost"

        ' SafeCall turns an exception into Nothing, and ValueOf keeps only an ObjectResult's
        ' value, so a failing or non-object result leaves the variable Nothing and it serializes
        ' as null.
        Dim licenseJson = ValueOf(SafeCall(Function() LicenseControllerCore.GetLicense(session)))
        Dim systemErrors = ValueOf(SafeCall(Function() SystemErrorsControllerCore.GetAllSystemErrors(session)))
        Dim systemInfo = ValueOf(SafeCall(Function() ConfigControllerCore.GetSystemInfo(session)))

        ' Stays empty on failure; the system-status.txt entry is still written and still listed in
        ' the manifest.
        Dim sysStatus As String = ""
        Try
            sysStatus = ConfigControllerCore.GetSystemStatus(session, Nothing, Nothing)
        Catch
        End Try

        ' Left as Nothing on failure, which serializes as null in report.json and prints the
        ' "(none …)" text in report.txt.
        Dim enabledLogs As List(Of String) = Nothing
        Try
            enabledLogs = OASLogs.GetEnabledTransactionLogs()
        Catch
        End Try

        ' Derived from the already-fetched error list, so no second call to the errors source is
        ' made.
        Dim sigs As List(Of Object) = ExtractSignatures(systemErrors)

        Dim auditJson As String = GatherAuditJson(req.issueStartedUtc)
        Dim cfgBytes As Byte() = GatherConfig(session) ' native configuration export (.Tags)
        Dim tagsCsv As String = SafeStr(Function() ConfigControllerCore.ExportCSVTags(session, "", "", Nothing, Nothing, False, Nothing))
        Dim driversCsv As String = SafeStr(Function() ConfigCSVDriversControllerCore.ExportCSVDrivers(session, Nothing, Nothing, Nothing))
        ' Both this call and GatherAuditJson pass issueStartedUtc through ComputeSince, so logs
        ' and audit entries cover the same window.
        Dim logs = GatherLogs(session, req.issueStartedUtc)
        Dim cfgFiles = GatherRouteConfig(session, req.route)

        ' ---- manifest ----
        Dim attachments As New List(Of Object) From {
            New With {.path = "system-status.txt", .what = "Full system status (raw)"},
            New With {.path = "system-errors.json", .what = "Active system errors"},
            New With {.path = "system-info.json", .what = "CPU / memory / disk snapshot"},
            New With {.path = "audit/audit.json", .what = "Audit entries since the issue started"}
        }
        ' Each conditional manifest entry repeats the exact test used when writing the zip below,
        ' so the manifest lists only files that are really added; changing one condition means
        ' changing its twin.
        If cfgBytes IsNot Nothing Then attachments.Add(New With {.path = "config/configuration.Tags", .what = "Configuration export (native OAS .Tags — holds tags AND drivers; load in the engine to inspect)"})
        If tagsCsv <> "" Then attachments.Add(New With {.path = "config/tags.csv", .what = "Tags (readable CSV)"})
        If driversCsv <> "" Then attachments.Add(New With {.path = "config/drivers.csv", .what = "Drivers (readable CSV — not included in the tags CSV)"})
        ' All log files share one manifest line under the "logs/" folder, with the count built in,
        ' for example "3 error-log file(s) since the issue started".
        If logs.Count > 0 Then attachments.Add(New With {.path = "logs/", .what = CStr(logs.Count) & " error-log file(s) since the issue started"})
        For Each kv In cfgFiles
            attachments.Add(New With {.path = "config/" & kv.Key, .what = "Config export for the affected area (" & req.route & ")"})
        Next

        ' The report is concatenated from fragments that SafeJson has each serialized to a
        ' complete JSON value. That keeps the object well formed even when one value falls back to
        ' the error object. Only the final key is written without a trailing comma.
        Dim jsonRep As New StringBuilder
        jsonRep.Append("{")
        jsonRep.Append("""schemaVersion"":1,")
        ' The "o" round-trip format keeps the UTC marker, unlike the local-time file name built
        ' later.
        jsonRep.Append("""generatedUtc"":").Append(SafeJson(DateTime.UtcNow.ToString("o"))).Append(",")
        jsonRep.Append("""engine"":").Append(SafeJson(New With {.version = version, .os = osName, .node = hostName})).Append(",")
        jsonRep.Append("""license"":").Append(SafeJson(licenseJson)).Append(",")
        jsonRep.Append("""reason"":").Append(SafeJson(req.reason)).Append(",")
        ' The If(…, "") wrappers turn null strings into "" in the report, while reason,
        ' troubleshooting and guidedWalk go through unchanged and can appear as null.
        jsonRep.Append("""customerDescription"":").Append(SafeJson(If(req.customerDescription, ""))).Append(",")
        jsonRep.Append("""reproSteps"":").Append(SafeJson(If(req.reproSteps, ""))).Append(",")
        jsonRep.Append("""issueStartedUtc"":").Append(SafeJson(If(req.issueStartedUtc, ""))).Append(",")
        jsonRep.Append("""troubleshooting"":").Append(SafeJson(req.troubleshooting)).Append(",")
        jsonRep.Append("""guidedWalk"":").Append(SafeJson(req.guidedWalk)).Append(",")
        jsonRep.Append("""enabledLogging"":").Append(SafeJson(enabledLogs)).Append(",")
        jsonRep.Append("""errorSignatures"":").Append(SafeJson(sigs)).Append(",")
        jsonRep.Append("""attachments"":").Append(SafeJson(attachments))
        jsonRep.Append("}")

        Dim txtRep As String = RenderText(version, osName, licenseJson, req, enabledLogs, sigs)

        Using ms As New MemoryStream
            ' leaveOpen is True so the MemoryStream survives disposal of the archive. The central
            ' directory is written when the archive is disposed, which is why ms.ToArray is called
            ' only after this inner Using ends.
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                AddText(zip, "report.json", jsonRep.ToString)
                AddText(zip, "report.txt", txtRep)
                ' These six entries are always written, even when their content is empty, so they
                ' match the fixed part of the manifest.
                AddText(zip, "system-status.txt", sysStatus)
                AddText(zip, "system-errors.json", SafeJson(systemErrors))
                AddText(zip, "system-info.json", SafeJson(systemInfo))
                AddText(zip, "audit/audit.json", auditJson)
                If cfgBytes IsNot Nothing Then AddBytes(zip, "config/configuration.Tags", cfgBytes)
                If tagsCsv <> "" Then AddText(zip, "config/tags.csv", tagsCsv)
                If driversCsv <> "" Then AddText(zip, "config/drivers.csv", driversCsv)
                For Each lf In logs
                    AddText(zip, "logs/" & lf.Key, lf.Value)
                Next
                For Each kv In cfgFiles
                    AddText(zip, "config/" & kv.Key, kv.Value)
                Next
            End Using
            ' The name uses local time, and SafeName replaces any characters a host name might
            ' contain that are invalid in a file name.
            Dim zipName = "OAS-Support-" & SafeName(hostName) & "-" & DateTime.Now.ToString("yyyyMMdd-HHmmss") & ".zip"
            Return New FileContentResult(ms.ToArray, "application/zip") With {.FileDownloadName = zipName}
        End Using

    End Function

#Region " Helpers "

    ''' <summary>
    ''' Any exception while reading the version yields an empty string, which then shows as a blank
    ''' version in both reports.
    ''' </summary>
    Private Function TryVersion() As String
        Try
            Return myProductVersion
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Swallows every exception from the wrapped controller call and returns Nothing instead.
    ''' </summary>
    Private Function SafeCall(ByVal fn As Func(Of IActionResult)) As IActionResult
        Try
            Return fn.Invoke
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only ObjectResult-derived results carry a payload. Other results, such as a bare status
    ''' code, and Nothing all give Nothing.
    ''' </summary>
    Private Function ValueOf(ByVal r As IActionResult) As Object
        Dim obj = TryCast(r, ObjectResult)
        If obj IsNot Nothing Then
            Return obj.Value
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' If serialization throws, the result is still valid JSON: the message is serialized on its
    ''' own so quotes and backslashes in it are escaped, giving for example
    ''' {"_serializationError":"…"}.
    ''' </summary>
    Private Function SafeJson(ByVal o As Object) As String
        Try
            Return JsonSerializer.Serialize(o, JsonOpts)
        Catch ex As Exception
            Return "{""_serializationError"":" & JsonSerializer.Serialize(ex.Message) & "}"
        End Try
    End Function

    ''' <summary>
    ''' The error list arrives untyped, so it is read by reflection. A list of class instances
    ''' passes the IEnumerable(Of Object) cast through covariance, while any other shape gives an
    ''' empty list. A missing Message, Time or Category property becomes "". An exception partway
    ''' through keeps the signatures built so far.
    ''' </summary>
    Private Function ExtractSignatures(ByVal errors As Object) As List(Of Object)
        Dim out As New List(Of Object)
        Try
            Dim src As IEnumerable(Of Object) = TryCast(errors, IEnumerable(Of Object))
            If src Is Nothing Then Return out
            For Each e In src
                Dim msg = e.GetType().GetProperty("Message")?.GetValue(e)
                Dim t = e.GetType().GetProperty("Time")?.GetValue(e)
                Dim c = e.GetType().GetProperty("Category")?.GetValue(e)
                out.Add(New With {
                    .source = "systemError",
                    .category = If(c IsNot Nothing, CStr(c), ""),
                    .text = If(msg IsNot Nothing, CStr(msg), ""),
                    .[when] = If(t IsNot Nothing, CStr(t), "")
                })
            Next
        Catch
        End Try
        Return out
    End Function

    ''' <summary>
    ''' Both a thrown exception and a Nothing return become "", which is what the `&lt;&gt; ""`
    ''' checks elsewhere rely on.
    ''' </summary>
    Private Function SafeStr(ByVal fn As Func(Of String)) As String
        Try
            Return If(fn.Invoke, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Like SafeCall but for calls that return a plain object; any exception gives Nothing.
    ''' </summary>
    Private Function SafeCallObj(ByVal fn As Func(Of Object)) As Object
        Try
            Return fn.Invoke
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Export the configuration areas affected by a reported issue so
    ''' they can accompany the bundle. Keyed by route. Returns file name -&gt; content.</summary>
    Private Function GatherRouteConfig(ByVal session As WebRESTSession,
                                       ByVal route As String) As List(Of KeyValuePair(Of String, String))
        Dim out As New List(Of KeyValuePair(Of String, String))
        ' No route means no extra config files, so cfgFiles adds nothing to either the manifest or
        ' the zip.
        If String.IsNullOrWhiteSpace(route) Then Return out

        ' The route is trimmed and lower-cased first, so " /DataLogging " matches "/datalogging".
        ' Unmatched routes fall through and leave the list empty.
        Select Case route.Trim().ToLowerInvariant()
            Case "/datalogging"
                ' The three database-backed areas share AddDbWithFields. Their header row is
                ' fetched by a separate call and joined on as the first CSV line.
                AddDbWithFields(out, "datalogging", SafeCallObj(Function() OASDataLog.SecureGetCSVDBStringsWithFields(session.Username, session.CryptPassword, False, True)), SafeStr(Function() OASDataLog.CSVDBHeaderString()))
            Case "/dataroute"
                AddDbWithFields(out, "dataroute", SafeCallObj(Function() OASDataRoute.SecureGetCSVDataRouteStringsWithFields(session.Username, session.CryptPassword, False, True)), SafeStr(Function() OASDataRoute.CSVDataRouteHeaderString()))
            Case "/recipes"
                AddDbWithFields(out, "recipes", SafeCallObj(Function() OASRecipes.SecureGetCSVRecipeStringsWithFields(session.Username, session.CryptPassword, False, True)), SafeStr(Function() OASRecipes.CSVRecipeHeaderString()))
            Case "/alarmlogging"
                Dim csv = SafeStr(Function() AlarmLogControllerCore.ExportCSVAlarmLog(session, Nothing, Nothing, Nothing))
                ' An empty or failed export adds no file, so the manifest gets no entry for it
                ' either.
                If csv <> "" Then out.Add(New KeyValuePair(Of String, String)("alarmlogging.csv", csv))
            Case "/alarmnotification"
                Dim csv = SafeStr(Function() AlarmNotificationControllerCore.ExportCSVAlarmNotification(session, Nothing, Nothing, Nothing))
                If csv <> "" Then out.Add(New KeyValuePair(Of String, String)("alarmnotification.csv", csv))
            Case "/aeopcservers"
                Dim csv = SafeStr(Function() AEOPCServersControllerCore.ExportCSVAEOPC(session))
                If csv <> "" Then out.Add(New KeyValuePair(Of String, String)("aeopc.csv", csv))
        End Select
        Return out
    End Function

    ''' <summary>Result &lt;CSVDBHeaderString, CSVDBStrings, CSVDBFields[]&gt; → add
    ''' "&lt;baseName&gt;.csv" (header + rows, minus the leading "Success") plus
    ''' "&lt;baseName&gt;-fields/&lt;dbName&gt;.csv" per field set.</summary>
    Private Sub AddDbWithFields(ByVal out As List(Of KeyValuePair(Of String, String)),
                                ByVal baseName As String,
                                ByVal res As Object,
                                ByVal header As String)
        Try
            ' A result of another type, or one with a non-empty ErrorString, adds nothing. Any
            ' later exception is swallowed, and files already added to out stay.
            Dim db = TryCast(res, BrilaRel.CSV_DB_With_Fields_Export)
            If db Is Nothing OrElse Not String.IsNullOrEmpty(db.ErrorString) Then Return

            Dim rows As New List(Of String)
            If Not String.IsNullOrEmpty(header) Then rows.Add(header)
            If db.CSVDBStrings IsNot Nothing Then
                For i = 0 To db.CSVDBStrings.Length - 1
                    ' Only a "Success" marker in the first slot is dropped. With header "H" and
                    ' strings {"Success","a,b","c,d"}, the file becomes "H", "a,b", "c,d" joined
                    ' by CRLF.
                    If i = 0 AndAlso db.CSVDBStrings(i) = "Success" Then Continue For
                    rows.Add(db.CSVDBStrings(i))
                Next
            End If
            out.Add(New KeyValuePair(Of String, String)(baseName & ".csv", String.Join(vbCrLf, rows)))

            If db.CSVDBFields IsNot Nothing Then
                For Each f In db.CSVDBFields
                    ' Field sets without a DBName are skipped. The name goes through SafeName so
                    ' it can be used as a file name, and a set with no strings still yields an
                    ' empty file.
                    If f Is Nothing OrElse String.IsNullOrEmpty(f.DBName) Then Continue For
                    Dim fieldCsv = If(f.CSVStrings IsNot Nothing, String.Join(vbCrLf, f.CSVStrings), "")
                    out.Add(New KeyValuePair(Of String, String)(baseName & "-fields/" & SafeName(f.DBName) & ".csv", fieldCsv))
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A parsable time with no offset is treated as UTC, and the window starts one hour earlier, so
    ''' an issue time of 14:00 gives 13:00 UTC. A blank or unparsable value falls back to the last
    ''' seven days.
    ''' </summary>
    Private Function ComputeSince(ByVal issueStartedUtc As String) As DateTime
        Dim parsed As DateTime
        If Not String.IsNullOrWhiteSpace(issueStartedUtc) AndAlso
           DateTime.TryParse(issueStartedUtc, Nothing, Globalization.DateTimeStyles.AdjustToUniversal _
                             Or Globalization.DateTimeStyles.AssumeUniversal, parsed) Then
            Return parsed.ToUniversalTime.AddHours(-1)
        End If
        Return DateTime.UtcNow.AddDays(-7)
    End Function

    Private Function GatherAuditJson(ByVal issueStartedUtc As String) As String
        Try
            ' The cutoff is passed as UTC ticks. Any failure produces an empty JSON array, so
            ' audit/audit.json is always valid JSON.
            Return SafeJson(AuditTrail.GetRecentEntries(ComputeSince(issueStartedUtc).Ticks, 5000))
        Catch
            Return "[]"
        End Try
    End Function

    Private Function GatherLogs(ByVal session As WebRESTSession, ByVal issueStartedUtc As String) As List(Of KeyValuePair(Of String, String))
        Dim out As New List(Of KeyValuePair(Of String, String))
        Try
            Dim since = ComputeSince(issueStartedUtc)
            Dim res = OASLogs.GetErrorLogFileList(session.Username, session.CryptPassword)
            ' The expected reply is an array with "Success" at index 0 and the path array at index
            ' 1. Any other shape returns no logs.
            If res Is Nothing OrElse res.Length < 2 OrElse CStr(res(0)) <> "Success" Then Return out
            Dim files = TryCast(res(1), String())
            If files Is Nothing Then Return out
            ' Blank paths, missing files and files last written before the cutoff are dropped. The
            ' rest are sorted newest first so the byte budget below is spent on the most recent
            ' logs.
            Dim recent = files.
                Where(Function(f) Not String.IsNullOrEmpty(f)).
                Select(Function(f) New FileInfo(f)).
                Where(Function(fi) fi.Exists AndAlso fi.LastWriteTimeUtc >= since).
                OrderByDescending(Function(fi) fi.LastWriteTimeUtc).
                ToList
            Const maxFileBytes As Long = 5 * 1024 * 1024
            Const maxTotalBytes As Long = 25 * 1024 * 1024
            Dim total As Long = 0
            For Each fi In recent
                ' The budget is checked before each file and each file counts at most 5 MB, so the
                ' total can go past 25 MB by less than one file's limit. For example, five 5 MB
                ' files stop exactly at 25 MB.
                If total >= maxTotalBytes Then Exit For
                ' A file that cannot be read is skipped on its own, and the remaining files are
                ' still processed.
                Try
                    Dim content As String
                    If fi.Length <= maxFileBytes Then
                        content = File.ReadAllText(fi.FullName)
                    Else
                        Using fs As New FileStream(fi.FullName, FileMode.Open, FileAccess.Read)
                            ' Large logs keep only their last 5 MB. The marker uses whole-MB
                            ' integer division, so a 12.7 MB file is reported as "a 12 MB log".
                            fs.Seek(-maxFileBytes, SeekOrigin.End)
                            Using sr As New StreamReader(fs)
                                content = "... [truncated — last " & CStr(maxFileBytes \ 1048576) & " MB of a " & CStr(fi.Length \ 1048576) & " MB log] ..." & vbCrLf & sr.ReadToEnd
                            End Using
                        End Using
                    End If
                    out.Add(New KeyValuePair(Of String, String)(fi.Name, content))
                    ' The size on disk is counted, capped per file, not the length of the decoded
                    ' text.
                    total += Math.Min(fi.Length, maxFileBytes)
                Catch
                End Try
            Next
        Catch
        End Try
        Return out
    End Function

    ''' <summary>
    ''' The export is saved under a GUID-based name in the config directory so concurrent requests
    ''' do not collide, then read back as bytes. Nothing is returned if saving throws or produces no
    ''' file.
    ''' </summary>
    Private Function GatherConfig(ByVal session As WebRESTSession) As Byte()

        ' Saved in the native OAS configuration (.Tags) format via
        ' OASTags.SecureSaveConfiguration, then read back into memory.
        Dim tmpName As String = "_oas_support_export_" & System.Guid.NewGuid().ToString("N") & ".Tags"
        Dim tmp As String = ""
        Try
            tmp = Path.Combine(OASSystem.configFilesDir, tmpName)
            OASTags.SecureSaveConfiguration(session.Username, session.CryptPassword, tmp, False, False)
            If File.Exists(tmp) Then
                Return File.ReadAllBytes(tmp)
            End If
        Catch
        Finally
            ' Remove the staged config copy and any file sharing its prefix
            ' (such as a backup copy).
            Try
                ' Cleanup runs in Finally whether saving succeeded or not, and the trailing
                ' wildcard also removes any file whose name starts with the temporary name.
                For Each f In Directory.EnumerateFiles(OASSystem.configFilesDir, tmpName & "*")
                    Try : File.Delete(f) : Catch : End Try
                Next
            Catch
            End Try
        End Try
        Return Nothing
    End Function

    Private Sub AddText(ByVal zip As ZipArchive, ByVal path As String, ByVal content As String)
        Try
            ' Text is written as UTF-8 without a byte-order mark, and null content becomes an
            ' empty entry. Failures are swallowed so one bad entry does not stop the rest of the
            ' archive.
            Dim e = zip.CreateEntry(path, CompressionLevel.Optimal)
            Using sw As New StreamWriter(e.Open, New UTF8Encoding(False))
                sw.Write(If(content, ""))
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Callers write this only when the byte array is not Nothing; any write failure is swallowed
    ''' like in AddText.
    ''' </summary>
    Private Sub AddBytes(ByVal zip As ZipArchive, ByVal path As String, ByVal bytes As Byte())
        Try
            Dim e = zip.CreateEntry(path, CompressionLevel.Optimal)
            Using s = e.Open
                s.Write(bytes, 0, bytes.Length)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A null or empty input gives "node". Each character that is invalid in a file name becomes an
    ''' underscore, so "a/b" turns into "a_b".
    ''' </summary>
    Private Function SafeName(ByVal s As String) As String
        If String.IsNullOrEmpty(s) Then Return "node"
        For Each c In Path.GetInvalidFileNameChars
            s = s.Replace(c, "_"c)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Builds the human-readable summary. The troubleshooting, guided-walk and error-signature
    ''' sections are left out entirely when they have nothing to show.
    ''' </summary>
    Private Function RenderText(ByVal version As String, ByVal os As String, ByVal license As Object,
                                ByVal req As SupportBundleRequest, ByVal enabledLogs As List(Of String),
                                ByVal sigs As List(Of Object)) As String
        Dim sb As New StringBuilder
        sb.AppendLine("OAS SUPPORT PACKAGE")
        sb.AppendLine("Generated: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        sb.AppendLine("OAS Version: " & version & "  (" & os & ")")
        ' License details are read by reflection from whatever object the license call returned.
        ' CRLFs are replaced with " | " so the license stays on one line.
        Dim li = TryGetProp(license, "licenseInfo")
        If li <> "" Then sb.AppendLine("License: " & li.Replace(vbCrLf, " | "))
        Dim code = TryGetProp(license, "licenseCode")
        If code <> "" Then sb.AppendLine("License Code: " & code)
        sb.AppendLine()
        sb.AppendLine("REPORTED ISSUE")
        sb.AppendLine("  When it started: " & If(String.IsNullOrWhiteSpace(req.issueStartedUtc), "(not given)", req.issueStartedUtc))
        sb.AppendLine("  What happened:   " & If(String.IsNullOrWhiteSpace(req.customerDescription), "(not given)", req.customerDescription))
        sb.AppendLine("  Steps to reproduce: " & If(String.IsNullOrWhiteSpace(req.reproSteps), "(not given)", req.reproSteps))
        sb.AppendLine()
        If req.troubleshooting IsNot Nothing AndAlso req.troubleshooting.Count > 0 Then
            sb.AppendLine("TROUBLESHOOTING ATTEMPTED")
            For Each it In req.troubleshooting
                sb.AppendLine("  - " & it.question & "  ->  " & it.answer)
            Next
            sb.AppendLine()
        End If
        If req.guidedWalk IsNot Nothing AndAlso req.guidedWalk.steps IsNot Nothing AndAlso req.guidedWalk.steps.Count > 0 Then
            Dim gw = req.guidedWalk
            ' The subtype is appended after a slash only when present, giving for example
            ' "(network/timeout)".
            sb.AppendLine("GUIDED TROUBLESHOOTING WALK (" & gw.category & If(String.IsNullOrEmpty(gw.subtype), "", "/" & gw.subtype) & ")")
            For Each st In gw.steps
                sb.AppendLine("  " & If(st.auto, "[auto] ", "[asked] ") & st.question & "  ->  " & st.answer)
            Next
            ' A null terminal kind prints as an empty label before the colon.
            If gw.terminal IsNot Nothing Then sb.AppendLine("  => " & UCase(If(gw.terminal.kind, "")) & ": " & gw.terminal.text)
            sb.AppendLine()
        End If
        sb.AppendLine("SYSTEM LOGGING ENABLED: " & If(enabledLogs Is Nothing OrElse enabledLogs.Count = 0, "(none — only Log Errors)", String.Join(", ", enabledLogs)))
        sb.AppendLine()
        If sigs IsNot Nothing AndAlso sigs.Count > 0 Then
            sb.AppendLine("ACTIVE ERROR SIGNATURES (" & sigs.Count & ")")
            Dim n = 0
            For Each g In sigs
                sb.AppendLine("  - " & TryGetProp(g, "text"))
                n += 1
                ' At most 30 signatures are printed. With 45 signatures, 30 lines are followed by
                ' "... (15 more …)". With exactly 30, no summary line appears because the count is
                ' no longer greater than n.
                If n >= 30 AndAlso sigs.Count > n Then sb.AppendLine("  ... (" & (sigs.Count - n) & " more in system-errors.json)") : Exit For
            Next
            sb.AppendLine()
        End If
        sb.AppendLine("See report.json for the full structured record, and the attached files for raw detail.")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Looks up a public instance property by exact, case-sensitive name. It works on the anonymous
    ''' signature objects as well as the license value, and returns "" for a null object, a missing
    ''' property, a null value or any conversion failure.
    ''' </summary>
    Private Function TryGetProp(ByVal o As Object, ByVal name As String) As String
        Try
            If o Is Nothing Then Return ""
            Dim p = o.GetType.GetProperty(name)
            If p Is Nothing Then Return ""
            Dim v = p.GetValue(o)
            Return If(v Is Nothing, "", CStr(v))
        Catch
            Return ""
        End Try
    End Function

#End Region

End Module

End Namespace
