Partial Friend Class OASConfig

#Region "Specialized per-field diffs for Data Route and TagsToPublish"

    ' Data Route: per-field record {DestTag, UseSrc, SrcTag, DataType, SrcValue, DelayTime},
    ' keyed by DestTag. Emits one Add or Delete row per added or removed
    ' record, and one Update row listing the changed columns of a modified
    ' record.
    Private Shared Function ExtractDataRouteRecords(ByVal arr As Array) As List(Of DataRouteRecord)
        If arr Is Nothing OrElse arr.Length < 2 Then Return Nothing
        Try
            Dim rowCountObj = arr.GetValue(1)
            If rowCountObj Is Nothing Then Return Nothing
            Dim n As Integer
            ' The count is parsed from its text, so both numeric and string counts are accepted.
            If Not Integer.TryParse(rowCountObj.ToString(), n) Then Return Nothing
            If n < 0 Then Return Nothing
            Dim result As New List(Of DataRouteRecord)()
            ' Returning here also keeps the size check below from dividing by zero. An empty table
            ' yields an empty list, not Nothing, so every record on the other side is reported as
            ' added or removed. For n = 3 the check needs at least 20 entries: a length of 19
            ' gives (19 - 2) \ 3 = 5 and is rejected.
            If n = 0 Then Return result
            ' File order: at indices 2..2+n-1 the column-major data starts.
            ' Require at least 6*n entries after the two header entries.
            If (arr.Length - 2) \ n < 6 Then Return Nothing
            ' Column c of row i sits at 2 + c * n + i. For example, with n = 3, row 1's SrcTag
            ' (column 2) is at 2 + 6 + 1 = 9.
            For i As Integer = 0 To n - 1
                Dim rec As New DataRouteRecord()
                rec.DestTag = SafeIndexToString(arr, 2 + i)              ' col 0
                rec.UseSrc = SafeIndexToString(arr, 2 + n + i)             ' col 1
                rec.SrcTag = SafeIndexToString(arr, 2 + 2 * n + i)         ' col 2
                rec.DataType = SafeIndexToString(arr, 2 + 3 * n + i)       ' col 3
                rec.SrcValue = SafeIndexToString(arr, 2 + 4 * n + i)       ' col 4
                rec.DelayTime = SafeIndexToString(arr, 2 + 5 * n + i)      ' col 5
                result.Add(rec)
            Next
            Return result
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function TryEmitDataRouteTagsPerFieldDiff( _
        ByVal name As String, _
        ByVal oldVal As Object, _
        ByVal newVal As Object, _
        ByVal secUser As String, _
        ByVal hint As AuditSource, _
        ByRef rowsEmitted As Integer) As Boolean

        Dim oldRecs = ExtractDataRouteRecords(TryCast(oldVal, Array))
        Dim newRecs = ExtractDataRouteRecords(TryCast(newVal, Array))
        ' On False no row has been emitted and rowsEmitted is unchanged.
        If oldRecs Is Nothing OrElse newRecs Is Nothing Then Return False

        ' Index both by DestTag (target tag).
        Dim oldByDest As New Dictionary(Of String, DataRouteRecord)(StringComparer.Ordinal)
        For Each r In oldRecs
            ' The first record with a given DestTag wins, and later duplicates are left out of the
            ' diff entirely.
            If Not oldByDest.ContainsKey(r.DestTag) Then oldByDest(r.DestTag) = r
        Next
        Dim newByDest As New Dictionary(Of String, DataRouteRecord)(StringComparer.Ordinal)
        For Each r In newRecs
            If Not newByDest.ContainsKey(r.DestTag) Then newByDest(r.DestTag) = r
        Next

        ' name must not be Nothing, because .Length is read directly.
        Dim verbPrefix As String = "Data Route" & If(name.Length > 0, " " & name, "")

        ' Added DestTags (in new, not in old).
        For Each kv In newByDest
            If Not oldByDest.ContainsKey(kv.Key) Then
                Dim r = kv.Value
                Dim nvp As String = "UseSrc=" & r.UseSrc & "; SrcTag=" & r.SrcTag & _
                    "; Type=" & r.DataType & "; SrcValue=" & r.SrcValue & _
                    "; Delay=" & r.DelayTime
                ' Add rows carry the key as the after value, and Delete rows carry it as the
                ' before value.
                BuildAndRecord(secUser, hint, AuditOp.Add, "Data Route", name, _
                    "Added Field to " & verbPrefix & ": " & kv.Key & " (" & nvp & ")", _
                    "", kv.Key, AuditCategory.ConfigCrud, False)
                rowsEmitted += 1
            End If
        Next

        ' Removed DestTags (in old, not in new).
        For Each kv In oldByDest
            If Not newByDest.ContainsKey(kv.Key) Then
                BuildAndRecord(secUser, hint, AuditOp.Delete, "Data Route", name, _
                    "Removed Field from " & verbPrefix & ": " & kv.Key, _
                    kv.Key, "", AuditCategory.ConfigCrud, False)
                rowsEmitted += 1
            End If
        Next

        ' Modified DestTags (in both, on at least one column).
        For Each kv In newByDest
            Dim old As DataRouteRecord = Nothing
            If Not oldByDest.TryGetValue(kv.Key, old) Then Continue For
            Dim nw = kv.Value
            Dim diffs As New List(Of String)()
            Dim oldText As String = Nothing
            Dim newText As String = Nothing
            Dim fieldDiff = _
                Sub(label As String, ov As String, nv As String)
                    ' Comparison is ordinal, so a change in case alone counts as a modification.
                    If Not String.Equals(ov, nv, StringComparison.Ordinal) Then
                        diffs.Add(label & ": " & ov & " → " & nv)
                        oldText = If(oldText Is Nothing, "", oldText & "; ") & label & "=" & ov
                        newText = If(newText Is Nothing, "", newText & "; ") & label & "=" & nv
                    End If
                End Sub

            ' DestTag is the dictionary key, so it is never compared as a column.
            fieldDiff("UseSrc", old.UseSrc, nw.UseSrc)
            fieldDiff("SrcTag", old.SrcTag, nw.SrcTag)
            fieldDiff("DataType", old.DataType, nw.DataType)
            fieldDiff("SrcValue", old.SrcValue, nw.SrcValue)
            fieldDiff("Delay", old.DelayTime, nw.DelayTime)

            ' Records that match on every column emit no row.
            If diffs.Count = 0 Then Continue For
            BuildAndRecord(secUser, hint, AuditOp.Update, "Data Route", name, _
                "Modified Field in " & verbPrefix & ": " & kv.Key & " — " & String.Join("; ", diffs), _
                If(oldText, ""), If(newText, ""), AuditCategory.ConfigCrud, False)
            rowsEmitted += 1
        Next

        ' True means both sides parsed, even when no rows were emitted.
        Return True
    End Function

    ' TagsToPublish: per-tag record { TagName, AliasName }, keyed by TagName.
    ' Emits Add / Delete on membership change; field-only Update on Alias
    ' change. The two companion fields are equal when no differentiating
    ' alias was given; we treat them as a single logical "tag" for
    ' membership / change purposes.
    Private Shared Function ExtractTagsToPublishRecords(ByVal arr As Array) As List(Of TagsToPublishRecord)
        If arr Is Nothing Then Return Nothing
        ' An odd length cannot form pairs and is reported as unreadable. An empty array gives an
        ' empty list.
        If arr.Length Mod 2 <> 0 Then Return Nothing
        Dim result As New List(Of TagsToPublishRecord)()
        For i As Integer = 0 To arr.Length - 1 Step 2
            Dim rec As New TagsToPublishRecord()
            Dim n = arr.GetValue(i)
            Dim a = arr.GetValue(i + 1)
            rec.TagName = If(n Is Nothing, "", n.ToString())
            rec.AliasName = If(a Is Nothing, "", a.ToString())
            result.Add(rec)
        Next
        Return result
    End Function

    Private Shared Function TryEmitTagsToPublishPerFieldDiff( _
        ByVal name As String, _
        ByVal oldVal As Object, _
        ByVal newVal As Object, _
        ByVal secUser As String, _
        ByVal hint As AuditSource, _
        ByRef rowsEmitted As Integer) As Boolean

        Dim oldRecs = ExtractTagsToPublishRecords(TryCast(oldVal, Array))
        Dim newRecs = ExtractTagsToPublishRecords(TryCast(newVal, Array))
        If oldRecs Is Nothing OrElse newRecs Is Nothing Then Return False

        Dim oldByTag As New Dictionary(Of String, TagsToPublishRecord)(StringComparer.Ordinal)
        For Each r In oldRecs
            ' The first record with a given TagName wins, and later duplicates are ignored.
            If Not oldByTag.ContainsKey(r.TagName) Then oldByTag(r.TagName) = r
        Next
        Dim newByTag As New Dictionary(Of String, TagsToPublishRecord)(StringComparer.Ordinal)
        For Each r In newRecs
            If Not newByTag.ContainsKey(r.TagName) Then newByTag(r.TagName) = r
        Next

        Dim verbPrefix As String = "Driver Publish list" & If(name.Length > 0, " " & name, "")

        ' Added: in new only.
        For Each kv In newByTag
            If Not oldByTag.ContainsKey(kv.Key) Then
                Dim nr = kv.Value
                Dim tagInfo As String
                ' The alias is shown only when it is non-empty and differs from the tag name.
                If Not String.IsNullOrEmpty(nr.AliasName) AndAlso _
                   Not String.Equals(nr.AliasName, nr.TagName, StringComparison.Ordinal) Then
                    tagInfo = " (Alias=" & nr.AliasName & ")"
                Else
                    tagInfo = ""
                End If
                BuildAndRecord(secUser, hint, AuditOp.Add, "Drivers", name, _
                    "Added Tag to " & verbPrefix & ": " & kv.Key & tagInfo, _
                    "", kv.Key, AuditCategory.ConfigCrud, False)
                rowsEmitted += 1
            End If
        Next

        ' Removed: in old only.
        For Each kv In oldByTag
            If Not newByTag.ContainsKey(kv.Key) Then
                BuildAndRecord(secUser, hint, AuditOp.Delete, "Drivers", name, _
                    "Removed Tag from " & verbPrefix & ": " & kv.Key, _
                    kv.Key, "", AuditCategory.ConfigCrud, False)
                rowsEmitted += 1
            End If
        Next

        ' Modified: alias change.
        For Each kv In newByTag
            Dim old As TagsToPublishRecord = Nothing
            If Not oldByTag.TryGetValue(kv.Key, old) Then Continue For
            Dim nu = kv.Value
            ' The comparison is on the raw alias, so an alias going from empty to equal to the tag
            ' name still emits an Update.
            If Not String.Equals(old.AliasName, nu.AliasName, StringComparison.Ordinal) Then
                BuildAndRecord(secUser, hint, AuditOp.Update, "Drivers", name, _
                    "Modified Tag in " & verbPrefix & ": " & kv.Key & " — Alias: " & FormatScalarForDiff(old.AliasName) & " → " & FormatScalarForDiff(nu.AliasName), _
                    old.AliasName, nu.AliasName, AuditCategory.ConfigCrud, False)
                rowsEmitted += 1
            End If
        Next

        Return True
    End Function

