' Serves web endpoints that browse an oBIX driver interface, test a connection to an oBIX Lobby,
' and turn alarm sources or points into tags through a CSV import. The public shared entry points
' pass the session's username and crypt password to one shared instance wired to live lookups.
' Each instance method checks access through the engine first, then resolves the driver interface
' with Reach, and then either calls the browse client or builds CSV lines for the engine's Import.
' Authorization, driver lookup, tag import, existing tag names and the clock all come from the
' engine's delegates, so the Friend constructor can be given another engine than the live one.
' Most results are a Response whose status is OK or ERROR, with a list of messages. The connection
' test instead returns a flat JSON body with status ok or error.
Option Strict On
Option Explicit On
Imports System.Globalization
Imports Microsoft.AspNetCore.Mvc
Imports Newtonsoft.Json.Linq
Imports ZalreZo.oBIXCore
Imports ZalreZo.oBIXDriver
Imports ZalreZo.CalraRen
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public NotInheritable Class ObixBrowseCore
#Region "connection"
    ''' <summary>
    ''' A null engine throws at once. The engine is kept for the life of the instance, and every
    ''' instance method reads its delegates.
    ''' </summary>
    Friend Sub New(engine As ObixBrowseEngine)
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        m_Engine = engine
    End Sub

    Private ReadOnly m_Engine As ObixBrowseEngine
#End Region
#Region "endpoints"

    ''' <summary>
    ''' Caps the number of sources or points in one tag request, and also the number of alarm
    ''' records SourcesAsync asks the server for.
    ''' </summary>
    Friend Const MaxRecords As Integer = 5000
    ''' <summary>
    ''' SourcesAsync queries alarms from this many days before the engine's Now up to the present.
    ''' </summary>
    Friend Const WindowDays As Integer = 30

    ''' <summary>
    ''' Passed to Allowed as the security option. Browsing and both tag imports check the read
    ''' option; only the connection test checks the write option.
    ''' </summary>
    Private Const ReadOption As String = "GetDriverParameter"
    Private Const WriteOption As String = "SetDriverParameter"
    ''' <summary>
    ''' The F specifiers drop trailing zeros of the fraction, and zzz writes the offset as +hh:mm. A
    ''' stamp with no fraction therefore has no fraction digits, and the dot is dropped too.
    ''' </summary>
    Private Const StampFormat As String = "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFzzz"
    ''' <summary>
    ''' Header row of the import CSV. Every data row built below must give its cells in exactly this
    ''' order.
    ''' </summary>
    Private Const TagColumns As String = "Tag,Value - Data Type,Value - Source,Value - Driver Interface,Value - oBIX Href,Value - oBIX Field"

    ''' <summary>
    ''' The single instance behind all public endpoints. Find resolves names through FindRuntime,
    ''' Import goes straight to SecureCSVImport, and Now is UTC.
    ''' </summary>
    Private Shared ReadOnly Live As New ObixBrowseCore(
        New ObixBrowseEngine With {
            .Allowed = Function(user, password, securityOption)
                           ' The reason text is not used; only the Boolean result decides access.
                           Dim reason As String = ""
                           Return FENREVELUsers.ValidUserID(user, password, securityOption, reason, False)
                       End Function,
            .Find = AddressOf FindRuntime,
            .Import = Function(user, password, lines) FENREVELTags.SecureCSVImport(user, password, lines),
            .TagNames = Function()
                            ' The keys are copied to an array while the lock is held, so the
                            ' caller gets a snapshot that later tag changes cannot alter.
                            SyncLock FENREVELTags.m_Tags
                                Return FENREVELTags.m_Tags.Keys.ToArray()
                            End SyncLock
                        End Function,
            .Now = Function() DateTimeOffset.UtcNow
        })

    ''' <summary>
    ''' These shared wrappers read the session's members directly, so the session must not be
    ''' Nothing. They only forward to Live.
    ''' </summary>
    Public Shared Function GetAlarmSourcesAsync(
        session As WebRESTSession, driver As String, ct As Threading.CancellationToken) _
        As Task(Of IActionResult)
        Return Live.SourcesAsync(session.Username, session.CryptPassword, driver, ct)
    End Function

    Public Shared Function AddAlarmSourceTags(
        session As WebRESTSession, driver As String, request As ObixAlarmTagsRequest) _
        As IActionResult
        Return Live.AddTags(session.Username, session.CryptPassword, driver, request)
    End Function

    Public Shared Function TestConnectionAsync(
        session As WebRESTSession, request As ObixTestConnectionRequest, ct As Threading.CancellationToken) _
        As Task(Of IActionResult)
        Return Live.ConnectionTestAsync(session.Username, session.CryptPassword, request, ct)
    End Function

    Public Shared Function GetChildrenAsync(
        session As WebRESTSession, driver As String, href As String, ct As Threading.CancellationToken) _
        As Task(Of IActionResult)
        Return Live.ChildrenAsync(session.Username, session.CryptPassword, driver, href, ct)
    End Function

    Public Shared Function GetPointsAsync(
        session As WebRESTSession, driver As String, href As String, depth As String,
        ct As Threading.CancellationToken) As Task(Of IActionResult)
        Return Live.PointsAsync(session.Username, session.CryptPassword, driver, href, depth, ct)
    End Function

    Public Shared Function AddPointTagsAsync(
        session As WebRESTSession, driver As String, request As ObixPointTagsRequest,
        ct As Threading.CancellationToken) As Task(Of IActionResult)
        Return Live.PointTagsAsync(session.Username, session.CryptPassword, driver, request, ct)
    End Function

    ''' <summary>
    ''' An unknown name gives Nothing, which Reach and ConnectionTestAsync turn into a refusal
    ''' naming the driver.
    ''' </summary>
    Private Shared Function FindRuntime(name As String) As ObixBrowseTarget
        Dim runtime = FENREVELDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(name)
        If runtime Is Nothing Then Return Nothing
        Return TargetOf(runtime)
    End Function

    ''' <summary>
    ''' The license flag is read on each lookup. Client, Tracker and Saved are only filled for oBIX
    ''' drivers; for other drivers they stay Nothing, and every caller refuses on IsoBIX before
    ''' touching them.
    ''' </summary>
    Friend Shared Function TargetOf(runtime As ClassDriverInterfaceRuntime) As ObixBrowseTarget
        ArgumentNullException.ThrowIfNull(runtime, NameOf(runtime))
        Dim target As New ObixBrowseTarget With {
            .IsoBIX = runtime.Driver = DriverTypes.oBIX,
            .Licensed = FENREVELLicense.oBIX_License
        }
        If target.IsoBIX Then
            target.Client = runtime.oBIXBrowseClient()
            target.Tracker = runtime.oBIXAlarmTracker()
            target.Saved = runtime.oBIXSavedCredentials()
        End If
        Return target
    End Function
