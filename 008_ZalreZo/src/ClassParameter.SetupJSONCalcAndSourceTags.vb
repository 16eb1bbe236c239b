' For parameters whose source is JSON, reads "key _:_ tag" entries from m_KeysAndTags into
' parallel key and tag arrays, resolves parent-group placeholders against m_FullTagPath, and
' indexes which entries share each tag. It then rebuilds colCalcSourceTags, the shared dictionary
' of source tags, and sets m_JSONStructureChanged. SetupJSONStructure only adds the structure tag
' to that dictionary. The getters copy tag names out as arrays. Each access to a dictionary
' happens inside a SyncLock on that same dictionary, so readers never walk a half-built
' collection. A small helper maps punctuation characters to underscores.
Imports System.Runtime.Serialization



Partial Friend Class ClassParameter
    Implements ISerializable


    '=========================================================================

    '=========================================================================
    'Alarm System Parameters
    '=========================================================================

    '=========================================================================
    Private Sub SetupJSONCalc()
        ' Parameters from any other source return at once, leaving the arrays, the index map and
        ' the dictionary as they were.
        If m_ParameterSource = ParameterSourceType.JSON Then
            Try
                'Tags
                Dim ListOfTags As New List(Of Object)
                Dim ListOfKeys As New List(Of Object)

                'Calc Tags
                If colCalcSourceTags Is Nothing Then colCalcSourceTags = New Dictionary(Of String, Object)

                Try
                    Dim varKey As String
                    Dim doCalc As Boolean = False

                    ' With no entries, the key and tag arrays become Nothing and the index map is
                    ' emptied; doCalc stays False, so the dictionary below ends up holding at most
                    ' the structure tag.
                    If m_KeysAndTags Is Nothing OrElse m_KeysAndTags.Length() < 1 Then
                        m_JSON_Keys = Nothing
                        m_JSON_Tags = Nothing
                        If m_JSON_KeyIndexes IsNot Nothing Then m_JSON_KeyIndexes.Clear()
                    Else
                        doCalc = True
                    End If

                    If doCalc Then
                        Dim ArrayIndex As Integer

                        If m_JSON_KeyIndexes Is Nothing Then m_JSON_KeyIndexes = New Dictionary(Of String, Object)
                        m_JSON_KeyIndexes.Clear()
                        ' Both arrays are sized to the entry count, so the same ArrayIndex
                        ' addresses one entry in m_JSON_Keys, in m_JSON_Tags and in the index
                        ' lists.
                        ReDim m_JSON_Keys(m_KeysAndTags.Length() - 1)
                        ReDim m_JSON_Tags(m_KeysAndTags.Length() - 1)

                        For ArrayIndex = 0 To m_KeysAndTags.Length() - 1
                            ' The separator is the literal " _:_ ", so words(0) is the key and
                            ' words(1) is the tag text. An entry without the separator yields one
                            ' element, and words(1) then raises into the inner Catch, which skips
                            ' the dictionary rebuild.
                            Dim words As String() = m_KeysAndTags(ArrayIndex).Split(New [String]() {" _:_ "}, StringSplitOptions.None)

                            'ParameterName
                            ListOfKeys.Add(words(0))

                            'CalcFormula
                            varKey = words(1)
                            'Replace _parentgroup_ with actual name of parent group
                            'Replace _parentgroups_ with full path of parent group tag
                            If varKey.Contains("_parentgroup") Then
                                ' The outer test matches both placeholders, and only one branch
                                ' runs per entry: if a formula holds both forms, only
                                ' "_parentgroups_" is replaced.
                                If varKey.Contains("_parentgroups_") Then
                                    '_parentgroups_ = full path of parent group tag
                                    Dim index As Integer = m_FullTagPath.LastIndexOf(".")
                                    ' Example: m_FullTagPath "Plant.Area.Tank" gives last dot 10
                                    ' and parent path "Plant.Area". With no dot, or a dot only at
                                    ' position 0, the placeholder becomes an empty string.
                                    Dim ParentFullTagPath As String = ""
                                    If index > 0 Then
                                        ParentFullTagPath = m_FullTagPath.Substring(0, index)
                                    End If
                                    varKey = varKey.Replace("_parentgroups_", ParentFullTagPath)
                                ElseIf varKey.Contains("_parentgroup_") Then
                                    '_parentgroup_ = name of parent group
                                    Dim index As Integer = m_FullTagPath.LastIndexOf(".")
                                    ' Example: "Plant.Area.Tank" first trims to "Plant.Area", then
                                    ' drops everything up to its last dot, leaving "Area". A
                                    ' parent path with no dot, such as "Plant", is used whole.
                                    Dim ParentFullTagPath As String = ""
                                    If index > 0 Then
                                        ParentFullTagPath = m_FullTagPath.Substring(0, index)
                                        'find the name of the parent group
                                        index = ParentFullTagPath.LastIndexOf(".")
                                        If index > 0 Then ParentFullTagPath = ParentFullTagPath.Remove(0, index + 1)
                                    End If
                                    varKey = varKey.Replace("_parentgroup_", ParentFullTagPath)
                                End If
                            End If

                            ' Keys keep the raw text, while tags hold the text after placeholder
                            ' substitution.
                            m_JSON_Keys(ArrayIndex) = words(0)
                            m_JSON_Tags(ArrayIndex) = varKey

                            'Key - Tag Indexes
                            Dim list As List(Of Object)
                            ' Several keys can resolve to the same tag; they share one list, so
                            ' entries 0 and 2 naming the same tag give that tag the list {0, 2}.
                            If m_JSON_KeyIndexes.ContainsKey(varKey) Then
                                list = DirectCast(m_JSON_KeyIndexes(varKey), List(Of Object))
                            Else
                                list = New List(Of Object)
                                m_JSON_KeyIndexes.Add(varKey, list)
                            End If
                            list.Add(ArrayIndex)

                            ListOfTags.Add(varKey)
                        Next
                    End If

                    ' The dictionary is cleared and refilled inside one lock, so GetCalcSourceTags
                    ' sees either the old set or the new one.
                    SyncLock colCalcSourceTags
                        colCalcSourceTags.Clear()
                        Dim CurrentTimestamp As DateTime
                        ' All new entries share one timestamp, in UTC or local time according to
                        ' ModuleCommon.TimeStampIsUTC.
                        If ModuleCommon.TimeStampIsUTC Then
                            CurrentTimestamp = DateTime.UtcNow
                        Else
                            CurrentTimestamp = DateTime.Now
                        End If
                        If doCalc Then
                            For y As Integer = 0 To ListOfTags.Count - 1
                                varKey = CStr(ListOfTags(y))

                                ' A repeated tag is not added again, since Dictionary.Add would
                                ' throw on a duplicate key; the existing entry is only flagged
                                ' with IsRegularCalc.
                                If colCalcSourceTags.ContainsKey(varKey) Then
                                    DirectCast(colCalcSourceTags(varKey), ClassClientTagDataForCalcs).IsRegularCalc = True
                                Else
                                    Dim IsLocalTag As Boolean
                                    ' The local tag is this parameter's own path joined by "." to
                                    ' its type. It is never added, so every entry added here
                                    ' carries IsLocalTag as False.
                                    If varKey = m_FullTagPath & "." & m_ParameterType Then
                                        IsLocalTag = True
                                    Else
                                        IsLocalTag = False
                                    End If
                                    If Not IsLocalTag Then colCalcSourceTags.Add(varKey, New ClassClientTagDataForCalcs(varKey, 0, False, CurrentTimestamp, True, False, False, IsLocalTag, False, False, False))
                                End If
                            Next
                        End If
                        ' The structure tag is added only when the structure comes from a tag, the
                        ' tag is non-empty, it is not this parameter's own tag, and it is not
                        ' already listed as a data tag.
                        If m_JSONStructureFromTag AndAlso (m_JSONStructureTag <> "") AndAlso (m_JSONStructureTag <> m_FullTagPath & "." & m_ParameterType) Then
                            If Not colCalcSourceTags.ContainsKey(m_JSONStructureTag) Then
                                colCalcSourceTags.Add(m_JSONStructureTag, New ClassClientTagDataForCalcs(m_JSONStructureTag, 0, False, CurrentTimestamp, True, False, False, False, False, False, False))
                            End If
                        End If
                    End SyncLock
                    ' Reached only when the rebuild finishes without an exception, because a
                    ' failure jumps to the Catch below.
                    m_JSONStructureChanged = True

                Catch ex As Exception
                    If OASLogs.m_LogErrors Then
                        OASLogs.LogError("ClassParameter: SetupJSONCalc: Exception: " & ex.Message)
                    End If
                End Try
            Catch ex As Exception
                ' The outer handler catches failures outside the inner block, such as creating the
                ' dictionary.
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("ClassParameter: SetupJSONCalc: Main Exception: " & ex.Message)
                End If
            End Try
        End If
    End Sub

    '=========================================================================
    Private Sub SetupJSONStructure()
        Dim IsLocalTag As Boolean
        If m_ParameterSource = ParameterSourceType.JSON Then
            Try
                'Calc Tags
                If colCalcSourceTags Is Nothing Then colCalcSourceTags = New Dictionary(Of String, Object)

                Try
                    SyncLock colCalcSourceTags
                        Dim CurrentTimestamp As DateTime
                        If ModuleCommon.TimeStampIsUTC Then
                            CurrentTimestamp = DateTime.UtcNow
                        Else
                            CurrentTimestamp = DateTime.Now
                        End If
                        ' Unlike SetupJSONCalc, this does not clear the dictionary: existing
                        ' source tags stay, and only a missing structure tag is added under the
                        ' same conditions.
                        If m_JSONStructureFromTag AndAlso (m_JSONStructureTag <> "") AndAlso (m_JSONStructureTag <> m_FullTagPath & "." & m_ParameterType) Then
                            If Not colCalcSourceTags.ContainsKey(m_JSONStructureTag) Then
                                colCalcSourceTags.Add(m_JSONStructureTag, New ClassClientTagDataForCalcs(m_JSONStructureTag, 0, False, CurrentTimestamp, True, False, False, IsLocalTag, False, False, False))
                            End If
                        End If
                    End SyncLock

                Catch ex As Exception
                    If OASLogs.m_LogErrors Then
                        OASLogs.LogError("ClassParameter: SetupJSONStructure: Exception: " & ex.Message())
                    End If
                End Try
            Catch ex As Exception
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("ClassParameter: SetupJSONStructure: Main Exception: " & ex.Message())
                End If
            End Try
        End If
    End Sub

    '=========================================================================
    Friend Function GetCalcSourceTags() As String()
        Try
            Dim ArrayOfValues() As String = Array.Empty(Of String)()
            ' No dictionary yet means an empty array, and no lock is taken.
            If colCalcSourceTags Is Nothing Then Return ArrayOfValues
            SyncLock colCalcSourceTags
                If colCalcSourceTags.Count > 0 Then
                    Dim ListOfTags As New List(Of Object)
                    Dim objParameter As ClassClientTagDataForCalcs
                    ' The array holds each value's TagName rather than its key, in the
                    ' dictionary's enumeration order.
                    For Each kvp As KeyValuePair(Of String, Object) In colCalcSourceTags
                        objParameter = DirectCast(kvp.Value, ClassClientTagDataForCalcs)
                        ListOfTags.Add(objParameter.TagName)
                    Next
                    ' Copying into a fresh array gives callers a snapshot they can use after the
                    ' lock is released.
                    ReDim ArrayOfValues(ListOfTags.Count - 1)
                    ListOfTags.CopyTo(ArrayOfValues, 0)
                End If
            End SyncLock
            Return ArrayOfValues
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassParameter: GetCalcSourceTags: Main Exception: " & ex.Message())
            End If
            Return Array.Empty(Of String)()
        End Try
    End Function

    '=========================================================================
    Friend Function GetCalcReferencedTags() As String()
        ' Only parameters sourced as Calc report referenced tags. JSON parameters get an empty
        ' array here even when SetupJSONCalc has filled colCalcSourceTags.
        If m_ParameterSource <> ParameterSourceType.Calc Then
            Return Array.Empty(Of String)()
        End If
        Return Me.GetCalcSourceTags()
    End Function


    ''' <summary>
    ''' Builds the same kind of snapshot as GetCalcSourceTags, but from
    ''' colSetAlarmTextCalcSourceTags, locked on that dictionary; on any exception it logs and
    ''' returns an empty array.
    ''' </summary>
    Friend Function GetSetAlarmTextCalcSourceTags() As String()
        Try
            Dim ArrayOfValues() As String = Array.Empty(Of String)()
            If colSetAlarmTextCalcSourceTags Is Nothing Then Return ArrayOfValues
            SyncLock colSetAlarmTextCalcSourceTags
                If colSetAlarmTextCalcSourceTags.Count > 0 Then
                    Dim ListOfTags As New List(Of Object)
                    Dim objParameter As ClassClientTagDataForCalcs
                    For Each kvp As KeyValuePair(Of String, Object) In colSetAlarmTextCalcSourceTags
                        objParameter = DirectCast(kvp.Value, ClassClientTagDataForCalcs)
                        ListOfTags.Add(objParameter.TagName)
                    Next
                    ReDim ArrayOfValues(ListOfTags.Count - 1)
                    ListOfTags.CopyTo(ArrayOfValues, 0)
                End If
            End SyncLock
            Return ArrayOfValues
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassParameter: GetSetAlarmTextCalcSourceTags: Main Exception: " & ex.Message())
            End If
            Return Array.Empty(Of String)()
        End Try
    End Function


    ''' <summary>
    ''' Works on one character: each listed symbol, including space and the double quote (Chr(34)),
    ''' becomes "_" and anything else is returned unchanged. So "Tank-1.Level" mapped character by
    ''' character gives "Tank_1_Level".
    ''' </summary>
    Private Function CleanTagChar(SourceTagChar As Char) As Char
        If SourceTagChar = "+" _
                        Or SourceTagChar = "-" _
                        Or SourceTagChar = " " _
                        Or SourceTagChar = "." _
                        Or SourceTagChar = "/" _
                        Or SourceTagChar = "\" _
                        Or SourceTagChar = "!" _
                        Or SourceTagChar = "#" _
                        Or SourceTagChar = "$" _
                        Or SourceTagChar = "*" _
                        Or SourceTagChar = "(" _
                        Or SourceTagChar = ")" _
                        Or SourceTagChar = "[" _
                        Or SourceTagChar = "]" _
                        Or SourceTagChar = "|" _
                        Or SourceTagChar = "%" _
                        Or SourceTagChar = "^" _
                        Or SourceTagChar = "!" _
                        Or SourceTagChar = Chr(34) _
                        Or SourceTagChar = "&" Then
            Return "_"c
        End If
        Return SourceTagChar
    End Function

End Class
