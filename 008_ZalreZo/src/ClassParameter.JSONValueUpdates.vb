' Builds a parameter's value as a JSON string from a template in which JSONPath-selected tokens
' are replaced by the latest values of source tags. JSONClientValueUpdate handles one incoming
' source-tag value: it raises tag-client alarms when that tag's quality changes, applies the
' bad-quality substitution policy, and stores the value as a JToken per source tag. It then either
' re-parses the whole template or patches only the keys mapped to that tag, and writes the
' serialized text through UpdateReadQuality and UpdateValue. JSONStructureValueUpdate rebuilds the
' whole template when the template changed and is not supplied by a tag. Both methods share
' m_JToken, m_JSONSourceTagValues and m_JSONStructureChanged, and they clear the flag before
' re-parsing so that each template change is applied once.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json.Linq

Partial Friend Class ClassParameter
    Implements ISerializable

    ''' <summary>
    ''' Handles one value from a source tag. A SourceTag that is not a key of colCalcSourceTags
    ''' causes no update. Value, TagQuality and TimeStamp may be replaced by the bad-quality policy
    ''' before they are stored.
    ''' </summary>
    Private Sub JSONClientValueUpdate(SourceTag As String, Value As Object, TimeStamp As DateTime, TagQuality As Boolean)

        If TrackTags AndAlso m_LogErrors AndAlso TrackingTags.ContainsKey(m_FullTagPath) Then
            LogError("Tracking Tag: JSONClientValueUpdate: SourceTag: " & SourceTag & " Value: " & Value.ToString & " Quality: " & TagQuality.ToString)
        End If
        ' objClass holds the stored state for this source tag, and its Quality is the value from
        ' the previous update. That previous quality is compared with TagQuality so that alarms
        ' fire only on transitions.
        Dim objClass As ClassClientTagDataForCalcs = Nothing
        Try
            Dim m_Quality As Boolean
            Dim flgFound As Boolean = False
            If colCalcSourceTags.ContainsKey(SourceTag) Then
                objClass = colCalcSourceTags.Item(SourceTag)
                flgFound = True
            End If

            If flgFound Then
                m_Quality = objClass.Quality
                ' Alarms are raised only on a change: bad to good queues an "is Good" alarm, and
                ' good to bad queues an "is Bad" alarm. Good to good and bad to bad queue nothing.
                If TagQuality Then
                    If Not m_Quality AndAlso IncludeTagErrorsInAlarms Then
                        Dim alarm As ClassAlarmToProcess
                        Dim dblValue As Double = 0
                        Try
                            ' The parameter's current value goes with the alarm, and it is 0 when
                            ' that value is not numeric or cannot be converted.
                            dblValue = Convert.ToDouble(m_ValueToUse)
                        Catch ex As Exception
                        End Try
                        ' With OEM_ZALDETOR set, the third alarm argument is the tag path.
                        ' Otherwise it is the literal "Tag Client".
                        If OEM_ZALDETOR Then
                            alarm = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Good", False, dblValue, TimeStamp, 0, False, False)
                        Else
                            alarm = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Good", False, dblValue, TimeStamp, 0, False, False)
                        End If
                        ' The queue is locked so that this enqueue is serialized with any other
                        ' code that locks the same queue object.
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(alarm)
                        End SyncLock
                    End If
                Else
                    If m_Quality Then
                        If IncludeTagErrorsInAlarms Then
                            Dim alarm As ClassAlarmToProcess
                            Dim dblValue As Double = 0
                            Try
                                dblValue = Convert.ToDouble(m_ValueToUse)
                            Catch ex As Exception
                            End Try
                            If OEM_ZALDETOR Then
                                ' The bad-transition alarm differs from the good one only in its
                                ' message, its True flag and the 5 passed in place of 0.
                                alarm = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Bad", True, dblValue, TimeStamp, 5, False, False)
                            Else
                                alarm = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Bad", True, dblValue, TimeStamp, 5, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(alarm)
                            End SyncLock
                        End If
                        ' The error log entry is also written only on the good-to-bad transition,
                        ' not on every bad update.
                        If IncludeTagErrorsInErrorLog AndAlso FENREVELLogs.m_LogErrors Then
                            FENREVELLogs.LogError("ClassParameter: JSONClientValueUpdate : Tag " & m_FullTagPath & " has Tag Client Quality Failure from " & SourceTag)
                        End If
                    End If
                End If
                ' The policy is applied after the alarm checks, so alarms reflect the real
                ' incoming quality. With SetToDefaults, the default is stored as a good value.
                ' With SetToTagValue, the last stored value and its timestamp are used only once
                ' one has been set; otherwise the update stays bad. With HoldToLastGoodValue, the
                ' Try is left here, so the source tag keeps its previous state and no JSON rebuild
                ' happens. Any other policy lets the bad quality flow on.
                If Not TagQuality Then
                    If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                        TagQuality = True
                        Value = m_DefaultValue
                    End If
                    If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue AndAlso m_LastTagForSourceOnBadQualityValueSet Then
                        TagQuality = True
                        Value = m_LastTagForSourceOnBadQualityValue
                        TimeStamp = m_LastTagForSourceOnBadQualityValueTimeStamp
                    End If
                    If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                        Exit Try
                    End If
                End If
                ' The stored source-tag state is updated only after substitution, so it holds what
                ' the JSON will use.
                objClass.Quality = TagQuality
                objClass.TimeStamp = TimeStamp
                objClass.Value = Value
                Dim flgFromTagCollectionForJSON As Boolean = False
                Dim JToken1 As JToken = Nothing
                ' When the template itself comes from a tag and this update is from that tag,
                ' Value is the template text and is not stored as a key value. The change flag is
                ' raised only when the text differs, which avoids a re-parse when the same
                ' template arrives again.
                If m_JSONStructureFromTag And Not m_JSONStructureTag = "" AndAlso SourceTag = m_JSONStructureTag Then
                    flgFromTagCollectionForJSON = True
                    Try
                        Dim strStructure As String = CStr(Value)
                        If Not m_JSONStructureToUse = strStructure Then
                            m_JSONStructureToUse = strStructure
                            m_JSONStructureChanged = True
                        End If
                    Catch ex2 As Exception

                    End Try
                End If
                If TrackTags AndAlso m_LogErrors AndAlso TrackingTags.ContainsKey(m_FullTagPath) Then
                    LogError("Tracking Tag: JSONClientValueUpdate: SourceTag: " & SourceTag & " Value After Gain and Offset: " & Value.ToString & " Quality: " & TagQuality.ToString)
                End If

                ' Created lazily so that the lookups below never meet Nothing.
                If m_JSONSourceTagValues Is Nothing Then m_JSONSourceTagValues = New Dictionary(Of String, Object)

                ' Only good values are converted, so a bad update that is not substituted stores
                ' Nothing for this tag.
                If Not flgFromTagCollectionForJSON Then
                    If TagQuality Then
                        Try
                            ' Strings are tried as JSON first. Text that fails to parse becomes a
                            ' boolean if it is "true" or "false" in any case, then a double, and
                            ' otherwise a JSON string. For example, "42" parses to the integer 42,
                            ' "True" fails to parse but becomes true, and "abc" becomes the string
                            ' "abc". Double.TryParse uses the current culture.
                            If Value.GetType Is GetType(String) Then
                                Dim strJToken As String = CStr(Value)
                                Try
                                    JToken1 = JToken.Parse(strJToken)
                                Catch ex As Exception
                                    If strJToken.ToLower = "true" OrElse strJToken.ToLower = "false" Then
                                        JToken1 = CType(Boolean.Parse(strJToken.ToLower), JToken)
                                    Else
                                        Dim dblJToken As Double = 0
                                        If Double.TryParse(strJToken, dblJToken) Then
                                            JToken1 = CType(dblJToken, JToken)
                                        Else
                                            JToken1 = CType(strJToken, JToken)
                                        End If
                                    End If
                                End Try
                            ElseIf IsArray(Value) Then
                                ' Arrays are serialized element by element into a JArray rather
                                ' than turned into text.
                                JToken1 = JArray.FromObject(Value)
                            Else
                                ' Other types go through CStr and the same chain. For example, the
                                ' Integer 5 becomes "5" and parses to 5, and the Boolean True
                                ' becomes "True" and ends up as true.
                                Dim strJToken As String = CStr(Value)
                                Try
                                    JToken1 = JToken.Parse(strJToken)
                                Catch ex As Exception
                                    If strJToken.ToLower = "true" OrElse strJToken.ToLower = "false" Then
                                        JToken1 = CType(Boolean.Parse(strJToken.ToLower), JToken)
                                    Else
                                        Dim dblJToken As Double = 0
                                        If Double.TryParse(strJToken, dblJToken) Then
                                            JToken1 = CType(dblJToken, JToken)
                                        Else
                                            JToken1 = CType(strJToken, JToken)
                                        End If
                                    End If
                                End Try
                            End If
                        Catch
                            ' Any conversion failure leaves no value for this tag.
                            JToken1 = Nothing
                        End Try
                    End If

                    ' The dictionary keeps the latest token for every source tag, which the full
                    ' rebuild below needs to refill every key.
                    If m_JSONSourceTagValues.ContainsKey(SourceTag) Then
                        m_JSONSourceTagValues.Item(SourceTag) = JToken1
                    Else
                        m_JSONSourceTagValues.Add(SourceTag, JToken1)
                    End If
                End If

                Dim flgUpdateWithJSON As Boolean = False
                Dim objCalcUpdateValue As Object = Nothing
                Dim flgJSONOK As Boolean = True
                Dim flgJSONUnchanged As Boolean = False
                ' Full rebuild: the template is re-parsed, and for each index i every token
                ' matched by the JSONPath m_JSON_Keys(i) is replaced by the stored value of
                ' m_JSON_Tags(i). The two arrays are read in parallel by that index. A tag with no
                ' stored value yet gives Nothing as the replacement.
                If m_JSONStructureChanged Then
                    m_JSONStructureChanged = False
                    Try
                        ' A template that does not parse leaves m_JToken as Nothing, which marks
                        ' the result as failed below.
                        m_JToken = JToken.Parse(m_JSONStructureToUse)
                    Catch ex As Exception
                        m_JToken = Nothing
                        flgJSONOK = False
                    End Try
                    Try
                        If Not (m_JToken Is Nothing) Then
                            If Not (m_KeysAndTags Is Nothing) Then
                                For i As Integer = 0 To m_JSON_Keys.Length - 1
                                    Dim Json_Value As JToken = Nothing
                                    If m_JSONSourceTagValues.ContainsKey(m_JSON_Tags(i)) Then
                                        Json_Value = m_JSONSourceTagValues.Item(m_JSON_Tags(i))
                                    End If
                                    Dim ojtSelectTokens = m_JToken.SelectTokens(m_JSON_Keys(i))
                                    For Each token As JToken In ojtSelectTokens
                                        token.Replace(Json_Value)
                                    Next
                                Next
                            End If
                            Dim strJSONValue As String = m_JToken.ToString
                            objCalcUpdateValue = strJSONValue
                            ' No write happens when the parameter is already good and its current
                            ' value has exactly the same text as the new serialization.
                            If Me.Quality And Convert.ToString(m_ValueToUse) = strJSONValue Then
                                flgJSONUnchanged = True
                            End If
                        Else
                            flgJSONOK = False
                        End If
                    Catch ex As Exception
                        flgJSONOK = False
                    End Try
                Else
                    ' Incremental path: m_JToken keeps earlier replacements, so only the paths
                    ' mapped to this tag are patched. For example, if m_JSON_KeyIndexes maps "A"
                    ' to {0, 2}, only the paths m_JSON_Keys(0) and m_JSON_Keys(2) are replaced. A
                    ' tag with no mapping re-serializes the unchanged tree.
                    If Not flgFromTagCollectionForJSON Then
                        Try
                            If Not (m_JToken Is Nothing) Then
                                If m_JSON_KeyIndexes.ContainsKey(SourceTag) Then
                                    Dim Json_Value As JToken
                                    If m_JSONSourceTagValues.ContainsKey(SourceTag) Then
                                        Json_Value = m_JSONSourceTagValues.Item(SourceTag)
                                    Else
                                        Json_Value = Nothing
                                    End If
                                    Dim lstIndexes As List(Of Object) = m_JSON_KeyIndexes.Item(SourceTag)
                                    For Each index1 As Integer In lstIndexes
                                        Dim ojtSelectTokens = m_JToken.SelectTokens(m_JSON_Keys(index1))
                                        For Each token As JToken In ojtSelectTokens
                                            token.Replace(Json_Value)
                                        Next
                                    Next
                                End If
                                Dim strJSONValue As String = m_JToken.ToString
                                objCalcUpdateValue = strJSONValue
                                If Me.Quality And Convert.ToString(m_ValueToUse) = strJSONValue Then
                                    flgJSONUnchanged = True
                                End If
                            Else
                                flgJSONOK = False
                            End If
                        Catch ex As Exception
                            flgJSONOK = False
                        End Try
                    Else
                        ' A template-tag update whose text was unchanged writes nothing.
                        flgJSONUnchanged = True
                    End If
                End If
                ' The written timestamp is the processing time, in UTC or local time as
                ' TimeStampIsUTC selects, and not the source TimeStamp.
                Dim UTCTime As DateTime
                If Not flgJSONUnchanged Then
                    If TimeStampIsUTC Then
                        UTCTime = DateTime.UtcNow
                    Else
                        UTCTime = DateTime.Now
                    End If
                    flgUpdateWithJSON = True
                End If

                If flgUpdateWithJSON Then
                    ' A failed parse or patch is written as an empty string with bad quality
                    ' instead of partial JSON.
                    If Not flgJSONOK Then
                        objCalcUpdateValue = ""
                    End If
                    ' Read quality is set before the value is written. The JSON result is passed
                    ' to UpdateValue as a value that comes from a calculation.
                    UpdateReadQuality(flgJSONOK)
                    UpdateValue(objCalcUpdateValue, UTCTime, False, flgJSONOK, UpdateValueTypes.FromCalc, False, Nothing, False, 0, "", False)
                End If

            End If
        Catch ex As Exception
            ' Any unexpected failure forces every quality field to bad, notifies clients of the
            ' quality change and writes an empty value with the current time.
            m_ActualQuality = False
            m_OPCQuality = 0
            Me.Quality = False
            localQualityClientUpdate()
            Dim UTCTime As DateTime
            If TimeStampIsUTC Then
                UTCTime = DateTime.UtcNow
            Else
                UTCTime = DateTime.Now
            End If
            UpdateReadQuality(False)
            UpdateValue("", UTCTime, False, False, UpdateValueTypes.FromCalc, False, Nothing, False, 0, "", False)
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds the value after a template change for JSON-sourced parameters whose template is not
    ''' supplied by a tag, since JSONClientValueUpdate handles templates that come from a tag. It
    ''' uses the per-tag values already stored and does nothing unless m_JSONStructureChanged is
    ''' set.
    ''' </summary>
    Friend Sub JSONStructureValueUpdate()
        If m_ParameterSource = ParameterSourceType.JSON AndAlso Not (m_JSONStructureFromTag And Not m_JSONStructureTag = "") Then
            If m_JSONStructureChanged Then
                Try
                    ' The dictionary may not exist yet when no tag value has arrived. Creating it
                    ' here makes every key lookup miss, so those tokens are replaced by Nothing.
                    If m_JSONSourceTagValues Is Nothing Then m_JSONSourceTagValues = New Dictionary(Of String, Object)

                    Dim flgUpdateWithJSON As Boolean = False
                    Dim objCalcUpdateValue As Object = Nothing
                    Dim flgJSONOK As Boolean = True
                    Dim flgJSONUnchanged As Boolean = False
                    If m_JSONStructureChanged Then
                        ' The flag is cleared before parsing, so a template that fails to parse is
                        ' not retried until the flag is raised again.
                        m_JSONStructureChanged = False
                        Try
                            m_JToken = JToken.Parse(m_JSONStructureToUse)
                        Catch ex As Exception
                            m_JToken = Nothing
                            flgJSONOK = False
                        End Try
                        Try
                            If Not (m_JToken Is Nothing) Then
                                If Not (m_KeysAndTags Is Nothing) Then
                                    ' This is the same full replacement as in
                                    ' JSONClientValueUpdate: index i pairs the JSONPath
                                    ' m_JSON_Keys(i) with the source tag m_JSON_Tags(i).
                                    For i As Integer = 0 To m_JSON_Keys.Length - 1
                                        Dim Json_Value As JToken = Nothing
                                        If m_JSONSourceTagValues.ContainsKey(m_JSON_Tags(i)) Then
                                            Json_Value = m_JSONSourceTagValues.Item(m_JSON_Tags(i))
                                        End If
                                        Dim ojtSelectTokens = m_JToken.SelectTokens(m_JSON_Keys(i))
                                        For Each token As JToken In ojtSelectTokens
                                            token.Replace(Json_Value)
                                        Next
                                    Next
                                End If
                                Dim strJSONValue As String = m_JToken.ToString
                                objCalcUpdateValue = strJSONValue
                                ' The unchanged check matches the client path, so a rebuild that
                                ' yields the current text on a good parameter writes nothing.
                                If Me.Quality And Convert.ToString(m_ValueToUse) = strJSONValue Then
                                    flgJSONUnchanged = True
                                End If
                            Else
                                flgJSONOK = False
                            End If
                        Catch ex As Exception
                            flgJSONOK = False
                        End Try
                    End If
                    Dim UTCTime As DateTime
                    If Not flgJSONUnchanged Then
                        If TimeStampIsUTC Then
                            UTCTime = DateTime.UtcNow
                        Else
                            UTCTime = DateTime.Now
                        End If
                        flgUpdateWithJSON = True
                    End If
                    If flgUpdateWithJSON Then
                        If Not flgJSONOK Then
                            objCalcUpdateValue = ""
                        End If

                        ' Unlike the client path, read quality is not updated here, and only the
                        ' value and its good or bad flag are written.
                        UpdateValue(objCalcUpdateValue, UTCTime, False, flgJSONOK, UpdateValueTypes.FromCalc, False, Nothing, False, 0, "", False)
                    End If
                Catch ex As Exception
                    ' Failure handling matches the client path: all qualities are forced bad,
                    ' clients are notified, and an empty value is written with the current time.
                    Dim UTCTime As DateTime
                    If TimeStampIsUTC Then
                        UTCTime = DateTime.UtcNow
                    Else
                        UTCTime = DateTime.Now
                    End If
                    m_ActualQuality = False
                    m_OPCQuality = 0
                    Me.Quality = False
                    localQualityClientUpdate()
                    UpdateValue("", UTCTime, False, False, UpdateValueTypes.FromCalc, False, Nothing, False, 0, "", False)
                End Try
            End If
        End If
    End Sub

End Class