#End Region

#Region "Arg extractors (shared between specialized diff and EmitAddAttempt)"

    ' DB Fields Config: arg layout is
    '   args[0] = Name (string)
    '   args[1] = tagCount
    '   args[2..] = column-major sections of tagCount entries each
    '              (an entry may be a 1-element array).
    ' Returns the entries at 2+tagCount .. 2+2*tagCount-1 as the tag name
    ' list, or Nothing on unexpected layout.
    Private Shared Function ExtractDBFieldsTagList(ByVal arr As Array) As List(Of String)
        If arr Is Nothing OrElse arr.Length < 2 Then Return Nothing
        Try
            Dim countObj = arr.GetValue(1)
            If countObj Is Nothing Then Return Nothing
            Dim n As Integer
            If Not Integer.TryParse(countObj.ToString(), n) Then Return Nothing
            ' n = 0 passes and yields an empty list.
            If n < 0 OrElse arr.Length < 2 + n * 2 Then Return Nothing

            Dim tags As New List(Of String)()
            ' These are the entries of the second section, the same entries
            ' ExtractPackedSection(arr, 1) returns. For n = 2 they are indices 4 and 5.
            For i As Integer = 2 + n To 2 + (2 * n) - 1
                Dim item = arr.GetValue(i)
                Dim inner = TryCast(item, Array)
                Dim name As String
                If inner IsNot Nothing AndAlso inner.Length >= 1 Then
                    Dim first = inner.GetValue(0)
                    name = If(first Is Nothing, "", first.ToString())
                ElseIf item IsNot Nothing Then
                    name = item.ToString()
                Else
                    name = ""
                End If
                tags.Add(name)
            Next
            Return tags
        Catch
            Return Nothing
        End Try
    End Function

    ' Packed-section extractor. Returns the n elements starting at index
    ' 2 + columnIndex * n, or Nothing if the bounds don't fit. An element that
    ' is itself an array contributes its first item.
    Private Shared Function ExtractPackedSection(ByVal arr As Array, ByVal columnIndex As Integer) As List(Of String)
        If arr Is Nothing OrElse arr.Length < 2 OrElse columnIndex < 0 Then Return Nothing
        Try
            Dim nObj = arr.GetValue(1)
            If nObj Is Nothing Then Return Nothing
            Dim n As Integer
            If Not Integer.TryParse(nObj.ToString(), n) Then Return Nothing
            If n < 0 Then Return Nothing
            ' For columnIndex = 2 and n = 4 this is index 10, so at least 14 entries are required.
            Dim startIdx As Integer = 2 + columnIndex * n
            If arr.Length < startIdx + n Then Return Nothing
            Dim result As New List(Of String)()
            For i As Integer = startIdx To startIdx + n - 1
                Dim item = arr.GetValue(i)
                Dim inner = TryCast(item, Array)
                If inner IsNot Nothing AndAlso inner.Length >= 1 Then
                    Dim v = inner.GetValue(0)
                    result.Add(If(v Is Nothing, "", v.ToString()))
                ElseIf item IsNot Nothing Then
                    result.Add(item.ToString())
                Else
                    result.Add("")
                End If
            Next
            Return result
        Catch
            Return Nothing
        End Try
    End Function

    ' Extract the "first item of each interleaved pair" from an array.
    Private Shared Function ExtractInterleavedPairsFirst(ByVal arr As Array) As List(Of String)
        ' An empty array gives an empty list, and an odd length gives Nothing.
        If arr Is Nothing OrElse arr.Length Mod 2 <> 0 Then Return Nothing
        Dim result As New List(Of String)()
        For i As Integer = 0 To arr.Length - 1 Step 2
            Dim item = arr.GetValue(i)
            result.Add(If(item Is Nothing, "", item.ToString()))
        Next
        Return result
    End Function

    ' Reads two parallel arrays and zips them into "ip:port" pairs, up to the
    ' shorter length. Returns Nothing if either side can't be read.
    Private Shared Function ExtractIpAndPortPairs(ByVal arr As Array) As List(Of String)
        If arr Is Nothing OrElse arr.Length < 2 Then Return Nothing
        Try
            Dim ips = TryCast(arr.GetValue(0), Array)
            Dim ports = TryCast(arr.GetValue(1), Array)
            If ips Is Nothing OrElse ports Is Nothing Then Return Nothing
            ' Entries beyond the shorter array are dropped, as is anything past index 1 of arr.
            Dim n As Integer = Math.Min(ips.Length, ports.Length)
            Dim result As New List(Of String)()
            For i As Integer = 0 To n - 1
                Dim ipStr As String = If(ips.GetValue(i) Is Nothing, "", ips.GetValue(i).ToString())
                Dim portStr As String = If(ports.GetValue(i) Is Nothing, "", ports.GetValue(i).ToString())
                result.Add(ipStr & ":" & portStr)
            Next
            Return result
        Catch
            Return Nothing
        End Try
    End Function

    ' Extract a basic flat array of strings. Returns Nothing when the array
    ' is missing.
    Private Shared Function ExtractStringArray(ByVal arr As Array) As List(Of String)
        If arr Is Nothing Then Return Nothing
        Dim result As New List(Of String)()
        ' For Each visits every element of a multi-dimensional array, in row-major order.
        For Each item In arr
            If item Is Nothing Then
                result.Add("")
            Else
                result.Add(item.ToString())
            End If
        Next
        Return result
    End Function

