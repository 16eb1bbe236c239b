' Builds a read-only review of the server's configuration and returns it as a list of findings
' plus a count of objects examined. GetConfigReview first copies every tag name and dotted prefix
' into a case-sensitive set. It then walks each configuration area in turn, appending anonymous
' finding objects to one shared list. Each area sits in its own Try, so a failure in one area
' leaves the others running. The tag pass must run before the alarm-group pass, because it fills
' the alarm group set and sets the flag that pass depends on.
Imports Microsoft.AspNetCore.Authentication.JwtBearer
Imports Microsoft.AspNetCore.Authentication
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports System.Security.Claims
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Newtonsoft.Json
Imports Microsoft.VisualBasic

Namespace CalraRen
Partial Public Class ConfigControllerCore

#Region "Config Review (Phase D1 – read-only)"

    ''' <summary>
    ''' READ-ONLY "config review": scans the configuration and returns a flat list of
    ''' findings (severity / area / item / detail). Observes and reports via the existing
    ''' APIs/globals only — modifies no config.
    ''' </summary>
    Public Shared Function GetConfigReview(session As WebRESTSession) As IActionResult
        ' An empty username ends the request with 401 before any configuration is read. All later
        ' secured calls reuse this session's username and encrypted password.
        If session.Username = "" Then Return New UnauthorizedResult()
        ' Findings are anonymous objects rather than one type, so their shape varies. Every one
        ' has severity, area, item, detail and route, while field and enabled appear only where an
        ' area supplies them.
        Dim issues As New System.Collections.Generic.List(Of Object)
        ' Each area increments this before its null check, so a name whose object can't be fetched
        ' still counts. In the tag pass, only driver-backed tags add to it.
        Dim objectsChecked As Integer = 0
        ' The outer Try lets anything that escapes the per-area handlers still reach the Return,
        ' together with the findings gathered so far.
        Try
            ' ── tag-existence rules (cross-object) ───────────────────────────────────
            ' Tag names are case-sensitive, so references must match exactly. Build a
            ' case-sensitive set of EVERY defined tag name, plus each part of it before a
            ' dot, so a reference to a whole tag or to a leading part of its path resolves.
            Dim allTagNames As New System.Collections.Generic.HashSet(Of String)(System.StringComparer.Ordinal)
            ' The tag dictionary is locked only while its keys are copied, so concurrent tag
            ' changes can't break the enumeration. Every later check reads the local set without
            ' holding the lock.
            SyncLock OASTags.m_Tags
                For Each fullTagName As String In OASTags.m_Tags.Keys
                    allTagNames.Add(fullTagName)
                    ' record every part before each dot, so "PLC" and "Machine1.T" both resolve
                    Dim dotPos As Integer = fullTagName.IndexOf("."c)
                    ' The loop adds the text before each successive dot. For example,
                    ' "PLC.Machine1.T.Value" yields "PLC", "PLC.Machine1" and "PLC.Machine1.T"
                    ' besides the full name. IndexOf returns -1 after the last dot, which ends the
                    ' loop. A name starting with a dot stops at once because dotPos is 0, so only
                    ' its full name is added.
                    Do While dotPos > 0
                        allTagNames.Add(fullTagName.Substring(0, dotPos))
                        ' Searching from dotPos + 1 moves past the dot just handled, so each dot
                        ' is visited once.
                        dotPos = fullTagName.IndexOf("."c, dotPos + 1)
                    Loop
                Next
            End SyncLock

            ' ── system-log review ─────────────────────────────────────────────────────
            ' A live system logging EVERY transaction or debug message grows its logs fast
            ' and can eat a lot of disk, so flag the verbose levels that are turned on.
            Try
                ' A null or empty list produces no finding. Otherwise the enabled log names are
                ' joined with ", " into one detail string, giving one finding however many logs
                ' are on.
                Dim verboseEnabled As System.Collections.Generic.List(Of String) = OASLogs.GetEnabledTransactionLogs()
                If verboseEnabled IsNot Nothing AndAlso verboseEnabled.Count > 0 Then
                    Dim names As String = String.Join(", ", verboseEnabled.ToArray())
                    ' This finding carries no field or enabled property, since it describes a
                    ' system-wide option rather than a configured object.
                    issues.Add(New With {
                        .severity = "warning", .area = "Options",
                        .item = "System Logging",
                        .detail = "Transaction/debug logging is enabled for: " & names & ". These verbose logs can consume a lot of disk space over time — turn them off once you've captured what you need (Log Errors can stay on).",
                        .route = "/options"
                    })
                End If
            Catch
                ' don't fail the review over a logging-status read error
            End Try

            ' ── data routes ───────────────────────────────────────────────────────────
            Try
                ' Route names drive the loop. Each name is fetched again as an object, and a name
                ' whose object can't be found is counted but skipped.
                Dim routeNames() As String = OASDataRoute.DataRoutes.GetDataRouteNames()
                If routeNames IsNot Nothing Then
                    For Each rName As String In routeNames
                        objectsChecked += 1
                        Dim dropObj As ClassDataRoute = OASDataRoute.DataRoutes.GetDataRoute(rName)
                        If dropObj Is Nothing Then Continue For
                        ' Read once per route and attached to every finding for that route,
                        ' including the route's own registered issues.
                        Dim objActive As Boolean = dropObj.RouteActive

                        ' every tag a data route references must exist. Deduped per route.
                        Dim flaggedTagRefs As New System.Collections.Generic.HashSet(Of String)(System.StringComparer.Ordinal)
                        For Each rawRef As String In dropObj.GetReferencedTags()
                            Dim normalRef As String = NormalizeTagRef(rawRef)
                            ' The conditions short-circuit in order: blank normalized references
                            ' are ignored, and resolvable ones stop before the set is touched.
                            ' HashSet.Add returns False for a reference already flagged, so a
                            ' route that mentions the same missing tag three times yields one
                            ' error.
                            If normalRef <> "" AndAlso Not TagRefResolves(normalRef, allTagNames) AndAlso flaggedTagRefs.Add(normalRef) Then
                                issues.Add(New With {
                                    .severity = "error", .area = "Data Route",
                                    .item = rName,
                                    .detail = "References tag """ & normalRef & """, which is not in the configuration (tag names are case-sensitive).",
                                    .route = "/dataroute",
                                    .enabled = objActive
                                })
                            End If
                        Next

                        ' The route's active tag references are passed to AddTagRefFindings with
                        ' the tag set and the same area, item, page and enabled state used for
                        ' this route's other findings.
                        AddTagRefFindings(issues, allTagNames, dropObj.GetActiveTagReferences(), "Data Route", rName, "/dataroute", objActive)

                        ' configuration findings registered by the data route itself
                        For Each f As String() In dropObj.GetConfigReviewIssues()
                            ' Each registered issue is read as severity in element 0 and detail in
                            ' element 1. Unlike the other areas, no field is taken from a third
                            ' element here.
                            issues.Add(New With {.severity = f(0), .area = "Data Route",
                                .item = rName, .detail = f(1),
                                .route = "/dataroute", .enabled = objActive})
                        Next
                    Next
                End If
            Catch
                ' data route review failure is non-fatal to the rest of the config review
            End Try

            ' ── data logging (per-query config: column types and logged tags) ─────────
            ' Every finding carries the group's Logging Enabled state, so a disabled
            ' group's findings can be shown greyed out.
            Try
                ' The data logging groups are listed here for the per-column and logged-tag
                ' checks. They are listed again in a later pass for group findings and table
                ' collisions.
                Dim dbNames() As String = OASDataLog.DBs.GetDBNames()
                If dbNames IsNot Nothing Then
                    For Each dbName As String In dbNames
                        objectsChecked += 1
                        Dim dbObj As ClassDB = OASDataLog.DBs.GetDB(dbName)
                        If dbObj Is Nothing Then Continue For
                        Dim dbActive As Boolean = dbObj.LoggingActive

                        ' ── column type vs tag type ──
                        Dim flaggedDlTagRefs As New System.Collections.Generic.HashSet(Of String)(System.StringComparer.Ordinal)
                        ' Each field-map entry is read as column name, numeric column type code
                        ' and tag path, in elements 0, 1 and 2.
                        For Each pair As String() In dbObj.GetFieldTypeMap()
                            ' The Try is per entry, so one bad entry (too few elements, or a
                            ' failed lookup) skips only that column.
                            Try
                                Dim mapTypeInt As Integer
                                ' A type code that doesn't parse as an integer leaves the column
                                ' unchecked.
                                If Not Integer.TryParse(pair(1), mapTypeInt) Then Continue For
                                Dim pTag As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(pair(2), False, True)
                                ' A path that finds no tag skips the type comparison for this
                                ' column.
                                If pTag Is Nothing Then Continue For
                                Dim tagDt As ClassParameter.DataTypeTypes = pTag.DataType
                                ' Text and JSON tags count as text, and double and single floats
                                ' count as floating point. Every other data type matches neither
                                ' rule and is never flagged by this block.
                                Dim tagIsText As Boolean = (tagDt = ClassParameter.DataTypeTypes.TextString OrElse tagDt = ClassParameter.DataTypeTypes.JSON)
                                Dim tagIsFloat As Boolean = (tagDt = ClassParameter.DataTypeTypes.DoubleFloat OrElse tagDt = ClassParameter.DataTypeTypes.SingleFloat)
                                ' Codes 0, 5, 2, 6, 7 and 8 count as numeric, and of those only 2,
                                ' 6, 7 and 8 count as whole-number. Codes 4 and 12 count as
                                ' timestamp. Any other code fails all three tests.
                                Dim colIsNum As Boolean = (mapTypeInt = 0 OrElse mapTypeInt = 5 OrElse mapTypeInt = 2 OrElse mapTypeInt = 6 OrElse mapTypeInt = 7 OrElse mapTypeInt = 8)
                                Dim colIsWholeNum As Boolean = (mapTypeInt = 2 OrElse mapTypeInt = 6 OrElse mapTypeInt = 7 OrElse mapTypeInt = 8)
                                Dim colIsTimestamp As Boolean = (mapTypeInt = 4 OrElse mapTypeInt = 12)
                                ' (1) a TEXT tag logged into a numeric or timestamp column — every value
                                '     has to parse, or the insert fails.
                                ' (2) otherwise a FLOAT tag logged into a whole-number column — the
                                '     decimals are dropped on write.
                                If tagIsText AndAlso (colIsNum OrElse colIsTimestamp) Then
                                    ' ColumnTypeLabel turns the same type code into the wording
                                    ' shown to the user; it is used twice in the detail.
                                    issues.Add(New With {.severity = "warning", .area = "Data Logging",
                                        .item = dbName,
                                        .detail = "Column """ & pair(0) & """ is a " & ColumnTypeLabel(mapTypeInt) & " column, but it logs """ & pair(2) & """, which is a text tag — every value has to parse as a " & ColumnTypeLabel(mapTypeInt) & " or the insert fails. Change the column type, or log a tag of the matching type.",
                                        .field = pair(0), .route = "/datalogging", .enabled = dbActive})
                                    ' Leaves this entry after the text warning, so one column
                                    ' never gets both warnings.
                                    Continue For
                                End If
                                ' Example: a SingleFloat tag mapped to code 6 gets this warning.
                                ' The same tag mapped to code 0 or 5 is numeric but not
                                ' whole-number, so nothing is reported.
                                If tagIsFloat AndAlso colIsWholeNum Then
                                    ' field holds the column name, so the finding points at the
                                    ' exact column within the group.
                                    issues.Add(New With {.severity = "warning", .area = "Data Logging",
                                        .item = dbName,
                                        .detail = "Column """ & pair(0) & """ is a whole-number column, but it logs """ & pair(2) & """, which is a floating-point tag — the decimals are dropped on write, so the logged values are silently rounded. Use a floating-point column if the fraction matters.",
                                        .field = pair(0), .route = "/datalogging", .enabled = dbActive})
                                End If
                            Catch
                                ' a malformed field-map entry doesn't stop the rest of the review
                            End Try
                        Next

                        ' ── every logged tag must exist ──
                        For Each rawDlTagRef As String In dbObj.GetReferencedTags()
                            Dim normalDlTagRef As String = NormalizeTagRef(rawDlTagRef)
                            ' Same short-circuit as for data routes: only a non-blank, unresolved
                            ' reference not yet flagged for this group adds an error.
                            If normalDlTagRef <> "" AndAlso Not TagRefResolves(normalDlTagRef, allTagNames) AndAlso flaggedDlTagRefs.Add(normalDlTagRef) Then
                                issues.Add(New With {
                                    .severity = "error", .area = "Data Logging",
                                    .item = dbName,
                                    .detail = "Logs tag """ & normalDlTagRef & """, which is not in the configuration (tag names are case-sensitive) — it would log a NULL value.",
                                    .route = "/datalogging",
                                    .enabled = dbActive
                                })
                            End If
                        Next

                        ' Runs after the field-type and logged-tag checks for the same group, with
                        ' the group's Logging Enabled state.
                        AddTagRefFindings(issues, allTagNames, dbObj.GetActiveTagReferences(), "Data Logging", dbName, "/datalogging", dbActive)
                    Next
                End If
            Catch
                ' data logging review failure is non-fatal to the rest of the config review
            End Try

            ' ── recipes ──────────────────────────────────────────────────────────────
            Try
                Dim recipeNames() As String = OASRecipes.Recipes.GetRecipeNames()
                If recipeNames IsNot Nothing Then
                    For Each recipeName As String In recipeNames
                        ' Counted before the lookup, like the other areas.
                        objectsChecked += 1
                        Dim recipeObj As ClassRecipe = OASRecipes.Recipes.GetRecipe(recipeName)
                        If recipeObj Is Nothing Then Continue For
                        Dim recipeActive As Boolean = recipeObj.RecipeActive

                        ' every tag a recipe writes to must exist. Deduped per recipe.
                        Dim flaggedRecipeTagRefs As New System.Collections.Generic.HashSet(Of String)(System.StringComparer.Ordinal)
                        For Each rawRecipeTagRef As String In recipeObj.GetReferencedTags()
                            Dim normalRecipeTagRef As String = NormalizeTagRef(rawRecipeTagRef)
                            ' Same per-object deduplication as routes and data logging, using a
                            ' fresh set for each recipe.
                            If normalRecipeTagRef <> "" AndAlso Not TagRefResolves(normalRecipeTagRef, allTagNames) AndAlso flaggedRecipeTagRefs.Add(normalRecipeTagRef) Then
                                issues.Add(New With {
                                    .severity = "error", .area = "Recipe",
                                    .item = recipeName,
                                    .detail = "Writes to tag """ & normalRecipeTagRef & """, which is not in the configuration (tag names are case-sensitive).",
                                    .route = "/recipes",
                                    .enabled = recipeActive
                                })
                            End If
                        Next

                        AddTagRefFindings(issues, allTagNames, recipeObj.GetActiveTagReferences(), "Recipe", recipeName, "/recipes", recipeActive)

                        ' From here on, registered issue arrays are guarded. A null array or one
                        ' with fewer than two elements is dropped. A third element, when present,
                        ' becomes the field; otherwise field is an empty string.
                        For Each f As String() In recipeObj.GetConfigReviewIssues()
                            If f IsNot Nothing AndAlso f.Length >= 2 Then
                                issues.Add(New With {.severity = f(0), .area = "Recipe",
                                    .item = recipeName, .detail = f(1),
                                    .field = If(f.Length >= 3, f(2), ""), .route = "/recipes", .enabled = recipeActive})
                            End If
                        Next
                    Next
                End If
            Catch
                ' recipe review failure is non-fatal to the rest of the config review
            End Try

            ' ── A&E OPC servers: a UA server needs a server URL ─────────────────────
            Try
                ' The A&E server names come through the secured call with the session's
                ' credentials. The result is used only when it has at least two elements and
                ' element 0 is "Success"; element 1 holds the name array.
                Dim aeRes As Object() = OASNetwork.SecureGetOPCSystemsObject(session.Username, session.CryptPassword, "GetOPCAEServerNames", 1)
                If aeRes IsNot Nothing AndAlso aeRes.Length >= 2 AndAlso CStr(aeRes(0)) = "Success" Then
                    Dim aeServerNames As String() = CType(aeRes(1), String())
                    If aeServerNames IsNot Nothing Then
                        For Each aeName As String In aeServerNames
                            objectsChecked += 1
                            Dim aeServer As ClassAEOPCServer = Nothing
                            ' The shared server table is looked up by the upper-cased name. A
                            ' missing key, or an entry of another type, leaves aeServer Nothing,
                            ' and nothing is reported for that name.
                            Dim aeKey As String = aeName.ToUpper()
                            If ModuleCommon.AEOPCServers.ContainsKey(aeKey) Then
                                aeServer = TryCast(ModuleCommon.AEOPCServers(aeKey), ClassAEOPCServer)
                            End If
                            ' Only servers with ClassicOPC off are checked. A URL that is empty or
                            ' only whitespace counts as missing.
                            If aeServer IsNot Nothing AndAlso Not aeServer.ClassicOPC AndAlso String.IsNullOrWhiteSpace(aeServer.OPCUAServerURL) Then
                                ' These findings carry a field but no enabled property.
                                issues.Add(New With {.severity = "error", .area = "A&E OPC",
                                    .item = aeName,
                                    .detail = "No OPC server is defined — set the OPC Server (URL) so it can connect.",
                                    .field = "OPCUAServerURL", .route = "/aeopcservers"})
                            End If
                        Next
                    End If
                End If
            Catch
                ' A&E server review failure is non-fatal to the rest of the config review
            End Try

            ' ── data logging: group findings and timestamp-keyed table collisions ────
            Try
                ' This pass has its own Try, separate from the first data logging pass, so a
                ' failure there doesn't skip the group findings and collision checks.
                Dim dbNames() As String = OASDataLog.DBs.GetDBNames()
                If dbNames IsNot Nothing Then
                    For Each dbName As String In dbNames
                        objectsChecked += 1
                        Dim dbObj As ClassDB = OASDataLog.DBs.GetDB(dbName)
                        If dbObj Is Nothing Then Continue For
                        Dim dbActive As Boolean = dbObj.LoggingActive

                        ' findings registered by the data logging group itself
                        For Each f As String() In dbObj.GetConfigReviewIssues()
                            ' Same guard as for recipes; the third element, when present, becomes
                            ' the field.
                            If f IsNot Nothing AndAlso f.Length >= 2 Then
                                issues.Add(New With {.severity = f(0), .area = "Data Logging",
                                    .item = dbName, .detail = f(1),
                                    .field = If(f.Length >= 3, f(2), ""), .route = "/datalogging", .enabled = dbActive})
                            End If
                        Next

                        ' Another group logs to the same table, keyed on the timestamp. Flagged
                        ' only while at least one of the colliding groups is enabled; the
                        ' consequence depends on how the colliding write is handled.
                        Dim tsPartners As System.Collections.Generic.List(Of String) = OASDataLog.TimestampKeyCollisionPartners(dbName)
                        ' Count > 0 is tested first, so AnyCollisionGroupEnabled is called only
                        ' when partners exist.
                        If tsPartners.Count > 0 AndAlso OASDataLog.AnyCollisionGroupEnabled(dbName, tsPartners) Then
                            Dim tsConsequence As String
                            ' The consequence wording is chosen in a fixed order. A replacing
                            ' write takes precedence over the discard setting, and the buffering
                            ' text is the fallback when neither applies.
                            If OASDataLog.TimestampWriteReplacesRow(dbObj) Then
                                tsConsequence = "the second write replaces the first, so data is lost without an error."
                            ElseIf dbObj.DoNotBufferOnPrimaryIndexFailure Then
                                tsConsequence = "the second insert fails the primary-key constraint. The colliding row is dropped (Discard Primary Index Rejects is on), so data is lost without an error."
                            Else
                                tsConsequence = "the second insert fails the primary-key constraint. The colliding row is buffered, and a primary-key reject never clears, so the buffer keeps growing."
                            End If
                            ' The partner names are joined with commas; for example, partners B
                            ' and C read "as B, C.". The field points at TableName.
                            issues.Add(New With {.severity = "warning", .area = "Data Logging",
                                .item = dbName,
                                .detail = "Logs to the same table, keyed on the timestamp, as " & String.Join(", ", tsPartners) & ". When both write a row for the same timestamp, " & tsConsequence & " If this is intended, give each group its own table or stagger their schedules so their timestamps never coincide.",
                                .field = "TableName", .route = "/datalogging", .enabled = dbActive})
                        End If
                    Next
                End If
            Catch
                ' data logging group review failure is non-fatal to the rest of the config review
            End Try

            ' ── alarm logging ────────────────────────────────────────────────────────
            ' Every finding carries the group's Logging Enabled state (mirrors data logging).
            Try
                ' Alarm logging groups get only their registered issues and tag references here.
                ' Their alarm group names are checked later, after the tag pass.
                Dim alarmDBNames() As String = OASAlarmLog.AlarmDBs.GetDBNames()
                If alarmDBNames IsNot Nothing Then
                    For Each aDBName As String In alarmDBNames
                        objectsChecked += 1
                        Dim alarmDBObj As ClassAlarmDB = OASAlarmLog.AlarmDBs.GetDB(aDBName)
                        If alarmDBObj Is Nothing Then Continue For
                        ' Attached to every finding for this group, both registered issues and tag
                        ' references.
                        Dim alarmDBActive As Boolean = alarmDBObj.LoggingActive

                        For Each f As String() In alarmDBObj.GetConfigReviewIssues()
                            If f IsNot Nothing AndAlso f.Length >= 2 Then
                                issues.Add(New With {.severity = f(0), .area = "Alarm Logging",
                                    .item = aDBName, .detail = f(1),
                                    .field = If(f.Length >= 3, f(2), ""), .route = "/alarmlogging", .enabled = alarmDBActive})
                            End If
                        Next

                        ' every tag alarm logging references must exist.
                        AddTagRefFindings(issues, allTagNames, alarmDBObj.GetActiveTagReferences(), "Alarm Logging", aDBName, "/alarmlogging", alarmDBActive)
                    Next
                End If
            Catch
                ' alarm logging review failure is non-fatal to the rest of the config review
            End Try

            ' ── alarm notifications ──────────────────────────────────────────────────
            Try
                ' Notifications go through the same two steps as alarm logging: registered issues,
                ' then active tag references.
                Dim notifNames() As String = OASAlarmNotification.AlarmNotifications.GetNotificationNames()
                If notifNames IsNot Nothing Then
                    For Each notifName As String In notifNames
                        objectsChecked += 1
                        Dim notifObj As ClassAlarmNotification = OASAlarmNotification.AlarmNotifications.GetNotification(notifName)
                        If notifObj Is Nothing Then Continue For
                        Dim notifActive As Boolean = notifObj.NotificationActive
                        For Each f As String() In notifObj.GetConfigReviewIssues()
                            If f IsNot Nothing AndAlso f.Length >= 2 Then
                                issues.Add(New With {.severity = f(0), .area = "Alarm Notification",
                                    .item = notifName, .detail = f(1),
                                    .field = If(f.Length >= 3, f(2), ""), .route = "/alarmnotification", .enabled = notifActive})
                            End If
                        Next
                        ' every tag a notification references must exist.
                        AddTagRefFindings(issues, allTagNames, notifObj.GetActiveTagReferences(), "Alarm Notification", notifName, "/alarmnotification", notifActive)
                    Next
                End If
            Catch
                ' alarm notification review failure is non-fatal to the rest of the config review
            End Try

            ' ── live data cloud (server config; no connection) ──────────────────────
            ' Vet the target server address so a mistyped address (an octet over 255, or a
            ' missing/extra part) is caught early, and flag hosting that is on without a server.
            ' Findings carry the Enable Hosting state.
            Try
                ' The live data cloud properties come back as a table. Element 0 is the status,
                ' element 1 the column names and element 2 the rows, each row an object array
                ' indexed like the names. Fewer than three elements, or a status other than
                ' "Success", skips the section.
                Dim ldcRes As Object() = OASLDC.SecureGetLDCProperties(session.Username, session.CryptPassword, "", 1, False, 1, True)
                If ldcRes IsNot Nothing AndAlso ldcRes.Length >= 3 AndAlso CStr(ldcRes(0)) = "Success" Then
                    Dim ldcParmNames As String() = TryCast(ldcRes(1), String())
                    Dim ldcParmValues As Object() = TryCast(ldcRes(2), Object())
                    ' Maps each column name to its index with case-sensitive matching. Empty names
                    ' are skipped, and for a repeated name the first index is kept, because
                    ' ContainsKey is checked before assigning.
                    Dim ldcColByName As New System.Collections.Generic.Dictionary(Of String, Integer)(StringComparer.Ordinal)
                    If ldcParmNames IsNot Nothing Then
                        For n As Integer = 0 To ldcParmNames.Length - 1
                            If ldcParmNames(n) <> "" AndAlso Not ldcColByName.ContainsKey(ldcParmNames(n)) Then ldcColByName(ldcParmNames(n)) = n
                        Next
                    End If
                    ' Both the Server and EnableHosting columns must be present, or no row is
                    ' checked. HostingName is optional.
                    If ldcParmValues IsNot Nothing AndAlso ldcColByName.ContainsKey("Server") AndAlso ldcColByName.ContainsKey("EnableHosting") Then
                        For Each ldcRowObj As Object In ldcParmValues
                            ' A row that isn't an object array is skipped without being counted.
                            Dim ldcRow As Object() = TryCast(ldcRowObj, Object())
                            If ldcRow Is Nothing Then Continue For
                            objectsChecked += 1
                            Dim srvIdx As Integer = ldcColByName("Server")
                            ' Each index is bounds-checked against the row, so a short row or a
                            ' null cell reads as an empty string instead of throwing.
                            Dim ldcServer As String = If(srvIdx < ldcRow.Length AndAlso ldcRow(srvIdx) IsNot Nothing, CStr(ldcRow(srvIdx)), "")
                            Dim hostIdx As Integer = ldcColByName("EnableHosting")
                            Dim ldcHostOn As String = If(hostIdx < ldcRow.Length AndAlso ldcRow(hostIdx) IsNot Nothing, CStr(ldcRow(hostIdx)).Trim(), "")
                            ' Hosting counts as on for "1", or for "True" in any case, after
                            ' trimming. Anything else, including blank, counts as off.
                            Dim ldcHostEnabled As Boolean = (ldcHostOn = "1" OrElse ldcHostOn.Equals("True", StringComparison.OrdinalIgnoreCase))
                            Dim ldcNameStr As String = ""
                            If ldcColByName.ContainsKey("HostingName") Then
                                Dim ldcNameIdx As Integer = ldcColByName("HostingName")
                                If ldcNameIdx < ldcRow.Length AndAlso ldcRow(ldcNameIdx) IsNot Nothing Then ldcNameStr = CStr(ldcRow(ldcNameIdx))
                            End If
                            ' This label becomes the finding's item: the hosting name if
                            ' non-empty, else the server string, else "(hosting)".
                            Dim ldcInstDisp As String = If(Not String.IsNullOrEmpty(ldcNameStr), ldcNameStr, If(Not String.IsNullOrWhiteSpace(ldcServer), ldcServer, "(hosting)"))

                            ' Hosting is on but no server is set — an error, not merely an
                            ' unchecked address.
                            If ldcHostEnabled AndAlso String.IsNullOrWhiteSpace(ldcServer) Then
                                ' The enabled value here is always True, since this branch
                                ' requires hosting to be on.
                                issues.Add(New With {.severity = "error", .area = "Live Data Cloud",
                                    .item = ldcInstDisp,
                                    .detail = "Enable Hosting is on, but no server is set.",
                                    .field = "Server", .route = "/ldc", .enabled = ldcHostEnabled})
                            ElseIf Not String.IsNullOrWhiteSpace(ldcServer) AndAlso Not ClassDriverInterfaceRuntime.IsValidDeviceAddress(ldcServer) Then
                                issues.Add(New With {.severity = "error", .area = "Live Data Cloud",
                                    .item = ldcInstDisp,
                                    .detail = "The server address """ & ldcServer & """ is not a valid IP address or hostname — check for a typo (an octet over 255, or a missing/extra part).",
                                    .field = "Server", .route = "/ldc", .enabled = ldcHostEnabled})
                            End If
                        Next
                    End If
                End If
            Catch
                ' skip the LDC address review if the cloud config can't be read
            End Try

            ' Alarm group names referenced by tags' alarm settings; checked against alarm
            ' logging and notification groups below only when the tag review completed
            ' (aggregateSystemHealthCheckVariable), so a skipped review gives no false
            ' "not defined" findings.
            Dim definedAlarmGroups As System.Collections.Generic.HashSet(Of String) = New System.Collections.Generic.HashSet(Of String)(System.StringComparer.Ordinal)
            ' Stays False unless the tag pass reaches its end; the alarm group pass checks nothing
            ' while it is False.
            Dim aggregateSystemHealthCheckVariable As Boolean = False

            ' ── drivers — per driver, via the driver's own review issue lists ────────
            ' Config correctness, Azure setup and environment issues each come from the
            ' driver; every finding carries the driver's Enabled state.
            Try
                ' Drivers are enumerated from the interface manager's table and matched to
                ' runtimes by the same key. A key without a runtime is counted but skipped,
                ' including its Azure and tag checks.
                For Each kvp As System.Collections.Generic.KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                    objectsChecked += 1
                    Dim drvRuntime As ClassDriverInterfaceRuntime = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(kvp.Key)
                    If drvRuntime Is Nothing Then Continue For
                    Dim drvActive As Boolean = drvRuntime.Enabled
                    ' Three issue lists are read per driver: the runtime's configuration issues,
                    ' the interface's Azure issues and the runtime's environment issues. All are
                    ' filed under area Drivers with the driver's Enabled state.
                    For Each f As String() In drvRuntime.GetConfigReviewIssues()
                        If f IsNot Nothing AndAlso f.Length >= 2 Then
                            Dim fLink As String = If(f.Length >= 3, f(2), "")
                            issues.Add(New With {.severity = f(0), .area = "Drivers",
                                .item = kvp.Key, .detail = f(1),
                                .field = fLink, .route = "/drivers", .enabled = drvActive})
                        End If
                    Next

                    ' the driver's Azure communication setup review
                    Dim azDrv As ClassDriverInterface = TryCast(kvp.Value, ClassDriverInterface)
                    ' TryCast yields Nothing for any interface that isn't a ClassDriverInterface,
                    ' so those drivers have no Azure findings.
                    If azDrv IsNot Nothing Then
                        For Each f As String() In azDrv.GetAzureReviewIssues()
                            If f IsNot Nothing AndAlso f.Length >= 2 Then
                                Dim fLink As String = If(f.Length >= 3, f(2), "")
                                issues.Add(New With {.severity = f(0), .area = "Drivers",
                                    .item = kvp.Key, .detail = f(1),
                                    .field = fLink, .route = "/drivers", .enabled = drvActive})
                            End If
                        Next
                    End If

                    ' environment issues the driver's own config can't show
                    For Each envFnd As String() In drvRuntime.GetEnvironmentIssues()
                        ' Guarded like the other lists; a third element becomes the field.
                        If envFnd IsNot Nothing AndAlso envFnd.Length >= 2 Then
                            Dim envLink As String = If(envFnd.Length >= 3, envFnd(2), "")
                            issues.Add(New With {.severity = envFnd(0), .area = "Drivers",
                                .item = kvp.Key, .detail = envFnd(1),
                                .field = envLink, .route = "/drivers", .enabled = drvActive})
                        End If
                    Next

                    ' every tag a driver's settings reference must exist.
                    AddTagRefFindings(issues, allTagNames, drvRuntime.GetActiveTagReferences(), "Drivers", kvp.Key, "/drivers", drvActive)
                Next
            Catch
                ' driver enumeration can fail in edge cases; don't break the whole review
            End Try

            ' ── tags (tag definitions: calculation references, driver references) ────
            Try
                ' Source names are compared with the enum value's ToString, ignoring case. Only
                ' tags whose ParameterSource name is in this set go through the driver checks.
                Dim driverBackedParmSources As New System.Collections.Generic.HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase) From {
                    "Modbus", "ABLogix", "ABSmart", "ABClassic", "Siemens", "MQTT", "OPCUA", "SparkplugB", "Kafka", "AzureIoT",
                    "AWSIoTGateway", "CANBus", "OPTO", "DNP", "Beckhoff", "MTConnect", "GPIO", "Database", "BACnet"}
                ' Driver names match case-insensitively here, unlike tag and alarm group names,
                ' which are compared ordinally.
                Dim configuredDriverNames As New System.Collections.Generic.HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
                For Each kvp As System.Collections.Generic.KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                    configuredDriverNames.Add(kvp.Key)
                Next

                ' Tag names come through the secured call with the session's credentials. A null
                ' result skips the whole tag pass and leaves the alarm group flag False.
                Dim tagNames() As String = OASTags.SecureGetTagNames(session.Username, session.CryptPassword, "", True, False, False)
                If tagNames IsNot Nothing Then
                    ' Very large tag configurations are skipped to keep the review fast.
                    If tagNames.Length > 10000 Then
                        issues.Add(New With {.severity = "warning", .area = "Tags",
                            .item = "(" & tagNames.Length.ToString() & " tags)",
                            .detail = "Too many tags to check driver references in this review — skipped.",
                            .route = "/tags"})
                    Else
                        Dim tagsReferencingDriverCount As New System.Collections.Generic.Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
                        For Each tagName As String In tagNames
                            ' Each tag is fetched through its ".Value" path. A tag that can't be
                            ' fetched contributes nothing, not even its alarm group.
                            Dim tags_tag As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(tagName & ".Value", False, True)
                            If tags_tag Is Nothing Then Continue For
                            ' Alarm groups named by tags are collected before the source filter,
                            ' so every fetched tag contributes, driver-backed or not.
                            If tags_tag.AlarmGroup <> "" Then definedAlarmGroups.Add(tags_tag.AlarmGroup)

                            ' every tag a tag's calculation references must exist. Deduped per tag.
                            Dim flaggedCalcTagRefs As New System.Collections.Generic.HashSet(Of String)(System.StringComparer.Ordinal)
                            ' Calculation references are checked for every fetched tag, before the
                            ' source filter below. Duplicates within one tag give one error.
                            For Each rawCalcTagRef As String In tags_tag.GetCalcReferencedTags()
                                Dim normalCalcTagRef As String = NormalizeTagRef(rawCalcTagRef)
                                If normalCalcTagRef <> "" AndAlso Not TagRefResolves(normalCalcTagRef, allTagNames) AndAlso flaggedCalcTagRefs.Add(normalCalcTagRef) Then
                                    issues.Add(New With {
                                        .severity = "error", .area = "Tags",
                                        .item = tagName,
                                        .detail = "Calculation references tag """ & normalCalcTagRef & """, which is not in the configuration (tag names are case-sensitive).",
                                        .route = "/tags"
                                    })
                                End If
                            Next

                            Dim tagsSourceType As ClassParameter.ParameterSourceType = tags_tag.ParameterSource
                            Dim parmSourceLabel As String = tagsSourceType.ToString()
                            ' Only driver-backed tags pass this point and add to objectsChecked.
                            If Not driverBackedParmSources.Contains(parmSourceLabel) Then Continue For
                            objectsChecked += 1

                            ' A null DriverInterface is treated as empty, and surrounding spaces
                            ' are trimmed before the lookup.
                            Dim tagsDriverName As String = If(tags_tag.DriverInterface, "").Trim()
                            If tagsDriverName = "" Then
                                ' bound to a driver data source, but nothing feeds it
                                issues.Add(New With {
                                    .severity = "error", .area = "Tags",
                                    .item = tagName,
                                    .detail = "Has a driver data source but no Driver Interface is assigned.",
                                    .route = "/tags"
                                })
                                ' Keeps an unassigned tag out of the existence check and the
                                ' per-driver count.
                                Continue For
                            End If

                            ' verify it exists
                            If Not configuredDriverNames.Contains(tagsDriverName) Then
                                ' A tag naming an unknown driver is reported and not counted, so
                                ' it can't later raise a disabled-driver warning.
                                issues.Add(New With {
                                    .severity = "error", .area = "Tags",
                                    .item = tagName,
                                    .detail = "References driver """ & tagsDriverName & """, which is not configured.",
                                    .route = "/tags"
                                })
                                Continue For
                            End If

                            ' count the reference
                            If tagsReferencingDriverCount.ContainsKey(tagsDriverName) Then
                                ' Counts tags per driver name. Because the dictionary ignores
                                ' case, "Drv1" and "DRV1" share one count.
                                tagsReferencingDriverCount(tagsDriverName) += 1
                            Else
                                tagsReferencingDriverCount(tagsDriverName) = 1
                            End If
                        Next

                        ' a disabled driver that tags still reference leaves those tags at Bad quality
                        For Each driverRef As System.Collections.Generic.KeyValuePair(Of String, Integer) In tagsReferencingDriverCount
                            Try
                                ' Each counted driver is looked up again inside its own Try, so a
                                ' failed lookup skips just that driver.
                                Dim runtimeDriver As ClassDriverInterfaceRuntime = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(driverRef.Key)
                                ' Only a UI status of exactly "disabled" triggers the warning. The
                                ' count picks the wording: 1 gives "1 tag", 3 gives "3 tags".
                                If runtimeDriver IsNot Nothing AndAlso runtimeDriver.GetUIStatus() = "disabled" Then
                                    issues.Add(New With {.severity = "warning", .area = "Drivers",
                                        .item = driverRef.Key,
                                        .detail = "Is disabled, but " & driverRef.Value.ToString() & " tag" & If(driverRef.Value = 1, "", "s") & " reference it — those tags will read Bad quality.",
                                        .route = "/drivers"})
                                End If
                            Catch
                                ' runtime lookup failed for one driver — skip its check
                            End Try
                        Next
                        ' Set only after both loops finish, so an exception anywhere in the tag
                        ' pass leaves it False.
                        aggregateSystemHealthCheckVariable = True
                    End If
                End If
            Catch
                ' tag enumeration/path resolution failure is non-fatal for the review pass
            End Try

            ' ── alarm groups referenced by alarm logging / notifications ─────────────
            ' Defined groups are the alarm configuration's groups plus the groups named
            ' by tags' alarm settings; a referenced group outside that set never matches.
            Try
                If aggregateSystemHealthCheckVariable Then
                    ' A new set is built from the tag-named groups, so groups added from the alarm
                    ' configuration leave definedAlarmGroups unchanged.
                    Dim knownAlarmGroups As New System.Collections.Generic.HashSet(Of String)(definedAlarmGroups, System.StringComparer.Ordinal)
                    Dim allGroups() As String = OASAlarms.SecureGetAllAlarmGroups(session.Username, session.CryptPassword, False)
                    ' The group list is read as a status in element 0 and group names from element
                    ' 1 on. For example, {"Success", "A", "B"} gives grpTotal 2 and adds A and B.
                    ' Empty names are skipped.
                    If allGroups IsNot Nothing AndAlso allGroups.Length >= 1 AndAlso allGroups(0) = "Success" Then
                        Dim grpTotal As Integer = allGroups.Length - 1
                        For grpIdx As Integer = 1 To grpTotal
                            If Not String.IsNullOrEmpty(allGroups(grpIdx)) Then knownAlarmGroups.Add(allGroups(grpIdx))
                        Next
                    End If
                    ' With no known groups at all, no reference is checked, so nothing is reported
                    ' as undefined.
                    If knownAlarmGroups.Count > 0 Then
                        Dim alarmDBNames() As String = OASAlarmLog.AlarmDBs.GetDBNames()
                        If alarmDBNames IsNot Nothing Then
                            For Each aDBName As String In alarmDBNames
                                Dim alarmDBObj As ClassAlarmDB = OASAlarmLog.AlarmDBs.GetDB(aDBName)
                                If alarmDBObj Is Nothing Then Continue For
                                ' Comparison is ordinal, so "Line1" and "line1" are different
                                ' groups. An empty group name is never flagged.
                                For Each grpName As String In alarmDBObj.AlarmGroups
                                    If Not String.IsNullOrEmpty(grpName) AndAlso Not knownAlarmGroups.Contains(grpName) Then
                                        issues.Add(New With {.severity = "error", .area = "Alarm Logging",
                                            .item = aDBName,
                                            .detail = "References alarm group """ & grpName & """, which is not defined (alarm group names are case-sensitive).",
                                            .route = "/alarmlogging", .enabled = alarmDBObj.LoggingActive})
                                    End If
                                Next
                            Next
                        End If
                        ' Notifications get the same check against the same known set, reporting
                        ' under their own area and page.
                        Dim notifNames() As String = OASAlarmNotification.AlarmNotifications.GetNotificationNames()
                        If notifNames IsNot Nothing Then
                            For Each notifName As String In notifNames
                                Dim notifObj As ClassAlarmNotification = OASAlarmNotification.AlarmNotifications.GetNotification(notifName)
                                If notifObj Is Nothing Then Continue For
                                For Each grpName As String In notifObj.AlarmGroups
                                    If Not String.IsNullOrEmpty(grpName) AndAlso Not knownAlarmGroups.Contains(grpName) Then
                                        issues.Add(New With {.severity = "error", .area = "Alarm Notification",
                                            .item = notifName,
                                            .detail = "References alarm group """ & grpName & """, which is not defined (alarm group names are case-sensitive).",
                                            .route = "/alarmnotification", .enabled = notifObj.NotificationActive})
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            Catch
                ' alarm group review failure is non-fatal to the rest of the config review
            End Try

            ' ── logging-connectivity near-duplicate server/db (string compare) ───────
            ' A logging group with an active system error whose server or database name is
            ' one or two edits away from one used by a healthy group is most likely a typo.
            Try
                ' Holds one row per logging group that has a server or database name, from both
                ' data logging and alarm logging. Each row also records the page, the area label
                ' and whether the group has an active system error.
                Dim connRows As New System.Collections.Generic.List(Of (id As String, page As String, domain As String, server As String, database As String, hasError As Boolean))
                Dim connDBNames() As String = OASDataLog.DBs.GetDBNames()
                If connDBNames IsNot Nothing Then
                    For Each dbn As String In connDBNames
                        Dim connDB As ClassDB = OASDataLog.DBs.GetDB(dbn)
                        If connDB Is Nothing Then Continue For
                        ' Groups with both names empty are left out, so they are neither compared
                        ' nor used as healthy references.
                        If connDB.CfgDBServerName <> "" OrElse connDB.CfgDatabaseName <> "" Then
                            connRows.Add((dbn, "/datalogging", "Data Logging", connDB.CfgDBServerName, connDB.CfgDatabaseName, OASLogs.HasActiveSystemError("DataLog", dbn)))
                        End If
                    Next
                End If
                Dim connAlarmDBNames() As String = OASAlarmLog.AlarmDBs.GetDBNames()
                If connAlarmDBNames IsNot Nothing Then
                    For Each adbn As String In connAlarmDBNames
                        Dim connADB As ClassAlarmDB = OASAlarmLog.AlarmDBs.GetDB(adbn)
                        If connADB Is Nothing Then Continue For
                        If connADB.CfgDBServerName <> "" OrElse connADB.CfgDatabaseName <> "" Then
                            connRows.Add((adbn, "/alarmlogging", "Alarm Logging", connADB.CfgDBServerName, connADB.CfgDatabaseName, OASLogs.HasActiveSystemError("AlarmLog", adbn)))
                        End If
                    Next
                End If

                ' Only rows with an active error are tested, and only rows without one serve as
                ' comparisons. A row is never compared with itself, because the two flags must
                ' differ.
                For Each failingRow In connRows
                    If Not failingRow.hasError Then Continue For
                    Dim closestServer As String = ""
                    ' 99 means no comparison was made. It stays 99 when no healthy row has a
                    ' different, non-empty name, and then fails the 1-to-2 test below.
                    Dim closestServerDist As Integer = 99
                    Dim closestDatabase As String = ""
                    Dim closestDatabaseDist As Integer = 99
                    For Each healthyRow In connRows
                        If healthyRow.hasError Then Continue For
                        ' Blank names and exact matches are skipped, so a failing group on the
                        ' same server as a healthy one is only compared on its database name.
                        If failingRow.server <> "" AndAlso healthyRow.server <> "" AndAlso failingRow.server <> healthyRow.server Then
                            Dim serverDist As Integer = LevDist(failingRow.server, healthyRow.server)
                            ' Strict less-than keeps the first healthy row among equal distances.
                            ' For example, distances 4, then 2, then 2 keep the first row at
                            ' distance 2.
                            If serverDist < closestServerDist Then
                                closestServerDist = serverDist
                                closestServer = healthyRow.server
                            End If
                        End If
                        If failingRow.database <> "" AndAlso healthyRow.database <> "" AndAlso failingRow.database <> healthyRow.database Then
                            Dim databaseDist As Integer = LevDist(failingRow.database, healthyRow.database)
                            If databaseDist < closestDatabaseDist Then
                                closestDatabaseDist = databaseDist
                                closestDatabase = healthyRow.database
                            End If
                        End If
                    Next
                    ' Only a closest distance of 1 or 2 produces a warning; 3 or more, or the 99
                    ' default, gives none. Server and database are judged independently, so one
                    ' group can get both warnings.
                    If closestServerDist >= 1 AndAlso closestServerDist <= 2 Then
                        issues.Add(New With {.severity = "warning", .area = failingRow.domain,
                            .item = failingRow.id,
                            .detail = "Database server """ & failingRow.server & """ is very similar to """ & closestServer & """ used by a healthy group — possible typo?",
                            .route = failingRow.page})
                    End If
                    If closestDatabaseDist >= 1 AndAlso closestDatabaseDist <= 2 Then
                        issues.Add(New With {.severity = "warning", .area = failingRow.domain,
                            .item = failingRow.id,
                            .detail = "Database name """ & failingRow.database & """ is very similar to """ & closestDatabase & """ used by a healthy group — possible typo?",
                            .route = failingRow.page})
                    End If
                Next
            Catch
                ' logging-connectivity review is non-fatal to the rest of the config review
            End Try
        Catch
            ' a review failure still returns the findings gathered so far
        End Try

        ' Returns 200 with itemsChecked and the findings list whenever the session has a username,
        ' even when some areas failed and were skipped.
        Return New OkObjectResult(New With {.itemsChecked = objectsChecked, .findings = issues})
    End Function

#End Region

End Class
End Namespace