#End Region
#Region "add alarm source tags"

    ''' <summary>
    ''' Needs only the configuration level, so the driver need not be online. Any bad item refuses
    ''' the whole request before Import runs, so nothing is imported halfway.
    ''' </summary>
    Friend Function AddTags(user As String, password As String, driver As String, request As ObixAlarmTagsRequest) As IActionResult
        If Not m_Engine.Allowed(user, password, ReadOption) Then Return New UnauthorizedResult()

        Dim target As ObixBrowseTarget = Nothing
        Dim reachError As IActionResult = Reach(driver, Needs.Configuration, target)
        If reachError IsNot Nothing Then Return reachError

        If request Is Nothing OrElse request.Sources Is Nothing OrElse request.Sources.Count = 0 Then
            Return Refuse("no sources were given")
        End If
        If request.Sources.Count > MaxRecords Then
            Return Refuse("more than " & MaxRecords.ToString(CultureInfo.InvariantCulture) & " sources were given")
        End If
        ' A missing group becomes empty, and then each tag is just its leaf name without a dot.
        Dim group As String = If(request.Group, "").Trim()
        If HasControl(group) Then Return Refuse("the group has a control character")

        Dim lines As New List(Of String) From {TagColumns}
        Dim names As New List(Of String)
        ' Only names made in this request are checked for clashes, ignoring case. Existing tags
        ' are not loaded here, unlike in PointTagsAsync.
        Dim taken As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item In request.Sources
            Dim source As String = If(item?.Source, "").Trim()
            If source = "" Then Return Refuse("a source is empty")
            ' The error quotes only the first 64 characters. The length is over 1024 at this
            ' point, so the Substring call cannot run past the end.
            If source.Length > 1024 Then
                Return Refuse("the source " & source.Substring(0, 64) & "... is longer than " & (1024).ToString(CultureInfo.InvariantCulture) & " characters")
            End If
            If HasControl(source) Then Return Refuse("the source " & source & " has a control character")

            Dim name As String = If(item.Name, "").Trim()
            If HasControl(name) Then Return Refuse("the name " & name & " has a control character")
            ' A given name wins over the derived one. Clashes get a suffix before the group is
            ' prefixed, so two sources ending in /Fan become Fan and Fan_2.
            Dim leaf As String = Unique(If(name = "", DefaultName(source), name), taken)
            Dim tag As String = If(group = "", leaf, group & "." & leaf)
            names.Add(tag)
            ' Data type JSON, source oBIX, the driver interface, the source href, and the field
            ' AlarmRecord, in TagColumns order.
            lines.Add(String.Join(",", {Cell(tag), "JSON", "oBIX", Cell(driver), Cell(source), "AlarmRecord"}))
        Next

        ' Import returns the status in element 0 and messages after it. Fewer than two elements is
        ' treated as a failed import.
        Dim imported As String() = m_Engine.Import(user, password, lines.ToArray())
        If imported Is Nothing OrElse imported.Length < 2 Then Return Refuse("the tags could not be imported")
        If imported(0) <> "Success" Then
            ' A failure whose first message mentions invalid security access becomes 401. Any
            ' other failure is refused with that message.
            If imported(1).Contains("Invalid Security Access") Then Return New UnauthorizedResult()
            Return Refuse(imported(1))
        End If
        ' The import's messages after the status are passed back as the response messages.
        Return Answer(New JObject From {
            {"tags", New JArray(names)},
            {"count", names.Count}
        }, imported.Skip(1).ToList())
    End Function

    ''' <summary>
    ''' Takes the last href segment. For example, .../alarm/Zone%201/ trims to Zone%201, which
    ''' unescapes to Zone 1 and becomes Zone_1, since anything other than a letter, digit,
    ''' underscore or hyphen turns into an underscore.
    ''' </summary>
    Friend Shared Function DefaultName(source As String) As String
        Dim name As String = source.TrimEnd("/"c)
        name = name.Substring(name.LastIndexOf("/"c) + 1)
        Try
            name = Uri.UnescapeDataString(name)
        Catch ex As UriFormatException
            ' keep it
        End Try
        Dim safe As New Text.StringBuilder(name.Length)
        For Each c As Char In name
            safe.Append(If(Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c, c, "_"c))
        Next
        ' Reached only when the last segment is empty, for example when the source is only
        ' slashes.
        If safe.Length = 0 Then Return "Alarm"
        Return safe.ToString()
    End Function

    ''' <summary>
    ''' The bare name is tried first, and n starts at 1, so the first suffix is _2. Suffixed names
    ''' are checked too, so if Fan and Fan_2 are both taken, the result is Fan_3.
    ''' </summary>
    Private Shared Function Unique(name As String, taken As HashSet(Of String)) As String
        Dim candidate As String = name
        Dim n As Integer = 1
        While Not taken.Add(candidate)
            n += 1
            candidate = name & "_" & n.ToString(CultureInfo.InvariantCulture)
        End While
        Return candidate
    End Function

    ''' <summary>
    ''' Cell quotes only commas and quotes, so a control character such as a line break would
    ''' otherwise sit unquoted in a CSV line. Every text going into a line is checked with this
    ''' first.
    ''' </summary>
    Private Shared Function HasControl(text As String) As Boolean
        Return text.Any(Function(c As Char) Char.IsControl(c))
    End Function

    ''' <summary>
    ''' CSV quoting: a value with a comma or quote is enclosed in quotes, and inner quotes are
    ''' doubled. For example, a,"b" becomes "a,""b""".
    ''' </summary>
    Private Shared Function Cell(text As String) As String
        If text.IndexOf(","c) >= 0 OrElse text.IndexOf(""""c) >= 0 Then
            Return """" & text.Replace("""", """""") & """"
        End If
        Return text
    End Function
#End Region
#Region "analyze driver interface"

    ''' <summary>
    ''' Failures are also returned as 200 OK. The client reads the outcome from the status field in
    ''' the body.
    ''' </summary>
    Private Shared Function TestAnswer(ok As Boolean, message As String, [step] As String,
                                       failure As String, Optional warnings As IReadOnlyList(Of String) = Nothing) As IActionResult
        Return New OkObjectResult(TestBody(ok, message, [step], failure, warnings))
    End Function

    Private Shared Function TextOrNull(text As String) As JToken
        If text Is Nothing Then Return JValue.CreateNull()
        Return New JValue(text)
    End Function

    ''' <summary>
    ''' The step and failure fields tell where the test stopped. Missing warnings become an empty
    ''' array rather than null.
    ''' </summary>
    Private Shared Function TestBody(ok As Boolean, message As String, [step] As String,
                                     failure As String, warnings As IReadOnlyList(Of String)) As JObject
        Return New JObject From {
            {"status", If(ok, "ok", "error")},
            {"message", message},
            {"step", [step]},
            {"failure", failure},
            {"warnings", New JArray(If(warnings, Array.Empty(Of String)()))}
        }
    End Function

    ''' <summary>
    ''' Returns error text, or Nothing on success. A blank depth takes the browser's default.
    ''' Parsing as Long keeps a huge number from overflowing, so it gets the range message instead.
    ''' The text is trimmed because AllowLeadingSign permits no whitespace: " 3 " gives 3, +2 gives
    ''' 2, and 0, 2.0 or 1,000 are refused.
    ''' </summary>
    Private Shared Function TryDepth(text As String, ByRef depth As Integer) As String
        If String.IsNullOrWhiteSpace(text) Then
            depth = ObixBrowser.DefaultDepth
            Return Nothing
        End If
        Dim parsed As Long
        If Not Long.TryParse(text.Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, parsed) Then
            Return "depth " & text & " is not a whole number"
        End If
        If parsed < 1 OrElse parsed > ObixBrowser.MaxDepth Then
            Return "depth must be 1 to " & ObixBrowser.MaxDepth.ToString(CultureInfo.InvariantCulture)
        End If
        depth = CInt(parsed)
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses group separators and picks the singular only for exactly one. For example, 1234 gives
    ''' 1,234 hrefs, 1 gives 1 href, and 0 gives 0 hrefs.
    ''' </summary>
    Private Shared Function Counted(count As Integer, one As String, many As String) As String
        Return count.ToString("N0", CultureInfo.InvariantCulture) & " " & If(count = 1, one, many)
    End Function

    ''' <summary>
    ''' The match is case-sensitive. Any other kind, including Nothing, maps to String, and reltime
    ''' is stored as Float.
    ''' </summary>
    Friend Shared Function DataTypeOf(kind As String) As String
        Select Case kind
            Case "bool"
                Return "Boolean"
            Case "int"
                Return "Long"
            Case "real", "reltime"
                Return "Float"
            Case Else
                Return "String"
        End Select
    End Function
#End Region
#Region "browse children"

    ''' <summary>
    ''' A Nothing Name equals an empty string in Visual Basic, so it also falls back to the last
    ''' href segment. The cleanup is the same as in DefaultName, but an empty result gives Point.
    ''' </summary>
    Private Shared Function PointName(item As ObixBrowseItem) As String
        Dim name As String = item.Name
        If name = "" Then
            name = item.Href.TrimEnd("/"c)
            name = name.Substring(name.LastIndexOf("/"c) + 1)
            Try
                name = Uri.UnescapeDataString(name)
            Catch ex As UriFormatException
                ' keep it
            End Try
        End If
        Dim safe As New System.Text.StringBuilder(name.Length)
        For Each c As Char In name
            safe.Append(If(Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c, c, "_"c))
        Next
        If safe.Length = 0 Then Return "Point"
        Return safe.ToString()
    End Function

    ''' <summary>
    ''' Checks the full group.leaf tag against taken, which may already hold existing tag names. If
    ''' G.Temp exists, the result is G.Temp_2. The accepted tag is added to taken so later points
    ''' see it.
    ''' </summary>
    Private Function UniqueTag(group As String, name As String, taken As HashSet(Of String)) As String
        Dim number As Integer = 1
        While True
            Dim leaf As String = If(number = 1, name, name & "_" & number.ToString(CultureInfo.InvariantCulture))
            Dim tag As String = If(group = "", leaf, group & "." & leaf)
            If Not taken.Contains(tag) Then
                taken.Add(tag)
                Return tag
            End If
            number += 1
        End While
    End Function

    ''' <summary>
    ''' Copies the browse item's fields one to one into JSON. The same shape is used for the browsed
    ''' object, its children and the walked points.
    ''' </summary>
    Private Shared Function ItemJson(item As ObixBrowseItem) As JObject
        Return New JObject From {
            {"name", item.Name},
            {"href", item.Href},
            {"otherServer", item.OtherServer},
            {"displayName", item.DisplayName},
            {"display", item.Display},
            {"element", item.Element},
            {"is", New JArray(item.Is)},
            {"kind", item.Kind},
            {"valueChild", item.ValueChild},
            {"unit", item.Unit},
            {"writable", item.Writable},
            {"err", item.Err}
        }
    End Function
#End Region
#Region "reach a driver interface"

    ''' <summary>
    ''' Levels in rising demand. Configuration stops after the license check, Alarms also needs an
    ''' alarm tracker, and both Connection and Alarms need an online client.
    ''' </summary>
    Private Enum Needs
        Configuration
        Connection
        Alarms
    End Enum

    ''' <summary>
    ''' Returns Nothing on success, with target set. On any other result the caller must return that
    ''' result and ignore target. The checks run in a fixed order, so the first problem found is the
    ''' one reported.
    ''' </summary>
    Private Function Reach(driver As String, need As Needs, ByRef target As ObixBrowseTarget) As IActionResult
        If String.IsNullOrWhiteSpace(driver) Then Return Refuse("no driver interface was given")

        target = m_Engine.Find(driver)
        If target Is Nothing Then Return Refuse("there is no driver interface " & driver)
        If Not target.IsoBIX Then Return Refuse("the driver interface " & driver & " is not oBIX")
        If Not target.Licensed Then Return Refuse("there is no oBIX license")

        If need = Needs.Configuration Then Return Nothing
        ' A target without an alarm tracker is refused before the online check, with a message
        ' naming oBIX_ImportAlarms.
        If need = Needs.Alarms AndAlso target.Tracker Is Nothing Then
            Return Refuse("alarms are not imported, as oBIX_ImportAlarms is off")
        End If
        If target.Client Is Nothing OrElse Not target.Client.Online Then
            Return Refuse("the driver interface " & driver & " is not connected")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' No HTTP status code is set; the error travels as status ERROR with the reason as the only
    ''' message.
    ''' </summary>
    Private Shared Function Refuse(reason As String) As IActionResult
        Return New ObjectResult(New Response With {
            .status = "ERROR",
            .messages = New List(Of String) From {reason}
        })
    End Function

    Private Shared Function Answer(data As JObject, messages As List(Of String)) As IActionResult
        Return New ObjectResult(New Response With {
            .status = "OK",
            .data = data,
            .messages = messages
        })
    End Function

#End Region
#Region "sources"

    ''' <summary>
    ''' One source merged from the tracker and the alarm query. Tracked and Queried record which of
    ''' the two knew it, and Last holds the newest timestamp seen.
    ''' </summary>
    Private NotInheritable Class SourceRow
        Public DisplayName As String
        Public Last As DateTimeOffset
        Public ActiveCount As Integer
        Public Tracked As Boolean
        Public Queried As Boolean
    End Class

    ''' <summary>
    ''' Tracker rows go in first, then the query adds or updates rows. The sorted dictionary makes
    ''' the output ordered by source, ordinal and case-sensitive.
    ''' </summary>
    Friend Async Function SourcesAsync(user As String, password As String, driver As String, ct As Threading.CancellationToken) As Task(Of IActionResult)
        If Not m_Engine.Allowed(user, password, ReadOption) Then Return New UnauthorizedResult()

        Dim target As ObixBrowseTarget = Nothing
        Dim reachError As IActionResult = Reach(driver, Needs.Alarms, target)
        If reachError IsNot Nothing Then Return reachError

        Dim rows As New SortedDictionary(Of String, SourceRow)(StringComparer.Ordinal)
        Dim notes As New List(Of String)
        ' Tracker rows come first so their display name and active count take precedence over what
        ' the query reports.
        For Each seen In target.Tracker.RecordSources()
            rows(seen.Source) = New SourceRow With {
                .DisplayName = seen.DisplayName,
                .Last = seen.LastTimestamp,
                .ActiveCount = seen.ActiveCount,
                .Tracked = True
            }
        Next

        ' The window runs from Now minus WindowDays with no end given, and at most MaxRecords
        ' records are asked for. A failed query does not refuse the request; the tracker's rows
        ' are still returned with a note.
        Dim queried = Await target.Client.QueryAlarmsAsync(m_Engine.Now.Invoke().AddDays(-WindowDays), Nothing, MaxRecords, ct).ConfigureAwait(False)
        If queried.Failure IsNot Nothing Then
            notes.Add("the alarm query failed, " & queried.Failure & "; only the sources kept are listed")
        Else
            For Each record In queried.Records
                ' A record without its own source falls back to the query's source. Records with
                ' neither are skipped.
                Dim source As String = If(String.IsNullOrEmpty(record.Source), queried.Source, record.Source)
                If String.IsNullOrEmpty(source) Then Continue For
                Dim row As SourceRow = Nothing
                If Not rows.TryGetValue(source, row) Then
                    ' A new row starts with this record's timestamp, so the check below takes it
                    ' as the newest.
                    row = New SourceRow With {.Last = record.Timestamp}
                    rows(source) = row
                End If
                row.Queried = True
                ' Only a record at least as new as Last moves Last forward. A record's display
                ' name replaces the current one only for rows the tracker did not know.
                If record.Timestamp >= row.Last Then
                    row.Last = record.Timestamp
                    If Not row.Tracked AndAlso record.SourceDisplayName IsNot Nothing Then
                        row.DisplayName = record.SourceDisplayName
                    End If
                End If
                ' A row still without a display name takes it from any record, even an older one.
                If row.DisplayName Is Nothing Then row.DisplayName = record.SourceDisplayName
            Next
            If Not queried.Complete Then
                notes.Add("the query was cut short, so a source may be missing")
            End If
        End If

        Dim data As New JArray()
        For Each pair In rows
            Dim row = pair.Value
            data.Add(New JObject From {
                {"source", pair.Key},
                {"displayName", row.DisplayName},
                {"lastTimestamp", row.Last.ToString(StampFormat, CultureInfo.InvariantCulture)},
                {"activeCount", If(row.Tracked, CType(row.ActiveCount, JToken), JValue.CreateNull())},
                {"tracked", row.Tracked},
                {"queried", row.Queried}
            })
        Next
        Return Answer(New JObject From {
            {"sources", data},
            {"count", data.Count},
            {"cut", queried.Failure Is Nothing AndAlso Not queried.Complete}
        }, notes)
    End Function
#End Region
#Region "connection test"

    ''' <summary>
    ''' Needs the write option. Every answer after the access check, success or not, is 200 OK with
    ''' a test body. Missing settings become empty strings.
    ''' </summary>
    Friend Async Function ConnectionTestAsync(user As String, password As String, request As ObixTestConnectionRequest,
        ct As Threading.CancellationToken) As Task(Of IActionResult)
        If Not m_Engine.Allowed(user, password, WriteOption) Then Return New UnauthorizedResult()
        If request Is Nothing Then Return TestAnswer(False, "no settings were given", "settings", "settings")

        Dim lobby As String = If(request.Failover, "the failover Lobby", "the Lobby")
        Dim given As New ObixConnectionTestInput With {
            .InterfaceName = If(request.Driver, ""),
            .LobbyUrl = If(request.LobbyUrl, ""),
            .UserName = If(request.UserName, ""),
            .Password = If(request.Password, ""),
            .AllowInvalidCertificate = request.AllowInvalidCertificate,
            .ServerCertificateFilePath = If(request.ServerCertificateFilePath, "")
        }
        ' An absent timeout is passed on as 0.
        given.TimeoutMs = request.Timeout.GetValueOrDefault()
        given.ConnectionTimeoutMs = request.ConnectionTimeout.GetValueOrDefault()
        ' The saved password is used only when none was typed and a driver is named. It is sent
        ' only if the typed Lobby parses as an absolute URI and points to the same server as the
        ' saved Lobby; another server is refused. If the typed Lobby does not parse, the password
        ' stays empty and the test goes on without it.
        If given.Password.Length = 0 AndAlso Not String.IsNullOrWhiteSpace(request.Driver) Then
            Dim target = m_Engine.Find(request.Driver)
            If target Is Nothing Then Return TestAnswer(False, "there is no driver interface " & request.Driver, "settings", "settings")
            If Not target.IsoBIX Then Return TestAnswer(False, "the driver interface " & request.Driver & " is not oBIX", "settings", "settings")
            ' With no saved credentials the saved password is empty, so nothing is substituted.
            Dim saved As ObixSavedCredentials = If(target.Saved, New ObixSavedCredentials())
            Dim savedPassword As String = If(request.Failover, saved.FailoverPassword, saved.Password)
            If savedPassword Is Nothing Then savedPassword = ""
            If savedPassword.Length > 0 Then
                Dim givenLobby As Uri = Nothing
                Dim savedLobby As Uri = Nothing
                Dim savedText As String = If(request.Failover, saved.FailoverLobbyUrl, saved.LobbyUrl)
                If savedText Is Nothing Then savedText = ""
                If Uri.TryCreate(given.LobbyUrl.Trim(), UriKind.Absolute, givenLobby) Then
                    If Not Uri.TryCreate(savedText.Trim(), UriKind.Absolute, savedLobby) OrElse
                       Not ObixHrefs.SameServer(givenLobby, savedLobby) Then
                        Return TestAnswer(False, "the saved password of " & request.Driver & " is for the server of " & lobby _
                            & " saved; type the password to test another server", "settings", "settings")
                    End If
                    given.Password = savedPassword
                End If
            End If
        End If

        ' The engine may supply its own session factory and log. Otherwise a plain ObixHttpSession
        ' and the engine log are used.
        Dim result As ObixConnectionTestResult =
            Await ObixConnectionTest.RunAsync(given, If(m_Engine.Session, New Func(Of ObixSessionSettings, ObixSessionLog, ObixHttpSession)(Function(s, l) New ObixHttpSession(s, Nothing, l))),
                                              If(m_Engine.Log, ObixSessionLog.Engine), ct).ConfigureAwait(False)
        If Not result.Ok Then Return TestAnswer(False, result.Message, result.Step, result.Failure, result.Warnings)
        Dim body As JObject = TestBody(True, result.Message, result.Step, "", result.Warnings)
        ' A missing or zero version reports V1_0, and any other value reports V1_1.
        body("version") = If(CInt(result.Version.GetValueOrDefault()) = 0,
                             ClassFENREVELProperties.oBIXVersions.V1_0,
                             ClassFENREVELProperties.oBIXVersions.V1_1).ToString()
        body("lobby") = result.LobbyUri.AbsoluteUri
        body("about") = New JObject From {
            {"serverName", TextOrNull(result.ServerName)},
            {"vendorName", TextOrNull(result.VendorName)},
            {"productName", TextOrNull(result.ProductName)},
            {"productVersion", TextOrNull(result.ProductVersion)}
        }
        body("encodings") = New JArray(result.Encodings)
        body("bindings") = New JArray(result.Bindings)
        body("watchService") = result.WatchService
        body("batch") = result.Batch
        body("alarmSubject") = result.AlarmSubject
        Return New OkObjectResult(body)
    End Function
#End Region
#Region "children"

    ''' <summary>
    ''' Needs an online client. A missing href is passed as empty text.
    ''' </summary>
    Friend Async Function ChildrenAsync(user As String, password As String, driver As String, href As String,
                                        ct As Threading.CancellationToken) As Task(Of IActionResult)
        If Not m_Engine.Allowed(user, password, ReadOption) Then Return New UnauthorizedResult()

        Dim target As ObixBrowseTarget = Nothing
        Dim reachError As IActionResult = Reach(driver, Needs.Connection, target)
        If reachError IsNot Nothing Then Return reachError

        Dim browsed As ObixBrowseChildren = Await target.Client.BrowseChildrenAsync(If(href, ""), ct).ConfigureAwait(False)
        If browsed.Failure IsNot Nothing Then Return Refuse("the object could not be read, " & browsed.Failure)

        Dim children As New JArray()
        For Each child In browsed.Children
            children.Add(ItemJson(child))
        Next
        Dim notes As New List(Of String)
        If browsed.Cut Then
            ' For example, with 250 children of which 200 were returned, the note reads: the
            ' object has 250 children; the first 200 are listed.
            notes.Add("the object has " & browsed.Total.ToString("N0", CultureInfo.InvariantCulture) &
                      " children; the first " & browsed.Children.Count.ToString("N0", CultureInfo.InvariantCulture) & " are listed")
        End If
        If browsed.OtherServer > 0 Then
            notes.Add(browsed.OtherServer.ToString(CultureInfo.InvariantCulture) & If(browsed.OtherServer = 1, " child has", " children have") &
                      " an href on another server than the Lobby, which is not browsed")
        End If

        Return Answer(New JObject From {
            {"object", ItemJson(browsed.Object)},
            {"children", children},
            {"count", browsed.Children.Count},
            {"total", browsed.Total},
            {"cut", browsed.Cut}
        }, notes)
    End Function
#End Region
#Region "points"

    ''' <summary>
    ''' The depth is checked before the driver is looked up, so a bad depth is refused even for an
    ''' unknown driver.
    ''' </summary>
    Friend Async Function PointsAsync(user As String, password As String, driver As String, href As String, depth As String,
                                      ct As Threading.CancellationToken) As Task(Of IActionResult)
        If Not m_Engine.Allowed(user, password, ReadOption) Then Return New UnauthorizedResult()

        Dim depthNumber As Integer
        Dim depthError As String = TryDepth(depth, depthNumber)
        If depthError IsNot Nothing Then Return Refuse(depthError)

        Dim target As ObixBrowseTarget = Nothing
        Dim reachError As IActionResult = Reach(driver, Needs.Connection, target)
        If reachError IsNot Nothing Then Return reachError

        Dim walked = Await target.Client.BrowsePointsAsync(If(href, ""), depthNumber, ct, Nothing).ConfigureAwait(False)
        If walked.Failure IsNot Nothing Then Return Refuse("the object could not be read, " & walked.Failure)

        Dim data As New JArray()
        For Each found In walked.Points
            Dim item As JObject = ItemJson(found.Item)
            ' AddFirst puts each property at the front, so adding level and then path leaves path
            ' first, then level, then the item fields.
            item.AddFirst(New JProperty("level", found.Level))
            item.AddFirst(New JProperty("path", found.Path))
            data.Add(item)
        Next
        Dim notes As New List(Of String)
        ' Only the cut values time and objects add a note. The numbers in the note text are fixed.
        Select Case walked.Cut
            Case "time"
                notes.Add("the walk stopped after " & ObixBrowser.MaxTime.TotalSeconds.ToString(CultureInfo.InvariantCulture) &
                          " seconds, with " & Counted(walked.Unread, "href", "hrefs") & " unread")
            Case "objects"
                notes.Add("the walk stopped at " & (10000).ToString("N0", CultureInfo.InvariantCulture) &
                          " objects, with " & Counted(walked.Unread, "href", "hrefs") & " unread")
        End Select
        If walked.Unlisted > 0 Then
            notes.Add(Counted(walked.Unlisted, "point", "points") & " past the first " & (10000).ToString("N0", CultureInfo.InvariantCulture) &
                      If(walked.Unlisted = 1, " is", " are") & " not listed")
        End If
        If walked.Deeper > 0 Then
            notes.Add(Counted(walked.Deeper, "object", "objects") & " at depth " & depthNumber.ToString(CultureInfo.InvariantCulture) &
                      If(walked.Deeper = 1, " has", " have") & " children not walked")
        End If
        If walked.Failed > 0 Then
            notes.Add(Counted(walked.Failed, "read", "reads") & " failed; the first, " & walked.FirstFailure)
        End If
        If walked.OtherServer > 0 Then
            notes.Add(Counted(walked.OtherServer, "href", "hrefs") & " on another server than the Lobby " &
                      If(walked.OtherServer = 1, "was", "were") & " not read")
        End If
        If walked.BatchRefused Then
            notes.Add("the server refused a batch read, so the rest were read by GET")
        End If

        ' Every walk counter is returned as data, so a client need not parse the notes.
        Return Answer(New JObject From {
            {"object", ItemJson(walked.Object)},
            {"points", data},
            {"count", walked.Points.Count},
            {"depth", walked.Depth},
            {"level", walked.Level},
            {"read", walked.Read},
            {"failed", walked.Failed},
            {"firstFailure", walked.FirstFailure},
            {"cut", walked.Cut},
            {"unread", walked.Unread},
            {"unlisted", walked.Unlisted},
            {"deeper", walked.Deeper},
            {"stoppedAt", New JArray(walked.StoppedAt)},
            {"repeated", walked.Repeated},
            {"otherServer", walked.OtherServer},
            {"batch", walked.Batch},
            {"batchRefused", walked.BatchRefused}
        }, notes)
    End Function
#End Region
#Region "add point tags"

    ''' <summary>
    ''' Point rows add three columns after TagColumns: value child, units and read-only.
    ''' </summary>
    Private Const PointTagColumns As String = TagColumns & ",Value - oBIX Value Child,Value - Units,Value - Read Only Value"

    ''' <summary>
    ''' Every point is checked before the driver is reached or read. A point that fails to read is
    ''' left out and counted, not refused, unless no point can be made a tag.
    ''' </summary>
    Friend Async Function PointTagsAsync(user As String, password As String, driver As String, request As ObixPointTagsRequest,
                                         ct As Threading.CancellationToken) As Task(Of IActionResult)
        If Not m_Engine.Allowed(user, password, ReadOption) Then Return New UnauthorizedResult()
        If request Is Nothing OrElse request.Points Is Nothing OrElse request.Points.Count = 0 Then
            Return Refuse("no points were given")
        End If
        If request.Points.Count > MaxRecords Then
            Return Refuse("more than " & MaxRecords.ToString(CultureInfo.InvariantCulture) & " points were given")
        End If
        Dim group As String = If(request.Group, "").Trim()
        If HasControl(group) Then Return Refuse("the group has a control character")

        Dim given As New List(Of String)(request.Points.Count)
        Dim titled As New List(Of String)(request.Points.Count)
        For Each point As ObixPointTag In request.Points
            ' Hrefs are trimmed but, unlike alarm sources, have no length limit here.
            Dim href As String = If(point?.Href, "").Trim()
            If href = "" Then Return Refuse("a point's href is empty")
            If HasControl(href) Then Return Refuse("the href " & href & " has a control character")
            Dim name As String = If(point.Name, "").Trim()
            If HasControl(name) Then Return Refuse("the name " & name & " has a control character")
            given.Add(href)
            titled.Add(name)
        Next

        ' The read results are matched to titled by index, so this relies on BrowseReadPointsAsync
        ' returning one result per given href, in the same order.
        Dim target As ObixBrowseTarget = Nothing
        Dim reachError As IActionResult = Reach(driver, Needs.Connection, target)
        If reachError IsNot Nothing Then Return reachError

        Dim read = Await target.Client.BrowseReadPointsAsync(given, ct, Nothing).ConfigureAwait(False)
        If read.Failure IsNot Nothing Then Return Refuse("the points could not be read, " & read.Failure)

        Dim lines As New List(Of String) From {PointTagColumns}
        Dim names As New List(Of String)
        ' Seeded with the existing tag names, ignoring case, so new tags do not clash with tags
        ' already present. If TagNames is missing, the set starts empty.
        Dim taken As New HashSet(Of String)(If(m_Engine.TagNames?.Invoke(), Array.Empty(Of String)()), StringComparer.OrdinalIgnoreCase)
        Dim skipped As Integer = 0
        Dim firstSkip As String = ""
        For i As Integer = 0 To read.Points.Count - 1
            Dim one As ObixPointRead = read.Points(i)
            If one.Failure IsNot Nothing Then
                skipped += 1
                If firstSkip = "" Then firstSkip = one.Given & ": " & one.Failure
                Continue For
            End If
            Dim item As ObixBrowseItem = one.Item
            Dim chosen As String = If(titled(i) <> "", titled(i), PointName(item))
            Dim tag As String = UniqueTag(group, chosen, taken)
            names.Add(tag)
            ' The data type comes from the kind and the href is the relative one. The field is
            ' Value, the unit is the last segment of the unit href, and the read-only cell is 0
            ' for writable points and 1 otherwise.
            lines.Add(String.Join(",", {
                Cell(tag),
                DataTypeOf(item.Kind),
                "oBIX",
                Cell(driver),
                Cell(one.Relative),
                "Value",
                Cell(item.ValueChild),
                Cell(ObixValueConverter.LastSegment(item.Unit)),
                If(item.Writable, "0", "1")
            }))
            If request.StatusTags Then
                ' The tag already carries the group, so no group is added. G.Temp gives
                ' G.Temp_Status, or G.Temp_Status_2 if that name is taken. Status tags are always
                ' read-only strings with no unit.
                Dim statusTag As String = UniqueTag("", tag & "_Status", taken)
                names.Add(statusTag)
                lines.Add(String.Join(",", {
                    Cell(statusTag),
                    "String",
                    "oBIX",
                    Cell(driver),
                    Cell(one.Relative),
                    "Status",
                    Cell(item.ValueChild),
                    "",
                    "1"
                }))
            End If
        Next
        ' Happens only when every read failed. The text names the first failure and uses the
        ' singular form when exactly one point was given.
        If names.Count = 0 Then
            Return Refuse(If(read.Points.Count = 1, "the point could not be made a tag; ", "no point could be made a tag; the first, ") & firstSkip)
        End If

        Dim imported As String() = m_Engine.Import(user, password, lines.ToArray())
        If imported Is Nothing OrElse imported.Length < 2 Then Return Refuse("the tags could not be imported")
        If imported(0) <> "Success" Then
            If imported(1).Contains("Invalid Security Access") Then Return New UnauthorizedResult()
            Return Refuse(imported(1))
        End If

        Dim notes As New List(Of String)
        If skipped > 0 Then
            notes.Add(Counted(skipped, "point was", "points were") & " left out; the first, " & firstSkip)
        End If
        If read.BatchRefused Then
            notes.Add("the server refused a batch read, so the rest were read by GET")
        End If
        ' Local notes come first, then the import's messages after its status.
        notes.AddRange(imported.Skip(1))

        Return Answer(New JObject From {
            {"tags", New JArray(names)},
            {"count", names.Count},
            {"skipped", skipped}
        }, notes)
    End Function
#End Region

End Class
End Namespace
