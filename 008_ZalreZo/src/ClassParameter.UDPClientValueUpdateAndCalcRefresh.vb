' Feeds new values into a parameter from two sources, UDP client tag updates and evaluated
' calculation or JSON expressions, and also sets the OPC communication enable flag.
' UDPClientValueUpdate substitutes or holds values on bad quality, applies an optional bitmask and
' then gain and offset, passes the result to UpdateValue, refreshes read quality and raises one
' alarm per fail or recover transition. CalcRefresh checks the quality of every calculation
' source, evaluates m_Parser, converts the double result to the parameter's data type with the
' same gain and offset, and skips UpdateValue when the value is unchanged and already good. The
' methods share the class's quality fields, gain/offset flags and m_ValueToUse, and each does
' nothing when the parameter's source type or configuration does not match.
Imports System.Runtime.Serialization
Imports System.Text

Partial Friend Class ClassParameter
    Implements ISerializable

#Region "Definitions"

#End Region


    ''' <summary>
    ''' Entry point for a value arriving from a UDP client tag; it is ignored unless the parameter's
    ''' source is UDPClientTag. The pipeline order is fixed: timestamp choice, bad-quality
    ''' substitution or hold, bitmask, gain/offset, UpdateValue, read-quality refresh, then
    ''' fail/recover alarming, and every step after the bad-quality branch reads the possibly
    ''' rewritten TagQuality rather than the incoming one.
    ''' </summary>
    Friend Sub UDPClientValueUpdate(Value As Object, TimeStamp As DateTime, TagQuality As Boolean, OPCQuality As Short)
        If m_ParameterSource = ParameterSourceType.UDPClientTag Then
            ' Unless the source's own timestamp is to be kept, the incoming TimeStamp is discarded
            ' and replaced by the local clock, in UTC or local time depending on TimeStampIsUTC;
            ' the SetToTagValue branch below may still overwrite it with a stored timestamp.
            If TimeStampFromOPC = False Then
                If TimeStampIsUTC Then
                    TimeStamp = DateTime.UtcNow
                Else
                    TimeStamp = DateTime.Now
                End If
            End If
            Try

                ' Set OPCQuality
                m_OPCQuality = OPCQuality
                ' m_ActualQuality records the raw quality from the source before any substitution,
                ' so it stays False even when a default or stored value is later reported as good.
                m_ActualQuality = TagQuality

                ' Bad-quality path: the configured policy decides whether a substitute value is
                ' published as good, the raw value is published as bad, or nothing is published at
                ' all.
                If TagQuality = False Then
                    ' SetToDefaults flips TagQuality to True, so the parameter shows
                    ' m_DefaultValue as a good value and the alarm logic further down treats this
                    ' update as a recovery, not a failure.
                    If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                        TagQuality = True
                        Value = m_DefaultValue
                    End If
                    ' SetToTagValue only substitutes once a stored value exists
                    ' (m_LastTagForSourceOnBadQualityValueSet); until then TagQuality stays False
                    ' and the raw incoming value is published with bad quality by the next check.
                    ' The stored timestamp replaces the one chosen above.
                    If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue AndAlso m_LastTagForSourceOnBadQualityValueSet Then
                        TagQuality = True
                        Value = m_LastTagForSourceOnBadQualityValue
                        TimeStamp = m_LastTagForSourceOnBadQualityValueTimeStamp
                    End If
                    ' HoldToLastGoodValue skips UpdateValue entirely so the previous value stays
                    ' in place; read quality and alarming below still run with TagQuality False.
                    If Not m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                        UpdateValue(Value, TimeStamp, False, TagQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    End If
                Else
                    ' Starts True and is cleared only when the bitmask cannot be applied, in which
                    ' case the value is discarded and Nothing is published with bad quality.
                    Dim ValueQuality As Boolean = True
                    ' Bitmask processing happens before gain and offset, so the gain is applied to
                    ' the masked (and possibly compressed) integer, not to the raw value.
                    If m_UseBitmask Then
                        ' When bitmasking is enabled but the mask did not parse into
                        ' m_BitmaskAsUInt64, every good update is turned into a bad one.
                        If m_BitmaskAsUInt64IsValid Then
                            ' The unmasked input is kept so the raw value is still available after
                            ' Value is replaced by the masked result.
                            m_PreviousBitmaskRawValue = Value
                            ' Compress mode keeps only the bits selected by the mask and packs
                            ' them together, instead of leaving them in place. Example: value 13
                            ' ("1101") with mask "1010" selects characters 0 and 2, giving "10",
                            ' so the parameter receives 2.
                            If m_BitmaskCompress Then
                                ' An empty mask string selects no bits, so the compressed result
                                ' is 0.
                                If m_BitmaskAsBinaryString.Length > 0 Then
                                    ' Now start with the Target
                                    Dim TargetValue As String = Convert.ToString(Convert.ToInt64(Value), 2)
                                    Dim BitmaskValue As String = m_BitmaskAsBinaryString
                                    ' Trimming removes leading characters, so both strings keep
                                    ' their low-order bits aligned on the right. Example: value 5
                                    ' ("101") with mask "11010" trims the mask to "010", which
                                    ' selects the middle "0" and yields 0.
                                    If TargetValue.Length > BitmaskValue.Length Then
                                        ' Trim the Target to be the same length as the mask since this is what you are going to compare against
                                        TargetValue = TargetValue.Remove(0, TargetValue.Length - BitmaskValue.Length)
                                    ElseIf TargetValue.Length < BitmaskValue.Length Then
                                        ' Trim the Mask to be the same length as the target value
                                        BitmaskValue = BitmaskValue.Remove(0, BitmaskValue.Length - TargetValue.Length)
                                    End If

                                    ' Just to be safe get the two char arrays covered to either the length of TargetValue or BitmaskValue
                                    Dim TargetArray() As Char = TargetValue.ToCharArray
                                    Dim BitmaskArray() As Char = BitmaskValue.ToCharArray

                                    Dim ResultBuilder As New StringBuilder()
                                    ' Walks the mask left to right and copies the target character
                                    ' at each position where the mask has a "1", preserving bit
                                    ' order from high to low.
                                    For Loopx As Integer = 0 To BitmaskArray.Length - 1
                                        If CStr(BitmaskArray(Loopx)) = "1" Then
                                            ResultBuilder.Append(TargetArray(Loopx))
                                        End If
                                    Next
                                    ' If the mask has no "1" bits within the compared length,
                                    ' nothing was selected and the result is 0 instead of parsing
                                    ' an empty string.
                                    If ResultBuilder.Length > 0 Then
                                        Value = Convert.ToInt64(ResultBuilder.ToString, 2)
                                    Else
                                        Value = 0
                                    End If
                                Else
                                    Value = 0
                                End If
                                ' Set whenever a mask was applied in either mode, including the
                                ' cases where the result is 0.
                                m_PreviousBitmaskUpdate = True
                            Else
                                ' Non-compress mode keeps the selected bits in their original
                                ' positions. Example: 13 And mask 10 is binary 1101 And 1010,
                                ' which is 1000, so the value becomes 8.
                                Try
                                    ' Convert.ToUInt64 throws for negative numbers and values it
                                    ' cannot convert; that marks the value bad rather than
                                    ' publishing an unmasked number.
                                    Value = Convert.ToUInt64(Value) And m_BitmaskAsUInt64
                                    m_PreviousBitmaskUpdate = True
                                Catch ex As Exception
                                    ValueQuality = False
                                End Try

                            End If
                        Else
                            ValueQuality = False
                        End If
                    End If
                    If ValueQuality Then
                        ' Linear scaling: value times m_Gain plus m_Offset, e.g. 50 with gain 2
                        ' and offset 10 becomes 110. If the value cannot be converted to Double
                        ' the exception is swallowed, Value stays unscaled and
                        ' m_PreviousGainOffsetUpdate is left as it was.
                        If m_UseGainOffset Then
                            Try
                                Dim TempD As Double = CDbl(Value) * m_Gain + m_Offset
                                m_PreviousGainOffsetUpdate = True
                                Value = TempD
                            Catch ex As Exception
                            End Try
                        End If
                        ' Good path: publishes the masked and scaled value with the source's
                        ' quality and the timestamp chosen above.
                        UpdateValue(Value, TimeStamp, False, TagQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    Else
                        ' Bitmask failure path: Nothing is published with quality False, even
                        ' though the source reported good quality.
                        UpdateValue(Nothing, TimeStamp, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    End If
                End If
                ' Runs for every outcome, including HoldToLastGoodValue, using TagQuality after
                ' any substitution, so a substituted value counts as a good read.
                UpdateReadQuality(TagQuality)
                localQualityClientUpdate()
                ' OK now for the Alarming for tag client fail/recover
                If TagQuality Then
                    ' m_TagClientFailure makes alarming edge-triggered: the Good alarm is queued
                    ' only on the first good update after a failure, not on every good update.
                    If m_TagClientFailure Then
                        ' The failure flag is cleared below even when alarms are not queued, so
                        ' turning IncludeTagErrorsInAlarms on later does not produce a stale
                        ' recovery alarm.
                        If IncludeTagErrorsInAlarms Then
                            Dim NewAlarm As ClassAlarmToProcess
                            ' The alarm carries the parameter's current value; it stays 0 when
                            ' m_ValueToUse cannot be converted to a number.
                            Dim ValueToPass As Double = 0
                            Try
                                ValueToPass = Convert.ToDouble(m_ValueToUse)
                            Catch ex As Exception
                                'Ignore errors as we can get true or false as the value which would not convert to double
                            End Try

                            If OEM_ZALDETOR = True Then
                                ' Good and Bad entries use the same first argument, m_FullTagPath
                                ' & "_TagClient"; keep the two identical if either changes. With
                                ' OEM_ZALDETOR the tag path replaces "Tag Client" as the third
                                ' argument.
                                NewAlarm = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & m_UDPClientItem & " is Good", False, ValueToPass, TimeStamp, 0, False, False)
                            Else
                                ' The Good entry differs from the Bad entry only in the message
                                ' suffix, the False flag and the 0 where the Bad entry passes 5;
                                ' both share the same first argument so the two refer to the same
                                ' alarm.
                                NewAlarm = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & m_UDPClientItem & " is Good", False, ValueToPass, TimeStamp, 0, False, False)
                            End If

                            ' The alarm queue is locked for the enqueue, so other code that locks
                            ' the same queue object never sees it mid-update.
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(NewAlarm)
                            End SyncLock
                        End If

                        m_TagClientFailure = False
                    End If
                Else
                    ' Only Log once
                    If m_TagClientFailure = False Then
                        ' Bad-quality transition: the alarm, the error log entry and the failure
                        ' flag are handled once, and repeated bad updates are suppressed until a
                        ' good update resets m_TagClientFailure.
                        If IncludeTagErrorsInAlarms Then
                            Dim NewAlarm As ClassAlarmToProcess
                            Dim ValueToPass As Double = 0
                            Try
                                ValueToPass = Convert.ToDouble(m_ValueToUse)
                            Catch ex As Exception
                                'Ignore errors as we can get true or false as the value which would not convert to double
                            End Try

                            If OEM_ZALDETOR = True Then
                                ' Same construction as the recovery alarm but with True and 5 and
                                ' a "Bad" message, so both entries pair up under the m_FullTagPath
                                ' & "_TagClient" key.
                                NewAlarm = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & m_UDPClientItem & " is Bad", True, ValueToPass, TimeStamp, 5, False, False)
                            Else
                                NewAlarm = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & m_UDPClientItem & " is Bad", True, ValueToPass, TimeStamp, 5, False, False)
                            End If

                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(NewAlarm)
                            End SyncLock
                        End If

                        ' The error log entry is written only on the transition into failure, and
                        ' independently of whether alarms are enabled.
                        If IncludeTagErrorsInErrorLog Then
                            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: TagClientValueUpdate : Tag " & m_FullTagPath & " Tag " & m_FullTagPath & " has Tag Client Quality Failure from " & m_UDPClientItem)
                        End If
                        ' Set regardless of the alarm and log switches, so the next good update is
                        ' recognised as a recovery.
                        m_TagClientFailure = True
                    End If

                End If
            Catch ex As Exception
                ' Any failure inside the pipeline is logged and swallowed; steps already
                ' completed, such as the quality fields set at the top, are not rolled back.
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: UDPClientValueUpdate: Main Exception: " & ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Re-evaluates the expression for a Calc or JSON parameter and publishes the result through
    ''' UpdateValue. Evaluation is skipped when any source tag is bad; a failed evaluation marks the
    ''' parameter bad without publishing a value; an unchanged result with good quality is not
    ''' republished.
    ''' </summary>
    Private Sub CalcRefresh()
        If m_ParameterSource = ParameterSourceType.Calc Or m_ParameterSource = ParameterSourceType.JSON Then
            ' With no parser there is nothing to evaluate and the parameter is left untouched.
            If m_Parser IsNot Nothing Then
                'Check to see if any of the items in colCalcSourceTags have a Quality of false, if so we can ignore the calc run completely.
                Dim SourceQuality As Boolean = True
                ' All sources are checked, and one bad or unreadable source is enough to skip the
                ' evaluation; with no sources the calculation always runs.
                If colCalcSourceTags.Count > 0 Then
                    For Each TagClientData As ClassClientTagDataForCalcs In colCalcSourceTags.Values
                        Try
                            If TagClientData.Quality = False Then
                                SourceQuality = False
                            End If
                        Catch
                            ' A source whose Quality cannot be read counts as bad.
                            SourceQuality = False
                        End Try
                    Next

                End If
                ' Only this branch evaluates; otherwise the parameter is forced bad in the Else
                ' branch without publishing a new value.
                If SourceQuality Then
                    Dim ValuesSame As Boolean = False
                    Try
                        ' The result is read back through ValueAsDouble or ValueAsString below,
                        ' after Evaluate has run; an exception from Evaluate or anything else not
                        ' caught inside a case reaches the outer Catch and ends the method.
                        m_Parser.Evaluate()
                        Dim CalcQuality As Boolean = True
                        ' Each numeric case follows the same steps: read the double, apply gain
                        ' and offset, convert to the target type (a failed conversion sets
                        ' CalcQuality False), compare with the current value, then publish only if
                        ' different.
                        Select Case m_DataType
                            Case DataTypeTypes.DoubleFloat
                                Dim NewItem As Double
                                Try
                                    Dim dblNewItem As Double   'Values are stored in Parser as doubles so I will start there
                                    dblNewItem = m_Parser.ValueAsDouble
                                    ' Same linear scaling as the UDP path: result times m_Gain
                                    ' plus m_Offset.
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    NewItem = CDbl(dblNewItem)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                ' The comparison uses the non-short-circuit And, so the conversion
                                ' of m_ValueToUse always runs; if it throws, ValuesSame stays
                                ' False and the value is republished.
                                If CalcQuality Then
                                    Try
                                        ' An equal value is still republished when the current
                                        ' Quality is False, so a calculation that recovers with
                                        ' the same number clears the bad state.
                                        If NewItem = Convert.ToDouble(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch ex As Exception
                                        'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    ' The existing m_ValueTime is passed rather than a new time;
                                    ' CalcQuality is False only when the conversion failed, in
                                    ' which case NewItem holds the type's default.
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Case DataTypeTypes.IntegerNumber
                                'Shorts in VB are actually System.Int16, so will use Shortintger as our Short here, as well as UShortInteger as our UShort
                                Dim NewItem As Integer
                                Try
                                    Dim dblNewItem As Double   'Values are stored in Parser as doubles so I will start there
                                    dblNewItem = m_Parser.ValueAsDouble
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    ' CInt rounds to the nearest integer with halves to even, so
                                    ' 2.5 becomes 2 and 3.5 becomes 4; values outside the Integer
                                    ' range throw and mark the result bad.
                                    NewItem = CInt(dblNewItem)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToInt32(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            ' Discrete values get no gain or offset.
                            Case DataTypeTypes.LogicalDiscrete
                                Dim NewItem As Boolean
                                Try
                                    ' The double result is converted implicitly to Boolean: 0
                                    ' becomes False and any other number, such as 2 or -0.5,
                                    ' becomes True.
                                    NewItem = m_Parser.ValueAsDouble
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToBoolean(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Case DataTypeTypes.ByteInteger
                                'Shorts in VB are actually System.Int16, so will use Shortintger as our Short here, as well as UShortInteger as our UShort
                                Dim NewItem As Byte
                                Try
                                    Dim dblNewItem As Double   'Values are stored in Parser as doubles so I will start there
                                    dblNewItem = m_Parser.ValueAsDouble
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    ' CByte accepts only 0 to 255 after rounding, so a scaled
                                    ' result such as 300 or -1 throws and the parameter is
                                    ' published with quality False and value 0.
                                    NewItem = CByte(dblNewItem)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToByte(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Case DataTypeTypes.LongInteger
                                'Shorts in VB are actually System.Int16, so will use Shortintger as our Short here, as well as UShortInteger as our UShort
                                Dim NewItem As Long
                                Try
                                    Dim dblNewItem As Double   'Values are stored in Parser as doubles so I will start there
                                    dblNewItem = m_Parser.ValueAsDouble
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    NewItem = CLng(dblNewItem)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToInt64(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Case DataTypeTypes.SByteInteger
                                'Shorts in VB are actually System.Int16, so will use Shortintger as our Short here, as well as UShortInteger as our UShort
                                Dim NewItem As SByte
                                Try
                                    Dim dblNewItem As Double   'Values are stored in Parser as doubles so I will start there
                                    dblNewItem = m_Parser.ValueAsDouble
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    ' CSByte limits the result to -128 to 127 after rounding;
                                    ' anything outside throws and marks the calculation bad.
                                    NewItem = CSByte(dblNewItem)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToSByte(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Case DataTypeTypes.ShortInteger
                                'Shorts in VB are actually System.Int16, so will use Shortintger as our Short here, as well as UShortInteger as our UShort
                                Dim NewItem As Short
                                Try
                                    Dim dblNewItem As Double   'Values are stored in Parser as doubles so I will start there
                                    dblNewItem = m_Parser.ValueAsDouble
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    NewItem = CShort(dblNewItem)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToInt16(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Case DataTypeTypes.SingleFloat
                                Dim NewItem As Single
                                Try
                                    Dim dblNewItem As Double
                                    dblNewItem = m_Parser.ValueAsDouble
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    ' CSng narrows the double to single precision, so the compared
                                    ' and published value may differ slightly from the parser's
                                    ' double result.
                                    NewItem = CSng(dblNewItem)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToSingle(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Case DataTypeTypes.UIntegerNumber
                                Dim NewItem As UInteger
                                Try
                                    Dim dblNewItem As Double   'Values are stored in Parser as doubles so I will start there
                                    dblNewItem = m_Parser.ValueAsDouble
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    NewItem = CUInt(dblNewItem)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToUInt32(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Case DataTypeTypes.ULongInteger
                                'Shorts in VB are actually System.Int16, so will use Shortintger as our Short here, as well as UShortInteger as our UShort
                                Dim NewItem As ULong
                                Try
                                    Dim dblNewItem As Double   'Values are stored in Parser as doubles so I will start there
                                    dblNewItem = m_Parser.ValueAsDouble
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    ' Negative results cannot convert to ULong and mark the
                                    ' calculation bad.
                                    NewItem = CType(dblNewItem, ULong)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToUInt64(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            Case DataTypeTypes.UShortInteger
                                'Shorts in VB are actually System.Int16, so will use Shortintger as our Short here, as well as UShortInteger as our UShort
                                Dim NewItem As UShort
                                Try
                                    Dim dblNewItem As Double   'Values are stored in Parser as doubles so I will start there
                                    dblNewItem = m_Parser.ValueAsDouble
                                    If m_UseGainOffset Then
                                        Try
                                            dblNewItem = dblNewItem * m_Gain + m_Offset
                                            m_PreviousGainOffsetUpdate = True
                                        Catch
                                            m_PreviousGainOffsetUpdate = False
                                        End Try
                                    End If
                                    NewItem = CUShort(dblNewItem)
                                Catch ex As Exception
                                    CalcQuality = False
                                End Try
                                If CalcQuality Then
                                    Try
                                        If NewItem = Convert.ToUInt16(m_ValueToUse) And Quality Then
                                            ValuesSame = True
                                        End If
                                    Catch 'could not convert to double, set not valuessame
                                    End Try
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                            ' Every other data type is published as the parser's string result; if
                            ' it cannot be read, an empty string is published with quality False.
                            Case Else
                                Dim NewItem As String
                                Try
                                    NewItem = m_Parser.ValueAsString
                                Catch ex As Exception
                                    CalcQuality = False
                                    NewItem = ""
                                End Try
                                If CalcQuality Then
                                    ' Only text and JSON parameters are compared with the current
                                    ' value; for other data types reaching this branch ValuesSame
                                    ' stays False and the string is always republished.
                                    If m_DataType = DataTypeTypes.TextString Or m_DataType = DataTypeTypes.JSON Then
                                        Try
                                            If Quality And Convert.ToString(m_ValueToUse) = NewItem Then
                                                ValuesSame = True
                                            End If
                                        Catch
                                            'could not convert to string, set not valuessame
                                        End Try
                                    End If
                                End If
                                If ValuesSame = False Then
                                    UpdateValue(NewItem, m_ValueTime, False, CalcQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                End If
                        End Select
                    Catch ex As Exception
                        ' Evaluation failure: all three quality fields are cleared and quality
                        ' clients are notified, but no value is published, and Exit Sub skips the
                        ' m_ActualQuality update below.
                        m_ActualQuality = False
                        m_OPCQuality = 0
                        Quality = False
                        localQualityClientUpdate()
                        Exit Sub
                    End Try

                    ' Copies whatever Quality holds after UpdateValue, or the unchanged Quality
                    ' when the result was the same, into m_ActualQuality.
                    m_ActualQuality = Quality
                Else
                    ' Bad-source path: same quality reset as an evaluation failure, with the
                    ' current value left in place.
                    m_ActualQuality = False
                    m_OPCQuality = 0
                    Quality = False
                    localQualityClientUpdate()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies a value from the tag that controls OPC communication for this parameter. It runs
    ''' only when an OPC item exists, its enable-comm feature is on and a control tag name is
    ''' configured.
    ''' </summary>
    Friend Sub UpdateOPCEnableComm(Value As Object, TimeStamp As Date, TagQuality As Boolean)
        If m_ParameterOPCItem IsNot Nothing Then
            If m_ParameterOPCItem.m_OPCEnableComm Then
                If m_ParameterOPCItem.m_OPCEnableCommTag <> "" Then
                    Try
                        ' Diagnostic trace: written to the error log only when tag tracking and
                        ' error logging are both on and this parameter's path is one of the
                        ' tracked tags.
                        If FENREVELTags.TrackTags Then
                            If FENREVELLogs.m_LogErrors Then
                                If FENREVELTags.TrackingTags.ContainsKey(m_FullTagPath) Then
                                    FENREVELLogs.LogError("Tracking Tag: UpdateOPCEnableComm: Value: " & Value.ToString & " Quality: " & TagQuality.ToString)
                                End If
                            End If
                        End If
                        ' Bad-quality values never change the enable state, so communication stays
                        ' as it was while the control tag is unreadable.
                        If TagQuality Then
                            Dim OPCEnableCommPrevious As Boolean = EnableOPCComm
                            Try
                                ' CBool maps numbers to True when non-zero and parses
                                ' "True"/"False" strings; a value it cannot convert is ignored and
                                ' EnableOPCComm keeps its previous setting.
                                EnableOPCComm = CBool(Value)
                            Catch
                            End Try
                        End If
                    Catch ex As Exception
                        ' Errors here are logged and swallowed so a faulty control value does not
                        ' propagate to the caller.
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: UpdateOPCEnableComm: Main Exception: " & ex.Message)
                    End Try
                End If
            End If
        End If
    End Sub

End Class
