Imports System.Collections.Concurrent
Imports System.IO
Imports System.Linq.Expressions
Imports System.Net
Imports System.Reflection
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Partial Friend Class OASConfig
    ' Rendered values for sensitive properties are replaced with this
    ' constant, but the property NAME is kept so operators can see that
    ' the field was populated.

    ' ── Sensitive property name classifier ─────────────────────────────
    ' Authoritative set of property names whose VALUES contain credentials
    ' or other secrets. The set is checked first; the heuristics in
    ' IsSensitiveProperty extend coverage to other names.

    ''' <summary>
    ''' Parse the OAS "Success" multi-chunk read result (Object[] form)
    ''' into a property-name → value dictionary. Two supported shapes:
    '''   (a) idx[1] is an Array of IDataElement (or anonymous wrapper with
    '''       Name + OASValue.GetValue()) — preferred modern shape.
    '''   (b) OASValues present as idx[4] object array alongside
    '''       ComponentProperties as idx[1] string array.
    ''' Falls back to an empty dictionary.
    ''' </summary>
    Private Shared Function GenericPropertySnapshot(ByVal raw As Object) As Dictionary(Of String, Object)
        ' Ordinal keys keep property names case-sensitive, so "Name" and "name" are distinct
        ' entries.
        Dim result As New Dictionary(Of String, Object)(StringComparer.Ordinal)
        Try
            If TypeOf raw Is Object() Then
                Dim outer As Object() = DirectCast(raw, Object())
                ' If CStr cannot convert idx[0], the outer Catch returns an empty dictionary.
                If outer.Length >= 2 AndAlso CStr(outer(0)) = "Success" Then
                    Dim contents As Object = outer(1)
                    ' idx[1] may be an Array of IDataElement objects
                    If TypeOf contents Is Array Then
                        Dim arr As Array = DirectCast(contents, Array)
                        For i As Integer = 0 To arr.Length - 1
                            Dim de As Object = arr.GetValue(i)
                            If de Is Nothing Then Continue For
                            Dim propName As String = Nothing
                            Dim propVal As Object = Nothing
                            Try
                                Dim t As Type = de.GetType()
                                ' NonPublic is included so that internal wrapper types and
                                ' anonymous wrappers are matched as well as IDataElement.
                                Dim np As PropertyInfo = t.GetProperty("Name", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.NonPublic)
                                If np IsNot Nothing Then propName = TryCast(np.GetValue(de, Nothing), String)
                                Dim op As PropertyInfo = t.GetProperty("OASValue", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.NonPublic)
                                If op IsNot Nothing Then
                                    Dim ov As Object = op.GetValue(de, Nothing)
                                    If ov IsNot Nothing Then
                                        ' Type.EmptyTypes selects only the parameterless GetValue
                                        ' overload. Without it, an overloaded GetValue would make
                                        ' GetMethod ambiguous and throw.
                                        Dim gm As MethodInfo = ov.GetType().GetMethod("GetValue", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing)
                                        If gm IsNot Nothing Then propVal = gm.Invoke(ov, Nothing)
                                    End If
                                End If
                            Catch
                                ' ignore and continue
                            End Try
                            ' A later element with the same name overwrites an earlier one.
                            If Not String.IsNullOrEmpty(propName) Then result(propName) = propVal
                        Next
                    End If
                    ' Also consider split form (OASValues at idx[4], ComponentProps at idx[1])
                    If result.Count = 0 AndAlso outer.Length >= 5 Then
                        Dim names As String() = TryCast(outer(1), String())
                        Dim vals As Object() = TryCast(outer(4), Object())
                        If names IsNot Nothing AndAlso vals IsNot Nothing Then
                            ' If the name and value arrays differ in length, the extra entries of
                            ' the longer one are ignored.
                            For i As Integer = 0 To Math.Min(names.Length, vals.Length) - 1
                                If Not String.IsNullOrEmpty(names(i)) Then result(names(i)) = vals(i)
                            Next
                        End If
                    End If
                End If
            End If
        Catch
            ' non-fatal, return whatever we collected
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Build a compact "Prop=Val; Prop=Val" description of every non-empty
    ''' property value, for Add rows where no prior value exists to diff
    ''' against. Empty values ("", False, 0, 0.0, NULL) are skipped.
    ''' Security-critical property VALUES (passwords, tokens, keys,
    ''' secrets) are redacted via IsSensitiveProperty. Values are rendered
    ''' with <see cref="FormatPropertyValue"/>. Output is capped at
    ''' <paramref name="maxItems"/> properties to keep the audit row bounded.
    ''' </summary>
    Private Shared Function BuildNonDefaultSummary(ByVal propNames As String(),
                                                   ByVal values As Object(),
                                                   ByVal maxItems As Integer) As String
        If propNames Is Nothing OrElse values Is Nothing Then Return ""
        Dim n As Integer = propNames.Length
        ' Only pairs present in both arrays are considered.
        If values.Length < n Then n = values.Length
        Dim sb As New Text.StringBuilder()
        Dim emitted As Integer = 0
        For i As Integer = 0 To n - 1
            Dim pn As String = propNames(i)
            If String.IsNullOrEmpty(pn) Then Continue For
            Dim rendered As String
            If IsSensitiveProperty(pn) Then
                ' Skip sensitive properties NOT populated at create time.
                ' On create, credential fields are absent or null — showing
                ' <redacted> for a field that was never set produces noise.
                Dim cred As String = FormatPropertyValue(values(i))
                ' FormatPropertyValue renders Nothing as NULL and an empty string as a pair of
                ' quotes. Either form means the credential was never set, so no row text is
                ' produced for it.
                If cred = """""" OrElse cred = "NULL" OrElse cred = "<null>" Then
                    ' empty credential → skip entirely (do not redact an
                    ' unset credential; a value that is redacted implies
                    ' it has been set).
                    Continue For
                End If
                ' Only the constant is appended. The formatted secret above is used solely for the
                ' emptiness test.
                rendered = SENSITIVE_REDACTION
            Else
                rendered = FormatPropertyValue(values(i))
                ' Skip empty / default Add-context values. Keeps the
                ' summary concise so only meaningful non-default fields
                ' surface.
                If rendered = """""" OrElse rendered = "False" OrElse rendered = "0" _
                   OrElse rendered = "0.0" OrElse rendered = "NULL" _
                   OrElse rendered = "<null>" Then
                    Continue For
                End If
            End If
            If sb.Length > 0 Then sb.Append("; ")
            sb.Append(pn).Append("=").Append(rendered)
            emitted += 1
            ' With maxItems of zero or less, the first emitted item still triggers the exit, so at
            ' most one item is written.
            If emitted >= maxItems Then
                ' This counts the raw remaining indices, including entries that would have been
                ' skipped as empty, so "N more" is an upper bound. Example: n = 10 and the cap is
                ' hit at i = 3, which renders "…(6 more)".
                Dim remaining As Integer = n - i - 1
                If remaining > 0 Then
                    sb.Append("; …(").Append(remaining.ToString()).Append(" more)")
                End If
                Exit For
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Heuristic: does this property name LIKELY hold a secret (password,
    ''' token, key, passphrase)? Layered on top of s_sensitivePropertyNames:
    '''   1. Explicit list lookup — always wins.
    '''   2. Name-shape heuristic — case-insensitive match on common secret
    '''      keywords (password, secret, token, privatekey, sharedaccesskey,
    '''      apikey, clientsecret, passphrase, or a name ending in accesskey
    '''      or secretkey). Names starting with the word use, require, has,
    '''      show, auto, is or enable are treated as toggles and never flagged.
    ''' </summary>
    Private Shared Function IsSensitiveProperty(ByVal propName As String) As Boolean
        If String.IsNullOrEmpty(propName) Then Return False
        ' The explicit set is consulted before the toggle exclusion, so a listed name is sensitive
        ' whatever its prefix.
        If s_sensitivePropertyNames.Contains(propName) Then Return True
        Dim lower As String = propName.ToLowerInvariant()
        ' Exclude boolean/toggle-style names up front.
        If StartsWithToggleWord(propName, "use") OrElse StartsWithToggleWord(propName, "require") _
           OrElse StartsWithToggleWord(propName, "has") OrElse StartsWithToggleWord(propName, "show") _
           OrElse StartsWithToggleWord(propName, "auto") OrElse StartsWithToggleWord(propName, "is") _
           OrElse StartsWithToggleWord(propName, "enable") Then
            ' The prefix must be a whole word (followed by an uppercase letter), so names such as
            ' "UserPassword" or "IssuerSecret" still reach the keyword test below.
            Return False
        End If
        ' Substring hit on any secret keyword → sensitive.
        If lower.Contains("password") OrElse lower.Contains("secret") _
           OrElse lower.Contains("token") OrElse lower.Contains("privatekey") _
           OrElse lower.Contains("sharedaccesskey") OrElse lower.Contains("apikey") _
           OrElse lower.Contains("clientsecret") OrElse lower.EndsWith("accesskey") _
           OrElse lower.EndsWith("secretkey") OrElse lower.Contains("passphrase") Then
            Return True
        End If
        Return False
    End Function

    Private Shared Function StartsWithToggleWord(name As String, prefix As String) As Boolean
        If name.Length <= prefix.Length Then Return False
        If Not name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return False
        Return Char.IsUpper(name(prefix.Length))
    End Function

    ''' <summary>
    ''' Translate an internal enum-member identifier back to the UI-visible
    ''' form the operator sees in the dropdown: "_x_" becomes a space and
    ''' "_y_" becomes a hyphen.
    ''' Example: "_x_20_x_seconds" → " 20 seconds"
    '''          "_y_5_y_seconds" → "-5-seconds"
    ''' </summary>
    Private Shared Function NormalizeEnumIdent(s As String) As String
        If String.IsNullOrEmpty(s) Then Return s
        ' Order matters: "_x_" is replaced before "_y_". For example, "_x_y_" becomes " y_",
        ' whereas the reverse order would give "_x-".
        If s.IndexOf("_x_", StringComparison.Ordinal) >= 0 Then s = s.Replace("_x_", " ")
        If s.IndexOf("_y_", StringComparison.Ordinal) >= 0 Then s = s.Replace("_y_", "-")
        Return s
    End Function

    ' ─────────────────────────────────────────────────────────────────────
    ' Security audit — authentication events (System Event source).
    ' Authentication failures are operationally interesting (brute-force /
    ' credential-leak detection) and successful auth is the anchor for
    ' correlating later mutations to a named user.
    ' ─────────────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Emit a System Event entry when HTTP Basic auth decodes but fails
    ''' password comparison. <paramref name="attemptedUser"/> is the
    ''' cleartext username from the Authorization header (already pre-
    ''' decoded by the caller); <paramref name="reason"/> is a free-form
    ''' short reason surfaced in the Detail column. No secrets ever touch
    ''' this path.
    ''' </summary>
    Friend Shared Sub EmitFailedAuth(attemptedUser As String, reason As String)
        Try
            ' A missing username becomes "<blank>" and a missing reason becomes "(no reason)", so
            ' the row always has both columns filled.
            Dim u As String = If(String.IsNullOrEmpty(attemptedUser), "<blank>", attemptedUser)
            BuildAndRecord(u, AuditSource.SystemEvent, AuditOp.SystemEvent,
                           "Authentication", u,
                           "Authentication failed — " & If(reason, "(no reason)"),
                           "", "",
                           AuditCategory.Lifecycle, False)
        Catch
            ' Audit emission failure must never affect the auth decision.
        End Try
    End Sub

    ''' <summary>
    ''' Emit an AlwaysOn Audit Options Change row when the Audit Options
    ''' are saved. AlwaysOn so the row survives the operator disabling
    ''' auditing as an evasion — toggling the master switch off would
    ''' otherwise drop the audit entry announcing the toggle off.
    ''' </summary>
    Friend Shared Sub EmitAuditOptionsChanged(secUser As String, changedSummary As String)
        ' Unlike the authentication emitters, this has no Try, so a failure in BuildAndRecord
        ' reaches the caller.
        BuildAndRecord(secUser, AuditSource.REST, AuditOp.Update,
                       "Audit Options", "",
                       If(String.IsNullOrEmpty(changedSummary),
                          "Audit configuration save (no fields changed)",
                          "Audit configuration changed: " & changedSummary),
                       "", "",
                       AuditCategory.AlwaysOn, False)
    End Sub

    ''' <summary>
    ''' Emit a System Event when HTTP Basic auth succeeds. This anchor lets
    ''' operators correlate every subsequent mutation row back to a named
    ''' user.
    ''' </summary>
    Friend Shared Sub EmitSuccessfulAuth(authenticatedUser As String)
        Try
            ' Suppressed when ALL of:
            '   - ClientIp empty (no remote endpoint, internal
            '     enumeration, not a real request)
            '   - IsRest / IsConfigApp / IsLDC all False (not the
            '     operator's Config App or an external REST/LDC client)
            ' This combination is the internal re-validation pattern that
            ' would otherwise flood the audit table with "SystemEvent" rows.
            If String.IsNullOrEmpty(OASConfig.AuditContext.ClientIp) _
               AndAlso Not OASConfig.AuditContext.IsRest _
               AndAlso Not OASConfig.AuditContext.IsConfigApp _
               AndAlso Not OASConfig.AuditContext.IsLDC Then
                Exit Sub
            End If
            ' "<unknown>" is used here, while failures use "<blank>", so the two outcomes stay
            ' distinguishable in the user column.
            Dim u As String = If(String.IsNullOrEmpty(authenticatedUser), "<unknown>", authenticatedUser)
            BuildAndRecord(u, AuditSource.SystemEvent, AuditOp.SystemEvent,
                           "Authentication", u,
                           "Authentication succeeded.",
                           "", "",
                           AuditCategory.Lifecycle, False)
        Catch
            ' Audit emission failure must never affect the auth decision.
        End Try
    End Sub

    ' ── Heuristic utilities ───────────────────────────────────────────────

#Region "Audit - Field Diff Entry Point"
    ''' <summary>
    ''' True for the canonical "meaningless" rendered values: empty string,
    ''' NULL, an empty quoted string and empty array. Bool/numeric defaults
    ''' (False, 0, 0.0) are NOT considered empty.
    ''' </summary>
    Private Shared Function IsEffectivelyEmpty(rendered As String) As Boolean
        If rendered Is Nothing Then Return True
        If rendered.Length = 0 Then Return True
        ' The match is exact, so whitespace-only text and "0" or "False" count as non-empty.
        Select Case rendered
            Case "NULL", """""", "[]" : Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Compact string render for one property value, for Add-context
    ''' synthesis (where the old-side is empty and we summarize the
    ''' populated new-side). Empty strings render as a quoted empty string,
    ''' scalars use invariant-culture ToString(), arrays render their
    ''' selected enum label when present or inline otherwise. Results are
    ''' normalized with NormalizeEnumIdent and truncated to 200 chars.
    ''' </summary>
    Private Shared Function FormatPropertyValue(v As Object) As String
        If v Is Nothing Then Return "NULL"
        Try
            Dim rendered As String
            If TypeOf v Is String Then
                rendered = CStr(v)
                ' An empty string renders as a pair of quotes, which keeps it distinct from
                ' Nothing (NULL).
                If rendered Is Nothing OrElse rendered.Length = 0 Then Return """"""
            ElseIf TypeOf v Is Boolean Then
                rendered = If(CBool(v), "True", "False")
            ElseIf TypeOf v Is Double OrElse TypeOf v Is [Single] Then
                ' Invariant culture keeps '.' as the decimal separator. A Single is widened to
                ' Double first, so its text may carry extra digits.
                rendered = Convert.ToDouble(v).ToString(System.Globalization.CultureInfo.InvariantCulture)
            ElseIf TypeOf v Is Array Then
                ' Arrays that carry a selected enum member render as just
                ' that member's label; all other arrays render inline.
                Dim arr As Array = CType(v, Array)
                Dim sel As String = TryExtractSelectedEnumLabel(arr)
                If sel IsNot Nothing Then
                    rendered = sel
                Else
                    rendered = RenderArrayInline(arr, 0)
                End If
            Else
                rendered = v.ToString()
            End If
            ' A ToString override may return Nothing, which is rendered as an empty string.
            If rendered Is Nothing Then Return ""
            ' Normalization applies to every rendered value, including plain strings that happen
            ' to contain "_x_" or "_y_".
            rendered = NormalizeEnumIdent(rendered)
            ' Truncate at 200 chars with ellipsis so the audit row stays
            ' bounded.
            If rendered.Length > 200 Then rendered = rendered.Substring(0, 200) & "…"
            Return rendered
        Catch
            ' Any exception while rendering yields this placeholder instead of failing the audit
            ' row.
            Return "<unserializable>"
        End Try
    End Function
#End Region

#Region "Audit - Semantic Collection Diff"
    ''' <summary>
    ''' Per-item diff for list-valued properties, keyed by "configType|pn". It returns True when
    ''' handled, including when the lists are unchanged. It returns False for unknown keys or
    ''' unreadable lists, so the caller falls back to the generic diff.
    ''' </summary>
    Private Shared Function TryEmitSemanticCollectionDiff(
            configType As String, pn As String, name As String,
            oldVal As Object, newVal As Object,
            secUser As String, hint As AuditSource,
            ByRef rowsEmitted As Integer,
            Optional initialAddContext As Boolean = False) As Boolean

        Dim oldList As List(Of String) = Nothing
        Dim newList As List(Of String) = Nothing
        Dim singularNoun As String = Nothing
        Dim listContext As String = Nothing

        Dim contextKey As String = configType & "|" & pn
        Select Case contextKey
        Case "Data Logging|DBFields", "Alarm Logging|DBFields", "Recipes|DBFields"
            Return TryEmitDBFieldsPerFieldDiff(configType, name,
                                               oldVal, newVal,
                                               secUser, hint,
                                               rowsEmitted)
        Case "Alarm Notification|AlarmGroups", "Alarm Logging|AlarmGroups"
            oldList = ExtractStringArray(TryCast(oldVal, Array))
            newList = ExtractStringArray(TryCast(newVal, Array))
            singularNoun = "Alarm Group"
            listContext = If(configType = "Alarm Notification", "Alarm Notification Filter", "Alarm Logging Filter")
        Case "Alarm Notification|NetworkNodes", "Alarm Logging|NetworkNodes",
             "Data Logging|NetworkNodes", "Data Route|NetworkNodes"
            oldList = ExtractStringArray(TryCast(oldVal, Array))
            newList = ExtractStringArray(TryCast(newVal, Array))
            ' On an initial add the old side is taken as {"localhost"}. A new list holding only
            ' localhost then emits no rows, and a list without it emits a Removed row for
            ' localhost.
            If initialAddContext Then oldList = New List(Of String) From {"localhost"}
            singularNoun = "Network Node"
            listContext = configType & " Network Nodes"
        Case "Data Route|DataRouteTags"
            Return TryEmitDataRouteTagsPerFieldDiff(name, oldVal, newVal, secUser, hint, rowsEmitted)
        Case "UDP Broadcast|UDPTagsToSend"
            oldList = ExtractStringArray(TryCast(oldVal, Array))
            newList = ExtractStringArray(TryCast(newVal, Array))
            singularNoun = "Tag"
            listContext = "UDP Broadcast Tags-to-Send list"
        Case "UDP Broadcast|ClientIPsAndPorts"
            oldList = ExtractIpAndPortPairs(TryCast(oldVal, Array))
            newList = ExtractIpAndPortPairs(TryCast(newVal, Array))
            singularNoun = "UDP Broadcast Client"
            listContext = "UDP Broadcast Client list"
        Case "UDP Receive|PortNumbers"
            oldList = ExtractStringArray(TryCast(oldVal, Array))
            newList = ExtractStringArray(TryCast(newVal, Array))
            singularNoun = "Port"
            listContext = "UDP Receive Port list"
        Case "Drivers|Tags_To_Publish"
            Return TryEmitTagsToPublishPerFieldDiff(name, oldVal, newVal, secUser, hint, rowsEmitted)
        Case "Drivers|SpBFilterGroups"
            oldList = ExtractStringArray(TryCast(oldVal, Array))
            newList = ExtractStringArray(TryCast(newVal, Array))
            singularNoun = "Group"
            listContext = "Sparkplug B Group Filter list"
        Case "Drivers|SpBFilterEdgeNodes"
            oldList = ExtractStringArray(TryCast(oldVal, Array))
            newList = ExtractStringArray(TryCast(newVal, Array))
            singularNoun = "Edge Node"
            listContext = "Sparkplug B Edge Node Filter list"
        Case "Drivers|SpBFilterDevices"
            oldList = ExtractStringArray(TryCast(oldVal, Array))
            newList = ExtractStringArray(TryCast(newVal, Array))
            singularNoun = "Device"
            listContext = "Sparkplug B Device Filter list"
        Case "Drivers|SpBExcludeMetrics"
            oldList = ExtractStringArray(TryCast(oldVal, Array))
            newList = ExtractStringArray(TryCast(newVal, Array))
            singularNoun = "Metric"
            listContext = "Sparkplug B Excluded Metrics list"
        Case Else
            Return False
        End Select

        ' If either side could not be read as a list, this key is left to the generic diff.
        If oldList Is Nothing OrElse newList Is Nothing Then Return False

        Dim oldSet As New HashSet(Of String)(oldList, StringComparer.Ordinal)
        Dim newSet As New HashSet(Of String)(newList, StringComparer.Ordinal)

        Dim added As New List(Of String)()
        Dim removed As New List(Of String)()
        ' Additions follow newList order, and duplicates are not collapsed. For example, new {A,
        ' A} against an empty old list gives two Added rows. A pure reorder yields no rows.
        For Each itm As String In newList
            If Not oldSet.Contains(itm) Then added.Add(itm)
        Next
        For Each itm As String In oldList
            If Not newSet.Contains(itm) Then removed.Add(itm)
        Next

        If added.Count = 0 AndAlso removed.Count = 0 Then
            ' Identical lists — no audit row. Caller must not treat as
            ' "fallback to generic diff"; the list really is unchanged.
            Return True
        End If

        For Each a As String In added
            BuildAndRecord(secUser, hint, AuditOp.Add, configType, name,
                           "Added " & singularNoun & " to " & listContext & If(name.Length > 0, " " & name, "") & ": " & a,
                           "", a,
                           AuditCategory.ConfigCrud, False)
            rowsEmitted += 1
        Next
        For Each r As String In removed
            BuildAndRecord(secUser, hint, AuditOp.Delete, configType, name,
                           "Removed " & singularNoun & " from " & listContext & If(name.Length > 0, " " & name, "") & ": " & r,
                           r, "",
                           AuditCategory.ConfigCrud, False)
            rowsEmitted += 1
        Next

        Return True
    End Function

    ''' <summary>
    ''' Parse a DBFields array back into a list of DBFieldRecord records so
    ''' the per-field diff can match old/new entries by FieldName and emit
    ''' one audit row per actionable change. Layout:
    '''   idx[1]             = count N
    '''   idx[2..]           = column 0 = FieldNames
    '''   idx[2+N]           = column 1 = Tag
    '''   idx[2+2N]          = column 2 = DataTypes
    '''   idx[2+3N]          = column 3 = Lengths
    '''   idx[2+4N]          = column 4 = InsertOnly (when present)
    '''
    ''' Returns Nothing for shapes with fewer than 4 columns.
    ''' </summary>
    Private Shared Function ExtractDBFieldsRecords(arr As Array) As List(Of DBFieldRecord)
        If arr Is Nothing OrElse arr.Length < 2 Then Return Nothing
        Try
            Dim countObj As Object = arr.GetValue(1)
            If countObj Is Nothing Then Return Nothing
            Dim count As Integer
            ' The count in idx[1] may be boxed as any type, so it is parsed from its text.
            ' Anything non-numeric rejects the whole shape.
            If Not Integer.TryParse(countObj.ToString(), count) Then Return Nothing
            If count < 0 Then Return Nothing
            Dim result As New List(Of DBFieldRecord)()
            ' An empty table returns an empty list, not Nothing. Clearing all fields therefore
            ' diffs as one Delete row per old field instead of falling back.
            If count = 0 Then Return result
            ' The number of columns is derived from the actual array length:
            ' at least 4 (FieldName, Tag, DataType, Length); a fifth column
            ' adds InsertOnly.
            Dim minHdr As Integer = 2
            ' Integer division gives the column count from the array length. Example: count 3 and
            ' length 17 give (17-2)\3 = 5 columns, so InsertOnly is read. Length 14 gives 4
            ' columns. Leftover elements fewer than count are ignored.
            Dim cols As Integer = (arr.Length - minHdr) \ count
            If cols < 4 Then Return Nothing
            For i As Integer = 0 To count - 1
                Dim r As New DBFieldRecord()
                r.FieldName = SafeIndexToString(arr, minHdr + i)
                Dim tagCol As Object = arr.GetValue(minHdr + count + i)
                Dim tagArr As Array = TryCast(tagCol, Array)
                ' The tag cell may itself be an array, and only its first element is used.
                If tagArr IsNot Nothing AndAlso tagArr.Length >= 1 Then
                    Dim tv As Object = tagArr.GetValue(0)
                    r.Tag = If(tv Is Nothing, "", tv.ToString())
                ElseIf tagCol IsNot Nothing Then
                    r.Tag = tagCol.ToString()
                End If
                r.DataType = SafeIndexToString(arr, minHdr + 2 * count + i)
                r.TextLength = SafeIndexToString(arr, minHdr + 3 * count + i)
                If cols >= 5 Then
                    r.InsertOnly = SafeIndexToString(arr, minHdr + 4 * count + i)
                End If
                result.Add(r)
            Next
            Return result
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An out-of-range index or a null cell reads as "", so short or sparse columns never throw
    ''' here.
    ''' </summary>
    Private Shared Function SafeIndexToString(arr As Array, idx As Integer) As String
        If idx < 0 OrElse idx >= arr.Length Then Return ""
        Dim v As Object = arr.GetValue(idx)
        If v Is Nothing Then Return ""
        Return v.ToString()
    End Function

    ''' <summary>
    ''' Per-field audit for DBFields-family properties. Matches old/new
    ''' entries by FieldName (case-sensitive identifier) rather than by
    ''' index, so reordering or insertion doesn't produce spurious tag-
    ''' shift rows. Emits three classes of row:
    '''   - Add: one row per new FieldName not in old set
    '''   - Delete: one row per old FieldName not in new set
    '''   - Update: one row per FieldName present in both where at least
    '''     one of (Tag, DataType, TextLength, InsertOnly) changed — the
    '''     differing columns surface in a compact "Tag: X → Y" detail
    '''     string.
    ''' Returns True when the arrays were a recognized DBFields shape and
    ''' handled (regardless of whether rowsEmitted grew); False when the
    ''' input wasn't field-shaped so the caller should fall through to
    ''' the generic diff.
    ''' </summary>
    Private Shared Function TryEmitDBFieldsPerFieldDiff(
            configType As String, name As String,
            oldVal As Object, newVal As Object,
            secUser As String, hint As AuditSource,
            ByRef rowsEmitted As Integer) As Boolean

        Dim oldRecs As List(Of DBFieldRecord) = ExtractDBFieldsRecords(TryCast(oldVal, Array))
        Dim newRecs As List(Of DBFieldRecord) = ExtractDBFieldsRecords(TryCast(newVal, Array))
        ' If either side is not a DBFields shape, False lets the caller use the generic diff
        ' instead of emitting misleading per-field rows.
        If oldRecs Is Nothing OrElse newRecs Is Nothing Then Return False

        Dim singularNoun As String
        Select Case configType
            Case "Data Logging" : singularNoun = "Data Logging Group"
            Case "Alarm Logging" : singularNoun = "Alarm Logging Group"
            Case "Recipes" : singularNoun = "Recipe"
            ' Only these three types have a noun. Any other type falls back to the generic diff
            ' even when the shape parsed.
            Case Else : Return False
        End Select

        Dim oldByName As New Dictionary(Of String, DBFieldRecord)(StringComparer.Ordinal)
        For Each r As DBFieldRecord In oldRecs
            ' On a duplicate FieldName the first record wins, and later duplicates are ignored on
            ' both sides.
            If Not oldByName.ContainsKey(r.FieldName) Then oldByName(r.FieldName) = r
        Next
        Dim newByName As New Dictionary(Of String, DBFieldRecord)(StringComparer.Ordinal)
        For Each r As DBFieldRecord In newRecs
            If Not newByName.ContainsKey(r.FieldName) Then newByName(r.FieldName) = r
        Next

        ' Example: "Data Logging Group Tanks", or just the noun when name is empty.
        Dim suffix As String = singularNoun & If(name.Length > 0, " " & name, "")

        ' Added fields — present in new, absent in old. Detail enumerates the
        ' attributes we know about (Tag, DataType, Length, InsertOnly) so the
        ' row reads as informative instead of just "Added Field: Tank1 Level".
        For Each kvp As KeyValuePair(Of String, DBFieldRecord) In newByName
            If Not oldByName.ContainsKey(kvp.Key) Then
                Dim r As DBFieldRecord = kvp.Value
                Dim attrs As String = "Tag=" & r.Tag & "; Type=" & r.DataType &
                                      "; Length=" & r.TextLength &
                                      If(r.InsertOnly.Length > 0, "; InsertOnly=" & r.InsertOnly, "")
                BuildAndRecord(secUser, hint, AuditOp.Add, configType, name,
                               "Added Field to " & suffix & ": " & kvp.Key & " (" & attrs & ")",
                               "", kvp.Key,
                               AuditCategory.ConfigCrud, False)
                rowsEmitted += 1
            End If
        Next

        ' Deleted fields — present in old, absent in new.
        For Each kvp As KeyValuePair(Of String, DBFieldRecord) In oldByName
            If Not newByName.ContainsKey(kvp.Key) Then
                BuildAndRecord(secUser, hint, AuditOp.Delete, configType, name,
                               "Removed Field from " & suffix & ": " & kvp.Key,
                               kvp.Key, "",
                               AuditCategory.ConfigCrud, False)
                rowsEmitted += 1
            End If
        Next

        ' Attribute changes on fields present in both.
        For Each kvp As KeyValuePair(Of String, DBFieldRecord) In newByName
            Dim o As DBFieldRecord = Nothing
            If oldByName.TryGetValue(kvp.Key, o) Then
                Dim n As DBFieldRecord = kvp.Value
                Dim changes As New List(Of String)
                ' The old/new value columns carry only the first changed attribute, in the order
                ' Tag, DataType, Length, InsertOnly; the detail text lists them all. Example: Tag
                ' A→B and Length 10→20 give old "A", new "B", detail "Tag: A → B; Length: 10 →
                ' 20".
                Dim rowOld As String = Nothing, rowNew As String = Nothing
                If Not String.Equals(o.Tag, n.Tag, StringComparison.Ordinal) Then
                    changes.Add("Tag: " & FormatScalarForDiff(o.Tag) & " → " & FormatScalarForDiff(n.Tag))
                    ' In a single-line If, both statements after the colon belong to the If, so
                    ' rowOld and rowNew are set together and only by the first differing
                    ' attribute.
                    If rowOld Is Nothing Then rowOld = o.Tag : rowNew = n.Tag
                End If
                If Not String.Equals(o.DataType, n.DataType, StringComparison.Ordinal) Then
                    changes.Add("DataType: " & FormatScalarForDiff(o.DataType) & " → " & FormatScalarForDiff(n.DataType))
                    If rowOld Is Nothing Then rowOld = o.DataType : rowNew = n.DataType
                End If
                If Not String.Equals(o.TextLength, n.TextLength, StringComparison.Ordinal) Then
                    changes.Add("Length: " & FormatScalarForDiff(o.TextLength) & " → " & FormatScalarForDiff(n.TextLength))
                    If rowOld Is Nothing Then rowOld = o.TextLength : rowNew = n.TextLength
                End If
                If Not String.Equals(o.InsertOnly, n.InsertOnly, StringComparison.Ordinal) Then
                    changes.Add("InsertOnly: " & FormatScalarForDiff(o.InsertOnly) & " → " & FormatScalarForDiff(n.InsertOnly))
                    If rowOld Is Nothing Then rowOld = o.InsertOnly : rowNew = n.InsertOnly
                End If
                If changes.Count > 0 Then
                    BuildAndRecord(secUser, hint, AuditOp.Update, configType, name,
                                   "Modified Field in " & suffix & ": " & kvp.Key & " — " & String.Join("; ", changes),
                                   If(rowOld, ""), If(rowNew, ""),
                                   AuditCategory.ConfigCrud, False)
                    rowsEmitted += 1
                End If
            End If
        Next

        Return True
    End Function

    Private Shared Function FormatScalarForDiff(s As String) As String
        ' An empty side shows as a pair of quotes, so a change to or from blank stays visible, for
        ' example "Tag: \"\" → T1".
        If String.IsNullOrEmpty(s) Then Return """"""
        Return s
    End Function
#End Region
End Class