#End Region

#Region "Diff suffix helpers"

    ' When only one side renders as an "[N items]" summary, collapse the
    ' other array side the same way, then return the added / removed suffix.
    Private Shared Function SymmetrizeArrayRendering( _
        ByVal oldVal As Object, ByVal newVal As Object, _
        ByRef oldStr As String, ByRef newStr As String) As String
        Dim oldCollapsed = LooksLikeItemsSummary(oldStr)
        Dim newCollapsed = LooksLikeItemsSummary(newStr)
        ' Only the side that did not collapse is rewritten, and only if it is an array. The suffix
        ' is still computed from the raw values, not from these strings.
        If oldCollapsed <> newCollapsed Then
            If oldCollapsed AndAlso TypeOf newVal Is Array Then
                newStr = "[" & CType(newVal, Array).Length.ToString() & " items]"
            ElseIf newCollapsed AndAlso TypeOf oldVal Is Array Then
                oldStr = "[" & CType(oldVal, Array).Length.ToString() & " items]"
            End If
        End If
        Return BuildArrayBagDiffSuffix(oldVal, newVal)
    End Function

    ' Summarize added / removed items when old and new are both arrays.
    ' Items are compared by their FormatPropertyValue display.
    Private Shared Function BuildArrayBagDiffSuffix( _
        ByVal oldVal As Object, ByVal newVal As Object) As String

        Dim oldArr = TryCast(oldVal, Array)
        Dim newArr = TryCast(newVal, Array)
        If oldArr Is Nothing OrElse newArr Is Nothing Then Return ""

        ' Items are counted per display string, so this is a multiset diff. Old [A, A, B] against
        ' new [A, C] gives added [C] and removed [A, B]. Old [A] against new [A, A, A] gives added
        ' [A (×2)].
        Dim oldCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim newCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For Each itm In oldArr
            Dim key = FormatPropertyValue(itm)
            Dim c As Integer
            oldCounts.TryGetValue(key, c)
            oldCounts(key) = c + 1
        Next
        For Each itm In newArr
            Dim key = FormatPropertyValue(itm)
            Dim c As Integer
            newCounts.TryGetValue(key, c)
            newCounts(key) = c + 1
        Next

        Dim addedOrIncreased As New List(Of String)()
        Dim removedOrDecreased As New List(Of String)()

        For Each kv In newCounts
            Dim old0 As Integer = 0
            oldCounts.TryGetValue(kv.Key, old0)
            Dim delta As Integer = kv.Value - old0
            If delta > 0 Then
                addedOrIncreased.Add(If(delta = 1, kv.Key, kv.Key & " (×" & delta.ToString() & ")"))
            End If
        Next
        For Each kv In oldCounts
            Dim new0 As Integer = 0
            newCounts.TryGetValue(kv.Key, new0)
            Dim delta As Integer = kv.Value - new0
            If delta > 0 Then
                removedOrDecreased.Add(If(delta = 1, kv.Key, kv.Key & " (×" & delta.ToString() & ")"))
            End If
        Next

        ' Arrays holding the same items in a different order produce no suffix, so reordering is
        ' never reported.
        If addedOrIncreased.Count = 0 AndAlso removedOrDecreased.Count = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder()
        If addedOrIncreased.Count > 0 Then
            sb.Append(" — added: [")
            ' At most 16 entries are listed per side. With 20 added items, 16 are shown, followed
            ' by ", …(4 more)".
            For i As Integer = 0 To Math.Min(addedOrIncreased.Count, 16) - 1
                If i > 0 Then sb.Append(", ")
                sb.Append(addedOrIncreased(i))
            Next
            If addedOrIncreased.Count > 16 Then sb.Append(", …(" & (addedOrIncreased.Count - 16).ToString() & " more)")
            sb.Append("]")
        End If
        If removedOrDecreased.Count > 0 Then
            ' The separator depends on whether an added part was written, so the suffix always
            ' starts with " — ".
            sb.Append(If(addedOrIncreased.Count > 0, "; removed: [", " — removed: ["))
            For i As Integer = 0 To Math.Min(removedOrDecreased.Count, 16) - 1
                If i > 0 Then sb.Append(", ")
                sb.Append(removedOrDecreased(i))
            Next
            If removedOrDecreased.Count > 16 Then sb.Append(", …(" & (removedOrDecreased.Count - 16).ToString() & " more)")
            sb.Append("]")
        End If
        Return sb.ToString()
    End Function

    ' Matches "[N items]".
    Private Shared Function LooksLikeItemsSummary(ByVal s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        If Not s.StartsWith("[") OrElse Not s.EndsWith(" items]") Then Return False
        ' " items]" is 7 characters, so this checks every character from index 1 to Length - 8.
        ' For "[12 items]" that is indices 1 and 2.
        For i As Integer = 1 To s.Length - 7 - 1   ' digits between "[" and " items]"
            If Not Char.IsDigit(s(i)) Then Return False
        Next
        ' At least one digit is required. "[ items]" is 8 characters long and fails here because
        ' the loop above never ran.
        Return s.Length > " items]".Length + 1
    End Function

    ' Render an Array inline as "[v1, v2, v3, …]", with nested arrays
    ' rendered inline at depth=1 and collapsed to "[N items]" below that.
    ' A top-level rendering that grows too long collapses to "[N items]".
    Private Shared Function RenderArrayInline( _
        ByVal arr As Array, _
        ByVal depth As Integer) As String

        If arr Is Nothing Then Return "NULL"
        Dim sb As New System.Text.StringBuilder()
        sb.Append("["c)
        For i As Integer = 0 To arr.Length - 1
            Dim item = arr.GetValue(i)
            Dim rendered As String
            If item Is Nothing Then
                rendered = "NULL"
            ElseIf TypeOf item Is String Then
                rendered = CStr(item)
            ElseIf TypeOf item Is Boolean Then
                rendered = If(CBool(item), "True", "False")
            ElseIf TypeOf item Is Array AndAlso depth < 1 Then
                rendered = RenderArrayInline(CType(item, Array), depth + 1)
            ElseIf TypeOf item Is Array Then
                rendered = "[" & CType(item, Array).Length.ToString() & " items]"
            Else
                ' ToString on an arbitrary item may throw, and a failing item must not abort the
                ' whole rendering.
                Try
                    rendered = item.ToString()
                Catch
                    rendered = "<?>"
                End Try
            End If
            If i > 0 Then sb.Append(", ")
            sb.Append(rendered)
            ' The check runs after the item is appended, so the text can pass 240 characters by
            ' one item. At the top level the whole rendering is replaced by "[N items]", which
            ' LooksLikeItemsSummary recognises. A nested array keeps what it has and notes the
            ' rest: cut after item 20 of 50 gives "…(30 more)".
            If sb.Length > 240 Then
                If depth = 0 Then
                    Return "[" & arr.Length.ToString() & " items]"
                End If
                sb.Append(", …(" & (arr.Length - i - 1).ToString() & " more)")
                Exit For
            End If
        Next
        sb.Append("]"c)
        Return sb.ToString()
    End Function

    ' Rows of three entries, repeated per row:
    '     [name, "<label>", "<0|1>", name2, "<label2>", "<0|1>", ...]
    ' Returns the label of the first row whose selection code is "1".
    Private Shared Function TryExtractSelectedEnumLabel(ByVal arr As Array) As String
        If arr Is Nothing OrElse arr.Length = 0 Then Return Nothing
        If arr.Length Mod 3 <> 0 Then Return Nothing
        Try
            ' All selection codes are validated before any label is chosen. A single code other
            ' than "0" or "1" rejects the whole array, even if an earlier row is "1".
            For i As Integer = 2 To arr.Length - 1 Step 3
                Dim ctrlCode = arr.GetValue(i)
                If ctrlCode Is Nothing Then Return Nothing
                Dim codeStr As String = ctrlCode.ToString()
                If codeStr <> "0" AndAlso codeStr <> "1" Then Return Nothing
            Next
            For i As Integer = 0 To arr.Length - 1 Step 3
                Dim selectedCode = arr.GetValue(i + 2)
                If selectedCode IsNot Nothing AndAlso selectedCode.ToString() = "1" Then
                    Dim labelObj = arr.GetValue(i + 1)
                    Return If(labelObj Is Nothing, "", labelObj.ToString())
                End If
            Next
            ' Keep "" and Nothing distinct: "" means the shape matched with nothing selected, and
            ' Nothing means the array is not this shape.
            Return ""     ' shape matched but no row is selected
        Catch
            Return Nothing
        End Try
    End Function


#End Region

#Region "CRUD entry seams invoked by their Get*Config methods"

    ' Entry seams called by the CRUD methods. Each records one audit row
    ' describing the operation and its target.

    Friend Shared Sub EmitAddAttempt( _
        ByVal secUserName As String, _
        ByVal fromConfigApp As Boolean, _
        ByVal configType As String, _
        ByVal itemNames As String())

        ' A Nothing item list is treated as empty. Only the first name becomes the target, while
        ' the description lists a sample.
        Dim arr As String() = If(itemNames, Array.Empty(Of String)())
        Dim tgt As String = If(arr.Length > 0, arr(0), "")
        BuildAndRecord( _
            secUserName, _
            HintFromConfigAppFlag(fromConfigApp), _
            AuditOp.Add, _
            configType, _
            tgt, _
            "Add " & SafeConfigType(configType) & If(arr.Length > 0, " — " & SampleNames(arr), ""), _
            "", "", _
            AuditCategory.ConfigCrud, _
            False)
    End Sub

    Friend Shared Sub EmitDeleteAttempt( _
        ByVal secUserName As String, _
        ByVal fromConfigApp As Boolean, _
        ByVal configType As String, _
        ByVal itemNames As String())

        Dim arr As String() = If(itemNames, Array.Empty(Of String)())
        Dim tgt As String = If(arr.Length > 0, arr(0), "")
        BuildAndRecord( _
            secUserName, _
            HintFromConfigAppFlag(fromConfigApp), _
            AuditOp.Delete, _
            configType, _
            tgt, _
            "Delete " & SafeConfigType(configType) & If(arr.Length > 0, " — " & SampleNames(arr), ""), _
            "", "", _
            AuditCategory.ConfigCrud, _
            False)
    End Sub

    Friend Shared Sub EmitRemoveAttempt( _
        ByVal secUserName As String, _
        ByVal fromConfigApp As Boolean, _
        ByVal configType As String, _
        ByVal targetName As String)

        ' A Nothing target is stored as "" and omitted from the description.
        BuildAndRecord( _
            secUserName, _
            HintFromConfigAppFlag(fromConfigApp), _
            AuditOp.Delete, _
            configType, _
            If(targetName, ""), _
            "Remove on " & SafeConfigType(configType) & If(Not String.IsNullOrEmpty(targetName), " — " & targetName, ""), _
            "", "", _
            AuditCategory.ConfigCrud, _
            False)
    End Sub

    ' Emit a Tag value-write audit row. When the option is disabled we
    ' silently no-op.
    Friend Shared Sub EmitTagValueWrite( _
        ByVal secUser As String, _
        ByVal tagName As String, _
        ByVal valueAfter As Object, _
        Optional ByVal valueBefore As Object = Nothing)

        ' The option is checked before anything else, so a disabled option does no work at all.
        If Not AuditOptions.AuditTagValueWrites Then Return

        ' Only log writes initiated by named users OR from a REST or
        ' Config App context.
        Dim hasSecUser As Boolean = Not String.IsNullOrEmpty(secUser)
        Dim isRestOrCfgApp As Boolean = OASConfig.AuditContext.IsRest OrElse OASConfig.AuditContext.IsConfigApp
        ' Anonymous writes made outside a REST or Config App context are not recorded.
        If Not hasSecUser AndAlso Not isRestOrCfgApp Then Return

        ' A Nothing value and an empty string both record as "".
        Dim afterStr As String = If(valueAfter Is Nothing, "", valueAfter.ToString())
        Dim beforeStr As String = If(valueBefore Is Nothing, "", valueBefore.ToString())

        ' A missing tag name shows as "<blank>" in the description but is stored as "" in the
        ' target.
        Dim desc As String = "Wrote tag value: " & If(tagName, "<blank>") & " = " & afterStr

        ' The source is always DotNetAPI, even when the write came from a REST or Config App
        ' context.
        BuildAndRecord( _
            secUser, _
            AuditSource.DotNetAPI, _
            AuditOp.Write, _
            "Tag", _
            If(tagName, ""), _
            desc, _
            beforeStr, afterStr, _
            AuditCategory.TagValueWrite, _
            False)
    End Sub

    ' Programmatic Tag INSERT — emits a single audit row for a tag added
    ' through the .NET API, then marks the tag's runtime name as recently
    ' added.
    Friend Shared Sub EmitTagAdd( _
        ByVal secUser As String, _
        ByVal tagName As String, _
        ByVal referenceGroup As String)

        Dim descStr As String = "Add Tag: " & If(tagName, "<blank>")
        If Not String.IsNullOrEmpty(referenceGroup) Then
            descStr = descStr & " (in group: " & referenceGroup & ")"
        End If

        ' The audit row is recorded before the tag is marked as recently added.
        BuildAndRecord( _
            secUser, _
            AuditSource.DotNetAPI, _
            AuditOp.Add, _
            "Tag", _
            If(tagName, ""), _
            descStr, _
            "", "", _
            AuditCategory.ConfigCrud, _
            False)

        ' Mark the runtime tag name (with group prefix if present, since the
        ' tagsets' Name field for a child tag is "Group.Item").
        Dim runtimeName As String = If(tagName, "")
        ' The audit target keeps the bare name, but the mark uses the runtime name. For example,
        ' group "Plant" and tag "Temp" give "Plant.Temp".
        If Not String.IsNullOrEmpty(referenceGroup) Then
            runtimeName = referenceGroup & "." & runtimeName
        End If
        MarkRecentlyAdded("Tag", runtimeName)
    End Sub

    ' Programmatic Tag REMOVE — emits a single audit row for a tag removed
    ' through the .NET API.
    Friend Shared Sub EmitTagRemove( _
        ByVal secUser As String, _
        ByVal tagName As String)

        BuildAndRecord( _
            secUser, _
            AuditSource.DotNetAPI, _
            AuditOp.Delete, _
            "Tag", _
            If(tagName, ""), _
            "Remove Tag: " & If(tagName, "<blank>"), _
            "", "", _
            AuditCategory.ConfigCrud, _
            False)
    End Sub

    ' Programmatic Tag RENAME — emits ONE audit row with the old and new
    ' names as the before / after values.
    Friend Shared Sub EmitTagRename( _
        ByVal secUser As String, _
        ByVal oldName As String, _
        ByVal newName As String)

        ' The row targets the new name, and the old name survives only as the before value.
        BuildAndRecord( _
            secUser, _
            AuditSource.DotNetAPI, _
            AuditOp.Update, _
            "Tag", _
            If(newName, ""), _
            "Rename Tag: " & If(oldName, "<blank>") & " → " & If(newName, "<blank>"), _
            If(oldName, ""), If(newName, ""), _
            AuditCategory.ConfigCrud, _
            False)
    End Sub

    ' ---- CONFIG RENAME ----
    '
    ' Emits ONE audit row when a configuration item is renamed through the
    ' .NET API.
    Friend Shared Sub EmitConfigRename( _
        ByVal secUser As String, _
        ByVal configType As String, _
        ByVal oldName As String, _
        ByVal newName As String)

        ' This is the only entry point here that passes True as the last argument of
        ' BuildAndRecord.
        BuildAndRecord( _
            secUser, _
            AuditSource.DotNetAPI, _
            AuditOp.Update, _
            configType, _
            If(newName, ""), _
            "Rename " & SafeConfigType(configType) & ": " & If(oldName, "<blank>") & " → " & If(newName, "<blank>"), _
            If(oldName, ""), If(newName, ""), _
            AuditCategory.ConfigCrud, _
            True)
    End Sub

#End Region

End Class
