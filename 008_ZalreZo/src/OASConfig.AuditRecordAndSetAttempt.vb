Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Partial Friend Class OASConfig

    ' ── Property value masking rules (compliance — plaintext leak risk) ──
    '
    ' Any OASConfig property whose value holds a plaintext secret (see
    ' IsSensitiveProperty) is masked with SENSITIVE_REDACTION in audit trail
    ' values, so the raw secret never reaches AuditEntry.AfterValue/BeforeValue.

    ''' <summary>
    ''' @Description(A flat, fixed list of the OASConfig configuration types that can be displayed.)
    ''' </summary>
    ''' <returns>A listing of the OASConfig ConfigTypes (flat list).</returns>
    Private Shared Function localGetListConfigTypes() As String()

        Dim lst As New List(Of Object)

        'Data Acquisition
        lst.Add("Tags")
        lst.Add("Drivers")
        lst.Add("Universal Drivers")

        'Data Forwarding
        lst.Add("Data Logging")
        lst.Add("Alarm Logging")
        lst.Add("Alarm Notification")
        lst.Add("Alarm And Event OPC Servers")
        lst.Add("Reports")
        lst.Add("Recipes")
        lst.Add("Excel")

        'Data Sharing
        lst.Add("Live Data Cloud")
        lst.Add("UDP Broadcast")
        lst.Add("UDP Receive")

        'System
        lst.Add("Security")
        lst.Add("Users")
        lst.Add("Options")
        lst.Add("System Status")
        lst.Add("System Errors")
        lst.Add("License")
        lst.Add("Get a Quote")

        'Audit
        lst.Add("Audit Trail")

        ' Cast(Of String) succeeds because every item added is a String. The array keeps the order
        ' of the Add calls.
        Return lst.Cast(Of String)().ToArray()

    End Function

    ' ── Recently-added guard ────────────────────────────────────────────
    ' Track (targetType, targetName) pairs that were added within the last
    ' 30 seconds. A Set* call on such a pair records one "Initial property
    ' values" row instead of per-property change rows.

    ' ── Deferred add ────────────────────────────────────────────────────
    ' EmitSetAttempt(... adding:=True) stashes a DeferredAddRow for the
    ' current thread. ConfirmOrDropDeferredAdd emits the AuditOp.Add
    ' completion row on success and drops the stash otherwise.

    Private Shared Sub MarkRecentlyAdded(ByVal targetType As String, ByVal targetName As String)
        ' Records with an empty name are never tracked, so WasRecentlyAdded always returns False
        ' for them.
        If String.IsNullOrEmpty(targetName) Then Return
        SyncLock s_recentlyAddedLock
            s_recentlyAddedTags(RecentlyAddedKey(targetType, targetName)) = DateTime.UtcNow
            ' Expired entries are swept only once the map exceeds 200 keys. The 60-second cutoff
            ' is wider than the 30-second window, so entries aged 30 to 60 seconds stay until read
            ' but already report False.
            If s_recentlyAddedTags.Count > 200 Then
                ' Sweep expired entries
                Dim cutoff = DateTime.UtcNow.AddSeconds(-60)
                Dim expired = (From kvp In s_recentlyAddedTags Where kvp.Value < cutoff Select kvp.Key).ToList
                For Each k In expired
                    s_recentlyAddedTags.Remove(k)
                Next
            End If
        End SyncLock
    End Sub
    Private Shared Function WasRecentlyAdded(ByVal targetType As String, ByVal targetName As String) As Boolean
        If String.IsNullOrEmpty(targetName) Then Return False
        SyncLock s_recentlyAddedLock
            Dim addedAt As DateTime
            If s_recentlyAddedTags.TryGetValue(RecentlyAddedKey(targetType, targetName), addedAt) Then
                If (DateTime.UtcNow - addedAt).TotalSeconds <= RECENT_ADD_WINDOW_SECONDS Then Return True
                ' A stale entry is removed when read, keeping the map small between sweeps.
                s_recentlyAddedTags.Remove(RecentlyAddedKey(targetType, targetName))
            End If
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Stash a DeferredAddRow for the current thread.
    ''' </summary>
    Private Shared Sub StashDeferredAddRow(ByVal secUser As String, ByVal hint As AuditSource, ByVal configType As String, ByVal name As String, ByVal description As String)
        ' Replaces any row already stashed on this thread.
        s_deferredAdd = New DeferredAddRow() With {
            .User = secUser, .Hint = hint,
            .ConfigType = configType, .Name = name, .Description = description}
    End Sub

    ''' <summary>
    ''' Emit the AuditOp.Add completion row if success is True and
    ''' a DeferredAddRow is stashed. Otherwise drop the stash silently.
    ''' </summary>
    ''' <param name="success">True if the Save completed without cancel.</param>
    Friend Shared Sub ConfirmOrDropDeferredAdd(ByVal success As Boolean)
        ' The stash is thread-static, so confirmation only sees a row stashed on this same thread.
        ' It is cleared before the success check so each stash is consumed at most once.
        Dim row = s_deferredAdd
        s_deferredAdd = Nothing
        If row Is Nothing Then Return
        If success Then
            BuildAndRecord(row.User, row.Hint, AuditOp.Add, row.ConfigType, row.Name,
    row.Description, "", "", AuditCategory.ConfigCrud)
            ' Marking after the Add row means a Set* on the same record within 30 seconds records
            ' one "Initial property values" row instead of per-property changes.
            MarkRecentlyAdded(row.ConfigType, row.Name)
        End If
        ' Cancelled: silent drop. No audit trace; the attempt rows stand on their own.
    End Sub
    ''' <summary>The map key of a record: the config type "Tags" and the type "Tag" share one key.</summary>
    Private Shared Function RecentlyAddedKey(ByVal targetType As String, ByVal targetName As String) As String
        Return If(targetType = "Tags", "Tag", targetType) & "|" & targetName
    End Function
    Private Shared Sub ClearRecentlyAdded(ByVal targetType As String, ByVal targetName As String)
        If String.IsNullOrEmpty(targetName) Then Return
        SyncLock s_recentlyAddedLock
            s_recentlyAddedTags.Remove(RecentlyAddedKey(targetType, targetName))
        End SyncLock
    End Sub

    ' ── Audit suppression ───────────────────────────────────────────────
    ' Wrap a save in BeginAuditSuppression/EndAuditSuppression to drop its
    ' individual audit entries (unless bypassSuppression is set).

    Friend Shared Sub BeginAuditSuppression()
        Threading.Interlocked.Increment(s_suppressDepth)
        ' Safety: auto-expire after 60 seconds in case of unbalanced Begin/End
        Threading.Interlocked.Exchange(s_suppressUntilTicks, DateTime.UtcNow.AddSeconds(60).Ticks)
    End Sub

    ''' <summary>Pop the suppression depth by one (balanced with BeginAuditSuppression); clamps at zero to absorb unbalanced pops.</summary>
    Friend Shared Sub EndAuditSuppression()
        ' Clamping means one extra End cannot leave the depth negative and cancel the next Begin.
        If Threading.Interlocked.Decrement(s_suppressDepth) < 0 Then
            Threading.Interlocked.Exchange(s_suppressDepth, 0)
        End If
    End Sub

    ''' <summary>True while audit suppression is active (honors the 60s safety timeout).</summary>
    Private Shared Function AuditSuppressed() As Boolean
        ' Suppression state is shared by all threads, so a Begin on one thread mutes non-bypassed
        ' entries from every thread until the matching End or the timeout.
        If s_suppressDepth <= 0 Then Return False
        ' Safety timeout
        If DateTime.UtcNow.Ticks > Threading.Interlocked.Read(s_suppressUntilTicks) Then
            ' On timeout the depth is reset to zero, so later End calls fall to the clamp instead
            ' of going negative.
            Threading.Interlocked.Exchange(s_suppressDepth, 0)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Build an AuditEntry and record it, honoring the suppression guard and
    ''' the AuditOptions flag of its category. AlwaysOn entries are forced.
    ''' </summary>
    Private Shared Sub BuildAndRecord(ByVal secUser As String, ByVal sourceHint As AuditSource, ByVal op As AuditOp,
                                      ByVal targetType As String, ByVal targetName As String, ByVal description As String,
                                      Optional ByVal beforeValue As String = "", Optional ByVal afterValue As String = "",
                                      Optional ByVal category As AuditCategory = AuditCategory.ConfigCrud,
                                      Optional ByVal bypassSuppression As Boolean = False)
        ' Any failure while building or recording is swallowed, so auditing never throws into the
        ' caller's save path.
        Try
            ' bypassSuppression skips only this guard; the category flags below still apply.
            ' AlwaysOn entries skip the flags but are still muted by suppression unless
            ' bypassSuppression is set.
            If Not bypassSuppression AndAlso AuditSuppressed() Then Return
            If category <> AuditCategory.AlwaysOn Then
                ' Categories not listed here are recorded without any option check.
                Select Case category
                    Case AuditCategory.ConfigCrud
                        If Not AuditOptions.AuditConfigCrud Then Return
                    Case AuditCategory.SaveLoad
                        If Not AuditOptions.AuditSaveLoad Then Return
                    Case AuditCategory.CsvImport
                        If Not AuditOptions.AuditCsvImport Then Return
                    Case AuditCategory.CsvExport
                        If Not AuditOptions.AuditCsvExport Then Return
                    Case AuditCategory.TagValueWrite
                        If Not AuditOptions.AuditTagValueWrites Then Return
                    Case AuditCategory.Lifecycle
                        If Not AuditOptions.AuditEngineLifecycle Then Return
                End Select
            End If
            ' NetworkNode is always "localhost". The remote host and client IP come from the
            ' thread's AuditContext.
            Dim entry As New AuditEntry() With {
                .TimestampUtcTicks = DateTime.UtcNow.Ticks,
                .User = SafeUser(secUser),
                .Source = ResolveSource(sourceHint),
                .NetworkNode = "localhost",
                .RemoteSCADAHost = AuditContext.RemoteSCADAHost,
                .Operation = op,
                .TargetType = SafeConfigType(targetType),
                .TargetName = If(targetName, ""),
                .Description = If(description, ""),
                .BeforeValue = If(beforeValue, ""),
                .AfterValue = If(afterValue, ""),
                .ClientIP = AuditContext.ClientIp}
            If category = AuditCategory.AlwaysOn Then
                AuditTrail.RecordEntryForced(entry)
            Else
                AuditTrail.RecordEntry(entry)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resolve the originating AuditSource from the thread-local AuditContext,
    ''' with DotNetAPI as the fallback when no context flag is set.
    ''' </summary>
    Friend Shared Function CurrentSource() As AuditSource
        Return ResolveSource(AuditSource.DotNetAPI)
    End Function

    ''' <summary>
    ''' Pick the source indicated by the thread-local AuditContext flags, in the
    ''' order WebConfig, REST, LDC, ConfigApp; otherwise return the hint.
    ''' </summary>
    Private Shared Function ResolveSource(ByVal hint As AuditSource) As AuditSource
        ' The first set flag wins, so a thread flagged for both WebConfig and REST is recorded as
        ' WebConfig. The hint is used only when no flag is set.
        If AuditContext.IsWebConfig Then Return AuditSource.WebConfig
        If AuditContext.IsRest Then Return AuditSource.REST
        If AuditContext.IsLDC Then Return AuditSource.LDC
        If AuditContext.IsConfigApp Then Return AuditSource.ConfigApp
        Return hint
    End Function

    ''' <summary>
    ''' fromConfigApp only chooses the fallback hint; AuditContext flags still override it in
    ''' ResolveSource.
    ''' </summary>
    Private Shared Function HintFromConfigAppFlag(ByVal fromConfigApp As Boolean) As AuditSource
        ' Map a fromConfigApp flag to its hint source.
        If fromConfigApp Then Return AuditSource.ConfigApp
        Return AuditSource.DotNetAPI
    End Function

    ''' <summary>
    ''' Record the AlwaysOn meta-row for a change of the audit options, using
    ''' the description the caller has built.
    ''' </summary>
    Friend Shared Sub RecordAuditOptionsMetaRow(ByVal secUser As String,
                                                 ByVal description As String,
                                                 ByVal fromConfigApp As Boolean)
        Dim hintSource = HintFromConfigAppFlag(fromConfigApp)
        BuildAndRecord(secUser, hintSource, AuditOp.Update, "Audit Options", "",
                       description, , , AuditCategory.AlwaysOn)
    End Sub

    Private Shared Function SafeUser(ByVal name As String) As String
        ' An empty user is recorded as "<unknown>" so the User field is never blank.
        If String.IsNullOrEmpty(name) Then Return "<unknown>"
        Return name
    End Function

    Private Shared Function SafeConfigType(ByVal ct As String) As String
        If String.IsNullOrEmpty(ct) Then Return "<unknown>"
        Return ct
    End Function

    Private Shared Function SampleNames(ByVal names As String()) As String
        If names Is Nothing OrElse names.Length = 0 Then Return ""
        Dim maxShow As Integer = Math.Min(names.Length, AUDIT_NAME_SAMPLE_MAX)
        Dim sample As String = String.Join(", ", names, 0, maxShow)
        If names.Length > maxShow Then
            ' For example, five names give "a, b, c, …+2".
            sample &= $", …+{names.Length - maxShow}"
        End If
        Return sample
    End Function
    ''' <summary>Record the audit rows of a Set* call: per-property changes against the stored snapshot, an initial-values row after a recent add, or a stashed Add row when adding.</summary>
    ''' <param name="secUserName">The web-login username responsible for the change (forwarded to the audit trail).</param>
    ''' <param name="secPasswordEncrypted">The encrypted password paired with the web-login username (required for snapshot reads).</param>
    ''' <param name="fromConfigApp">True when invoked by the OAS ConfigApp itself (picks the ConfigApp hint when no explicit context flag is set).</param>
    ''' <param name="configType">ConfigType of the parent-form record (e.g. "Drivers", "Tags") — used to locate the record for reading field values.</param>
    ''' <param name="itemName">Name of the parent-form record.</param>
    ''' <param name="itemNames">Parallel array of property names being set (index-aligned with newValues).</param>
    ''' <param name="newValues">Parallel array of the values the setter is writing (index-aligned with itemNames).</param>
    ''' <param name="changedPropertyNames">Pre-filtered OASConfigItem property names that changed relative to the parent ItemForm's _Value collection (empty array means "no filter — emit all provided names"). </param>
    ''' <param name="adding">True when the record is being added; the Add row is stashed until ConfirmOrDropDeferredAdd.</param>
    Friend Shared Sub EmitSetAttempt(ByVal secUserName As String, ByVal secPasswordEncrypted As String,
                                     ByVal fromConfigApp As Boolean, ByVal configType As String,
                                     ByVal itemName As String, ByVal itemNames As String(),
                                     ByVal newValues As Object(), ByVal changedPropertyNames As String(),
                                     Optional ByVal adding As Boolean = False)
        Dim names As String() = If(itemNames, Array.Empty(Of String)())
        Dim values As Object() = If(newValues, Array.Empty(Of Object)())
        Dim changed As String() = If(changedPropertyNames, Array.Empty(Of String)())
        Dim target As String = If(itemName, "")
        Dim hintSource As AuditSource = HintFromConfigAppFlag(fromConfigApp)
        ' Any row stashed earlier on this thread and not yet confirmed is dropped here.
        ' ConfirmOrDropDeferredAdd must therefore run after each adding call and before the next
        ' Set* call on the same thread.
        s_deferredAdd = Nothing

        If adding Then
            Dim sb As New StringBuilder()
            Dim addCount As Integer = names.Length
            ' Only index pairs present in both arrays are used; surplus names or values are
            ' ignored.
            If values.Length < addCount Then addCount = values.Length
            Dim addFilter As HashSet(Of String) = Nothing
            ' An empty filter means every named property is listed. Matching is ordinal, so names
            ' must match case exactly.
            If changed.Length > 0 Then
                addFilter = New HashSet(Of String)(changed, StringComparer.Ordinal)
            End If
            Dim shown As Integer = 0
            For i As Integer = 0 To addCount - 1
                Dim propName As String = names(i)
                If String.IsNullOrEmpty(propName) Then Continue For
                If addFilter IsNot Nothing AndAlso Not addFilter.Contains(propName) Then Continue For
                ' Sensitive values are masked in the stashed description too.
                Dim shownValue As String = If(IsSensitiveProperty(propName), SENSITIVE_REDACTION, FormatPropertyValue(values(i)))
                If sb.Length > 0 Then sb.Append("; ")
                sb.Append(propName & "=" & shownValue)
                shown += 1
                ' At most 32 properties go into the description. The "more" count is the remaining
                ' index positions, including empty or filtered-out names. For example, 50 paired
                ' entries with the 32nd shown at index 31 give "…(18 more)".
                If shown >= 32 Then
                    sb.Append("; …(" & (addCount - i - 1).ToString() & " more)")
                    Exit For
                End If
            Next
            Dim addDescription As String = "Add " & SafeConfigType(configType) & If(target.Length > 0, ": " & target, "") & If(sb.Length > 0, " — " & sb.ToString(), "")
            StashDeferredAddRow(secUserName, hintSource, configType, target, addDescription)
            ' Nothing is recorded yet. The Add row appears only if ConfirmOrDropDeferredAdd is
            ' later called with success True.
            Return
        End If

        Dim skipRecentCheck As Boolean = False
        Dim semanticEmitted As Boolean = False

        If changed.Length > 0 Then
            Dim snapshot As Dictionary(Of String, Object) = TryGetSnapshotFor(configType, target, secUserName, secPasswordEncrypted)
            Dim changedFilter As New HashSet(Of String)(changed, StringComparer.Ordinal)
            Dim changedCount As Integer = names.Length
            If values.Length < changedCount Then changedCount = values.Length
            Dim changedEmitted As Integer = 0
            For i As Integer = 0 To changedCount - 1
                Dim propName As String = names(i)
                If String.IsNullOrEmpty(propName) OrElse Not changedFilter.Contains(propName) Then Continue For
                Dim newText As String = FormatPropertyValue(values(i))
                Dim oldText As String = ""
                Dim haveOld As Boolean = False
                Dim oldValue As Object = Nothing
                ' With no snapshot or no stored key, haveOld stays False and the row shows
                ' "<missing-from-snapshot>" as the before value.
                If snapshot IsNot Nothing AndAlso TryLookupSnapshotKey(snapshot, propName, oldValue) Then
                    oldText = FormatPropertyValue(oldValue)
                    haveOld = True
                End If
                If haveOld AndAlso String.Equals(oldText, newText, StringComparison.Ordinal) Then Continue For
                ' Two values that both count as empty are not logged as a change, even when their
                ' text differs.
                If haveOld AndAlso IsEffectivelyEmpty(oldText) AndAlso IsEffectivelyEmpty(newText) Then Continue For
                ' Runtime-filled tag values absent from the snapshot are not logged, since there
                ' is no stored value to compare.
                If Not haveOld AndAlso IsRuntimeInitProperty(propName) Then Continue For
                If haveOld AndAlso TryEmitSemanticCollectionDiff(configType, propName, target, oldValue, values(i), secUserName, hintSource, changedEmitted, False) Then
                    semanticEmitted = True
                Else
                    Dim suffix As String = ""
                    If haveOld Then
                        suffix = SymmetrizeArrayRendering(oldValue, values(i), oldText, newText)
                    End If
                    Dim beforeText As String = If(haveOld, oldText, "<missing-from-snapshot>")
                    Dim afterText As String = newText
                    Dim extra As String = suffix
                    ' Secrets are masked in both values and the suffix is dropped, so nothing
                    ' derived from the raw values reaches the description or the AuditEntry
                    ' fields.
                    If IsSensitiveProperty(propName) Then
                        beforeText = SENSITIVE_REDACTION
                        afterText = SENSITIVE_REDACTION
                        extra = ""
                    End If
                    Dim changeDescription As String = SafeConfigType(configType) & ": " & target & " — " & propName & ": " & beforeText & " → " & afterText & extra
                    BuildAndRecord(secUserName, hintSource, AuditOp.Update, configType, target, changeDescription, beforeText, afterText, AuditCategory.ConfigCrud, False)
                    changedEmitted += 1
                End If
            Next
            ' When the filter produced no row, control skips the recently-added check and falls
            ' through to a full comparison of every provided name against a fresh snapshot read.
            If changedEmitted > 0 OrElse semanticEmitted Then Return
            skipRecentCheck = True
        End If

        If Not skipRecentCheck Then
            ' This check runs only when no changed-property filter was given.
            If WasRecentlyAdded(configType, target) Then
                Dim nonDefault As String = BuildNonDefaultSummary(names, values, 24)
                ' The field count is names.Length, which can exceed the number of name/value pairs
                ' actually used.
                Dim header As String = "Initial property values set on " & SafeConfigType(configType) & If(target.Length > 0, ": " & target, "") & " (" & names.Length.ToString() & " " & If(names.Length = 1, "field", "fields") & ")"
                If nonDefault.Length > 0 Then
                    BuildAndRecord(secUserName, hintSource, AuditOp.Update, configType, target, header & " — non-default: " & nonDefault, "", "", AuditCategory.ConfigCrud, False)
                Else
                    BuildAndRecord(secUserName, hintSource, AuditOp.Update, configType, target, header, "", "", AuditCategory.ConfigCrud, False)
                End If
                Dim initCount As Integer = names.Length
                If values.Length < initCount Then initCount = values.Length
                Dim initEmitted As Integer = 0
                For i As Integer = 0 To initCount - 1
                    Dim propName As String = names(i)
                    If Not String.IsNullOrEmpty(propName) Then
                        ' An empty array stands for the old value. The return value is ignored
                        ' because the header row has already been recorded.
                        TryEmitSemanticCollectionDiff(configType, propName, target, Array.Empty(Of Object)(), values(i), secUserName, hintSource, initEmitted, True)
                    End If
                Next
                ' Cleared so only the first Set* after an add gets the initial-values row; later
                ' calls log per-property changes.
                ClearRecentlyAdded(configType, target)
                Return
            End If
        End If

        Dim current As Dictionary(Of String, Object) = TryGetSnapshotFor(configType, target, secUserName, secPasswordEncrypted)
        ' An empty snapshot is treated like an unavailable one and yields the summary row below.
        If current IsNot Nothing AndAlso current.Count > 0 Then
            Dim emitted As Integer = 0
            Dim count As Integer = names.Length
            If values.Length < count Then count = values.Length
            For i As Integer = 0 To count - 1
                Dim propName As String = names(i)
                If String.IsNullOrEmpty(propName) Then Continue For
                Dim oldValue As Object = Nothing
                ' Unlike the filtered path, a property missing from the snapshot is skipped
                ' silently here.
                If Not TryLookupSnapshotKey(current, propName, oldValue) Then Continue For
                Dim newValue As Object = values(i)
                Dim oldText As String = FormatPropertyValue(oldValue)
                Dim newText As String = FormatPropertyValue(newValue)
                If String.Equals(oldText, newText, StringComparison.Ordinal) Then Continue For
                If IsEffectivelyEmpty(oldText) AndAlso IsEffectivelyEmpty(newText) Then Continue For
                If TryEmitSemanticCollectionDiff(configType, propName, target, oldValue, newValue, secUserName, hintSource, emitted, False) Then
                    semanticEmitted = True
                Else
                    Dim suffix As String = SymmetrizeArrayRendering(oldValue, newValue, oldText, newText)
                    emitted += 1
                    Dim beforeText As String = oldText
                    Dim afterText As String = newText
                    Dim extra As String = suffix
                    If IsSensitiveProperty(propName) Then
                        beforeText = SENSITIVE_REDACTION
                        afterText = SENSITIVE_REDACTION
                        extra = ""
                    End If
                    Dim changeDescription As String = SafeConfigType(configType) & ": " & target & " — " & propName & ": " & beforeText & " → " & afterText & extra
                    BuildAndRecord(secUserName, hintSource, AuditOp.Update, configType, target, changeDescription, beforeText, afterText, AuditCategory.ConfigCrud, False)
                End If
            Next
            ' A save that changed nothing still leaves one row, so the attempt stays traceable.
            If emitted = 0 AndAlso Not semanticEmitted Then
                BuildAndRecord(secUserName, hintSource, AuditOp.Update, configType, target, "Save " & SafeConfigType(configType) & " form" & If(target.Length > 0, ": " & target, "") & " (no property values changed)", "", "", AuditCategory.ConfigCrud, False)
                Return
            End If
        Else
            Dim summary As String = "Save " & SafeConfigType(configType) & " form" & If(target.Length > 0, ": " & target, "") & " (" & names.Length.ToString() & " " & If(names.Length = 1, "field", "fields") & " written; per-property detail unavailable)"
            BuildAndRecord(secUserName, hintSource, AuditOp.Update, configType, target, summary, "", "", AuditCategory.ConfigCrud, False)
        End If
    End Sub

    ''' <summary>Look up a property in a snapshot, retrying with spaces removed from the name.</summary>
    Private Shared Function TryLookupSnapshotKey(ByVal snap As Dictionary(Of String, Object), ByVal propName As String, ByRef value As Object) As Boolean
        If snap Is Nothing OrElse String.IsNullOrEmpty(propName) Then
            value = Nothing
            Return False
        End If
        If snap.TryGetValue(propName, value) Then Return True
        ' For example, "Scan Rate" is retried as "ScanRate" when the spaced key is absent.
        If propName.IndexOf(" "c) >= 0 Then
            Dim compactName As String = propName.Replace(" ", "")
            If snap.TryGetValue(compactName, value) Then Return True
        End If
        value = Nothing
        Return False
    End Function

    ''' <summary>True for tag properties that are filled at runtime rather than configured.</summary>
    Private Shared Function IsRuntimeInitProperty(ByVal propName As String) As Boolean
        If String.IsNullOrEmpty(propName) Then Return False
        Select Case propName
            Case "Value_ActualValue", "Value_Timestamp", "Value_DataQuality"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>Read the stored property values of a record for comparison; Nothing when unavailable.</summary>
    Private Shared Function TryGetSnapshotFor(ByVal configType As String, ByVal name As String, ByVal secUser As String, ByVal secPwd As String) As Dictionary(Of String, Object)
        Try
            ' Only these config types have a snapshot. Any other type, including "Universal
            ' Drivers" or "Excel" from localGetListConfigTypes, yields Nothing and the summary
            ' row. "Live Data Cloud Servers" and "Data Route" match only by these exact strings.
            Select Case configType
                Case "Tags"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return OASTags.GetTagPropertyValueSnapshot(name)
                Case "Drivers"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASDrivers.SecureGetDriverInterfaceProperties(secUser, secPwd, name, 2, False, 2, False, True))
                Case "Data Logging"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASDataLog.SecureGetDB_Parameter_Values(secUser, secPwd, name, 2, False, 2, True))
                Case "Alarm Logging"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASAlarmLog.SecureGetAlarmDB_Parameter_Values(secUser, secPwd, name, 2, False, 2, True))
                Case "Alarm Notification"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASAlarmNotification.SecureGetAlarmNotification_Parameter_Values(secUser, secPwd, name, 2, True, 2, True))
                Case "Alarm And Event OPC Servers"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASAEOPC.SecureGetAEOPCServerProperties(secUser, secPwd, name, 2, 2, True))
                Case "Reports"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASReports.SecureGetReport_Parameter_Values(secUser, secPwd, name, 2, 2, True))
                Case "Recipes"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASRecipes.SecureGetRecipe_Parameter_Values(secUser, secPwd, name, 2, False, 2, True))
                Case "Data Route"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASDataRoute.SecureGetDataRoute_Parameter_Values(secUser, secPwd, name, 2, False, 2, True))
                Case "Live Data Cloud Servers"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASLDC.SecureGetRemoteSCADAHostingProperties(secUser, secPwd, name, 2, 2, True))
                ' UDP Broadcast, UDP Receive and Options are read without a record name, so an
                ' empty name still gets a snapshot.
                Case "UDP Broadcast"
                    Return GenericPropertySnapshot(OASUDPBroadcast.SecureGetUDPBroadcastProperties(secUser, secPwd, 2, False, True))
                Case "UDP Receive"
                    Return GenericPropertySnapshot(OASUDPReceive.SecureGetUDPReceiveProperties(secUser, secPwd, 2, False, True))
                Case "Security"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASSecurity.SecureGetSecurity_Parameter_Values(secUser, secPwd, name, 2, 2, True))
                Case "Users"
                    If String.IsNullOrEmpty(name) Then Return Nothing
                    Return GenericPropertySnapshot(OASUsers.SecureGetUser_Parameter_Values(secUser, secPwd, name, 2, 2, True))
                Case "Options"
                    Return GenericPropertySnapshot(OASOptions.SecureGetOptions(secUser, secPwd, 2, True, False, 2, False, False, True))
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
