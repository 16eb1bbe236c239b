' Feeds one source tag's update into a calculated parameter and re-evaluates the calculation when
' every needed source is good. The method looks up the source's entry in one of two dictionaries
' and raises alarms on quality transitions. It then conditions the value and stores it on the
' entry: the calc's own result replaces it when the calc is one of its own sources, the
' bad-quality mode may substitute it, and a bitmask may apply. AVG and MOVSUM sources go into
' their time-frame queues, and those not flagged as regular calc sources stop there; the rest
' become parser variables, after SetupCalc has built the parser on first use. With
' localSetAlarmText False the typed, scaled result goes through UpdateValue and failures mark the
' calc bad; with it True a separate parser produces alarm text, and JSON-sourced parameters are
' handed to JSONClientValueUpdate first.
Imports System.Collections.Concurrent
Imports Confluent.Kafka
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports Avro
Imports Bestcode.MathParser
Imports Lextm.SharpSnmpLib
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ZalreZo.ModuleCommon

Partial Friend Class ClassParameter
    Implements ISerializable

    ''' <summary>
    ''' Entry point for one update from a source tag. SourceTag must match a key in
    ''' colCalcSourceTags, or in colSetAlarmTextCalcSourceTags when localSetAlarmText is True. With
    ''' an unknown key the call only logs and counts, then leaves all state untouched. Value,
    ''' TimeStamp and TagQuality are ByVal and may be rewritten inside before they are stored on the
    ''' source entry and fed to the parser.
    ''' </summary>
    Friend Sub CalcTagClientValueUpdate(ByVal SourceTag As String, ByVal Value As Object, ByVal TimeStamp As Date, ByVal TagQuality As Boolean, ByVal localSetAlarmText As Boolean, ByVal fromProcessAllClientRawValues As Boolean)
        ' Counted at the very start of each call, so the count includes calls that later return
        ' early or are handed to the JSON path.
        TestInstrumentation.IncrementCalcEval(m_FullTagPath)

        'NEW WAY OF HANDLING JSON !!
        If m_ParameterSource = ParameterSourceType.JSON Then
            ' JSON-sourced parameters are handled wholly by JSONClientValueUpdate. None of the
            ' calc, alarm-text, alarm or tracking logic below runs for them, whatever
            ' localSetAlarmText says.
            JSONClientValueUpdate(SourceTag, Value, TimeStamp, TagQuality)
            Exit Sub
        End If

        ' Only calc-sourced parameters take the calculation path. A parameter with any other
        ' source type can still get past this line, but only for the alarm-text path.
        If m_ParameterSource <> ParameterSourceType.Calc AndAlso localSetAlarmText = False Then Exit Sub
        ' The alarm-text path requires an alarm whose text is set by calculation. This guard is
        ' also what lets the alarm-text evaluation further down use m_ParameterAlarm without its
        ' own null check.
        If localSetAlarmText AndAlso (m_ParameterAlarm Is Nothing OrElse m_ParameterAlarm.m_SetAlarmText <> SetAlarmTextTypes.Calculation) Then Exit Sub

        ' Tracking log of the raw incoming value, written before any conditioning. A matching line
        ' after conditioning is written once the value is stored, so for a tracked tag the two
        ' lines can be compared.
        If FENREVELTags.TrackTags AndAlso FENREVELLogs.m_LogErrors Then
            If FENREVELTags.TrackingTags.ContainsKey(m_FullTagPath) Then
                FENREVELLogs.LogError("Tracking Tag: CalcTagClientValueUpdate: SourceTag: " & SourceTag & " Value: " & Convert.ToString(Value) & " Quality: " & TagQuality.ToString)
            End If
        End If

        ' Holds the stored state of the source that triggered this call (Value, Quality, TimeStamp
        ' and its role flags). It is read for transition detection and written back once the value
        ' has been conditioned.
        Dim ClientTagDataForCalcs As ClassClientTagDataForCalcs = Nothing

        ' Exceptions not handled by the inner Try blocks land in the outer Catch at the end. There
        ' the calc is marked bad on the calculation path, and the failure is ignored on the
        ' alarm-text path.
        Try

            Dim LastTagQuality As Boolean
            ' Used twice: first to gate the own-result evaluation of a calc that is one of its own
            ' sources, then to gate the main evaluation. It starts False, so when the first use is
            ' skipped the own-result step does not run.
            Dim AllSourcesQualityOK As Boolean = False
            Dim ok As Boolean = False
            ' The two paths keep separate source dictionaries, so a tag can be a source of the
            ' calculation and of the alarm text independently. When the key is absent, ok stays
            ' False and the whole body below is skipped.
            If localSetAlarmText Then
                If colSetAlarmTextCalcSourceTags.ContainsKey(SourceTag) Then
                    ClientTagDataForCalcs = CType(colSetAlarmTextCalcSourceTags.Item(SourceTag), ClassClientTagDataForCalcs)
                    ok = True
                End If
            Else
                If colCalcSourceTags.ContainsKey(SourceTag) Then
                    ClientTagDataForCalcs = CType(colCalcSourceTags.Item(SourceTag), ClassClientTagDataForCalcs)
                    ok = True
                End If
            End If

            If ok Then

                ' Quality stored by the previous update of this source. Comparing it with
                ' TagQuality detects transitions, so the alarms below fire once per change rather
                ' than on every update.
                LastTagQuality = ClientTagDataForCalcs.Quality
                ' Bad to good: only a transition raises anything, and only when
                ' IncludeTagErrorsInAlarms is set. Unlike the bad transition, recovery writes no
                ' error-log line.
                If TagQuality Then
                    If LastTagQuality = False Then
                        If IncludeTagErrorsInAlarms Then
                            'Create alarm for transition to good quality
                            Dim dblValueToUse As Double = 0.0
                            Try
                                ' The alarm carries the parameter's current value. If m_ValueToUse
                                ' cannot be converted to Double, the alarm is still raised, with
                                ' 0.0.
                                dblValueToUse = Convert.ToDouble(m_ValueToUse)
                            Catch
                            End Try

                            Dim at As ClassAlarmToProcess
                            If OEM_ZALDETOR Then
                                ' The two forms differ only in the third argument: the tag
                                ' path under OEM_ZALDETOR, and the literal "Tag Client"
                                ' otherwise. The Good and the Bad alarm share the same first
                                ' argument, m_FullTagPath & "_CalcTagClient".
                                at = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Good", False, dblValueToUse, TimeStamp, 0, False, False)
                            Else
                                ' The Good alarm passes False and 0 in the two positions where the
                                ' Bad alarm passes True and 5. Both states of this condition use
                                ' the same identifier, m_FullTagPath & "_CalcTagClient".
                                at = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Good", False, dblValueToUse, TimeStamp, 0, False, False)
                            End If

                            ' AlarmsToProcessQueue is reached through FENREVELAlarms rather than
                            ' owned by this instance. Every enqueue in this method therefore locks
                            ' the queue object itself.
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(at)
                            End SyncLock
                        End If
                    End If
                Else
                    ' Good to bad: raises the Bad alarm when IncludeTagErrorsInAlarms is set.
                    ' Independently, it writes an error-log line when IncludeTagErrorsInErrorLog
                    ' and error logging are both on. A source that stays bad repeats neither.
                    If LastTagQuality Then
                        If IncludeTagErrorsInAlarms Then
                            'Create alarm for transition to bad quality
                            Dim dblValueToUse As Double = 0.0
                            Try
                                dblValueToUse = Convert.ToDouble(m_ValueToUse)
                            Catch
                            End Try

                            Dim at As ClassAlarmToProcess
                            If OEM_ZALDETOR Then
                                at = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Bad", True, dblValueToUse, TimeStamp, 5, False, False)
                            Else
                                at = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Bad", True, dblValueToUse, TimeStamp, 5, False, False)
                            End If

                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(at)
                            End SyncLock
                        End If
                        If IncludeTagErrorsInErrorLog Then
                            If FENREVELLogs.m_LogErrors Then
                                FENREVELLogs.LogError("ClassParameter: CalcTagClientValueUpdate : Tag " & m_FullTagPath & " has Tag Client Quality Failure from " & SourceTag)
                            End If
                        End If
                    End If
                End If

                If localSetAlarmText Then
                    ' On the alarm-text path a bad source leaves here, after the transition
                    ' alarm, storing its quality but without touching the alarm-text parser.
                    If TagQuality = False Then
                        ' Only Quality is written, so the entry keeps its previous Value and
                        ' TimeStamp. The stored bad quality is what the source-quality check of
                        ' later alarm-text updates reads.
                        ClientTagDataForCalcs.Quality = False
                        Exit Sub
                    End If
                Else

                    'These are lower level tags - just update the quality
                    If ClientTagDataForCalcs.CalcTagIsOneOfTheSourceTags Then

                        ' When the calc tag is listed among its own sources, the parser is
                        ' evaluated before this source's variable is touched. That result, scaled
                        ' and converted to m_DataType, replaces the incoming value. Other sources
                        ' go straight to the bad-quality and bitmask handling.
                        Dim OKToUpdate As Boolean = False

                        'Don't do the standard checking for AVG and MOVSUM - handled differently
                        If (Not (IsAVGCalc Or IsMOVSUMCalc)) OrElse ClientTagDataForCalcs.IsRegularCalc Then

                            'check if ok to evaluate calc
                            If localSetAlarmText Then
                                If m_SetAlarmTextParser IsNot Nothing Then OKToUpdate = True
                            Else
                                ' The own-result evaluation is allowed only when m_Parser already
                                ' exists. For AVG and MOVSUM calcs it also needs this entry to be
                                ' flagged IsRegularCalc. In this branch localSetAlarmText is
                                ' False, so the alarm-text parser is never the one checked, and
                                ' m_Parser may still be Nothing before the lazy SetupCalc further
                                ' down has run.
                                If m_Parser IsNot Nothing Then OKToUpdate = True
                            End If
                        End If

                        If OKToUpdate Then

                            ' Assume good, then look for a bad source. The dictionary cannot be
                            ' empty here, because the triggering entry was just found in it.
                            AllSourcesQualityOK = True
                            If localSetAlarmText Then
                                If colSetAlarmTextCalcSourceTags.Count > 0 Then
                                    'check quality of all sources
                                    For Each cltdc As ClassClientTagDataForCalcs In colSetAlarmTextCalcSourceTags.Values
                                        Try
                                            ' A bad source counts only when the entry being
                                            ' updated is not flagged CalcTagIsOneOfTheSourceTags.
                                            ' An exception while reading an entry counts as bad,
                                            ' and the loop stops at the first bad result.
                                            If ClientTagDataForCalcs.CalcTagIsOneOfTheSourceTags = False AndAlso cltdc.Quality = False Then
                                                AllSourcesQualityOK = False
                                                Exit For
                                            End If
                                        Catch
                                            AllSourcesQualityOK = False
                                            Exit For
                                        End Try
                                    Next
                                End If
                            Else
                                If colCalcSourceTags.Count > 0 Then
                                    'check quality of all sources
                                    For Each cltdc As ClassClientTagDataForCalcs In colCalcSourceTags.Values
                                        Try
                                            ' Same rule as the alarm-text loop above, applied to
                                            ' colCalcSourceTags.
                                            If ClientTagDataForCalcs.CalcTagIsOneOfTheSourceTags = False AndAlso cltdc.Quality = False Then
                                                AllSourcesQualityOK = False
                                                Exit For
                                            End If
                                        Catch
                                            AllSourcesQualityOK = False
                                            Exit For
                                        End Try
                                    Next
                                End If
                            End If

                        End If

                        ' If OKToUpdate was False, AllSourcesQualityOK is still False from its
                        ' declaration. The block is then skipped, and Value and TagQuality pass
                        ' through unchanged.
                        If AllSourcesQualityOK Then

                            Try

                                If localSetAlarmText = False OrElse (m_ParameterSource = ParameterSourceType.Calc) Then

                                    ' TagQuality is cleared first and set back only once the
                                    ' result has converted to m_DataType. A failed evaluation or
                                    ' conversion therefore falls into the bad-quality handling
                                    ' below, with the incoming Value left in place.
                                    TagQuality = False

                                    ' This evaluation uses the variables as left by earlier
                                    ' updates, because this source's own variable is set only
                                    ' later in the call.
                                    m_Parser.Evaluate()
                                    Select Case m_DataType
                                        ' DoubleFloat keeps the scaled result as is. Each numeric
                                        ' case below repeats the same steps and differs only in
                                        ' the final conversion.
                                        Case DataTypeTypes.DoubleFloat
                                            Try

                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        ' Gain is applied before offset: a parser result of
                                                        ' 12.5 with gain 2 and offset -5 gives 12.5 * 2 - 5
                                                        ' = 20. m_PreviousGainOffsetUpdate records whether
                                                        ' the latest scaling step succeeded.
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                Value = CDbl(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case DataTypeTypes.IntegerNumber
                                            Try

                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                ' CInt rounds to the nearest integer, with ties
                                                ' going to the even one: a scaled 20.5 becomes 20
                                                ' and 21.5 becomes 22. A result outside the Integer
                                                ' range throws, the Catch swallows it, and
                                                ' TagQuality stays False.
                                                Value = CInt(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case DataTypeTypes.LogicalDiscrete
                                            Try

                                                ' Discrete values take no gain or offset. Zero gives
                                                ' False; any other result, such as 0.001 or -3,
                                                ' gives True.
                                                If m_Parser.ValueAsDouble = 0 Then
                                                    Value = False
                                                Else
                                                    Value = True
                                                End If
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case DataTypeTypes.ByteInteger
                                            Try

                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                ' CByte accepts only 0 to 255 after rounding. A
                                                ' scaled 300 throws, so the update is treated as bad
                                                ' quality rather than wrapped.
                                                Value = CByte(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        ' Long, SByte, Short, UInteger, ULong and UShort follow
                                        ' the same pattern: scale, convert with the matching VB
                                        ' conversion, and set TagQuality only if that conversion
                                        ' does not overflow.
                                        Case DataTypeTypes.LongInteger
                                            Try
                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                Value = CLng(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case DataTypeTypes.SByteInteger
                                            Try
                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                ' The SByte range is -128 to 127, so a scaled -129
                                                ' fails the conversion and leaves TagQuality False.
                                                Value = CSByte(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case DataTypeTypes.ShortInteger
                                            Try
                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                Value = CShort(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case DataTypeTypes.SingleFloat
                                            Try
                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                ' CSng narrows the scaled Double to single
                                                ' precision. A value beyond the Single range becomes
                                                ' infinity instead of throwing, so this case still
                                                ' sets TagQuality True.
                                                Value = CSng(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case DataTypeTypes.UIntegerNumber
                                            Try
                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                ' CUInt rejects negatives after rounding. A scaled
                                                ' -0.4 becomes 0, but -1 throws, and the update is
                                                ' then treated as bad.
                                                Value = CUInt(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case DataTypeTypes.ULongInteger
                                            Try
                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                Value = CULng(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case DataTypeTypes.UShortInteger
                                            Try
                                                'get value and cast to real data type
                                                Dim TempValue As Double = CType(m_Parser.ValueAsDouble, Double)

                                                'apply gain and offset
                                                If m_UseGainOffset Then
                                                    Try
                                                        TempValue = (TempValue * m_Gain) + m_Offset
                                                        m_PreviousGainOffsetUpdate = True
                                                    Catch
                                                        m_PreviousGainOffsetUpdate = False
                                                    End Try
                                                End If

                                                Value = CUShort(TempValue)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                        Case Else
                                            Try
                                                ' Any other data type takes the parser's string
                                                ' result unscaled; gain and offset are not applied
                                                ' to text anywhere in this method.
                                                Value = CStr(m_Parser.ValueAsString)
                                                TagQuality = True
                                            Catch ex As Exception
                                            End Try
                                    End Select

                                End If

                            Catch
                            End Try

                        End If

                    End If

                    ' Bad quality here is either the incoming quality or a failed own-result
                    ' evaluation. The calc is marked bad and its clients notified before any
                    ' substitution. A substituted value below makes this source count as good
                    ' again, so the evaluation further down can still run and set the calc's
                    ' quality afresh.
                    If TagQuality = False Then

                        m_ActualQuality = False
                        m_OPCQuality = 0
                        localQualityClientUpdate()

                        ' SetToDefaults treats the source as good with m_DefaultValue, so the
                        ' parser receives the default in place of the bad value.
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                            TagQuality = True
                            Value = m_DefaultValue
                        End If

                        ' SetToTagValue applies only once a value has been recorded, which
                        ' m_LastTagForSourceOnBadQualityValueSet signals; until then the source
                        ' stays bad. The recorded timestamp replaces the incoming one too.
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue AndAlso m_LastTagForSourceOnBadQualityValueSet Then
                            TagQuality = True
                            Value = m_LastTagForSourceOnBadQualityValue
                            TimeStamp = m_LastTagForSourceOnBadQualityValueTimeStamp
                        End If

                        ' HoldToLastGoodValue returns before the entry is written, so the entry
                        ' keeps its last Value, Quality and TimeStamp and the parser keeps the
                        ' variable's last value. Any other mode continues with bad quality, which
                        ' is stored on the entry and, unless the entry is flagged
                        ' CalcTagIsOneOfTheSourceTags, stops the evaluation at the quality check
                        ' below.
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                            Exit Sub
                        End If

                    ElseIf m_UseBitmask AndAlso m_BitmaskAsUInt64IsValid Then

                        ' Bitmasking applies only to good values, and only when the mask is valid
                        ' as a UInt64. The unmasked value is kept in m_PreviousBitmaskRawValue
                        ' before masking.
                        m_PreviousBitmaskRawValue = Value

                        'apply bitmask
                        If m_BitmaskCompress Then

                            ' Compress mode gathers the value bits that sit under the mask's 1
                            ' bits and packs them into a smaller number, instead of leaving them
                            ' in place.
                            If m_BitmaskAsBinaryString.Length > 0 Then

                                ' Convert.ToInt64 rounds a fractional value to the nearest integer
                                ' first. A value that cannot convert is not caught here and
                                ' reaches the outer handler, which marks the calc bad.
                                Dim ValueAsBinary As String = System.Convert.ToString(System.Convert.ToInt64(Value), 2)
                                Dim MaskAsBinary As String = m_BitmaskAsBinaryString

                                ' The two binary strings are aligned on their low-order end, and
                                ' the longer one loses leading characters. Example: value 45 is
                                ' 101101 and the mask is 110. The value is trimmed to 101, the
                                ' mask's two 1s select 1 and 0, giving binary 10, so Value becomes
                                ' 2.
                                If ValueAsBinary.Length > MaskAsBinary.Length Then
                                    ValueAsBinary = ValueAsBinary.Remove(0, ValueAsBinary.Length - MaskAsBinary.Length)
                                ElseIf ValueAsBinary.Length < MaskAsBinary.Length Then
                                    ' When the value is shorter, the mask drops its leading
                                    ' characters instead. Those positions would only have selected
                                    ' leading zeros, which do not change the packed number.
                                    ' Example: value 5 (101) with mask 11110 uses mask 110 and
                                    ' also gives 2.
                                    MaskAsBinary = MaskAsBinary.Remove(0, MaskAsBinary.Length - ValueAsBinary.Length)
                                End If

                                Dim ValueCharArray() As Char = ValueAsBinary.ToCharArray
                                Dim MaskCharArray() As Char = MaskAsBinary.ToCharArray

                                Dim sb As New Text.StringBuilder

                                For ndx As Integer = 0 To MaskCharArray.Length - 1
                                    If CStr(MaskCharArray(ndx)) = "1" Then sb.Append(ValueCharArray(ndx))
                                Next

                                ' A mask with no 1 bits in the compared range selects nothing, so
                                ' the result is 0.
                                If sb.Length > 0 Then
                                    'Convert the data to integer and set as the value
                                    Value = System.Convert.ToInt64(sb.ToString, 2)
                                Else
                                    Value = 0
                                End If

                            Else
                                ' An empty mask string yields 0 for every value in compress mode.
                                Value = 0
                            End If

                            ' Set once compress mode finishes, including when the result is 0.
                            m_PreviousBitmaskUpdate = True

                        Else
                            'Non compress bitmask
                            Try
                                ' Non-compress mode keeps bits in place: 45 And 6 (101101 And
                                ' 000110) gives 4. Value becomes a UInt64, which the parser step
                                ' widens to Double. A value that cannot convert to UInt64, such as
                                ' a negative number, leaves Value unmasked and
                                ' m_PreviousBitmaskUpdate unchanged.
                                Value = System.Convert.ToUInt64(Value) And m_BitmaskAsUInt64
                                m_PreviousBitmaskUpdate = True
                            Catch ex As Exception
                            End Try
                        End If

                    End If

                End If

                ' The conditioned value, quality and timestamp are stored together. Both quality
                ' checks of this and later calls read Quality from these entries, so this write
                ' must come before the check further down.
                ClientTagDataForCalcs.Quality = TagQuality
                ClientTagDataForCalcs.TimeStamp = TimeStamp
                ClientTagDataForCalcs.Value = Value

                ' Second tracking log, showing the value after own-result substitution,
                ' bad-quality fallback and bitmask, to set beside the raw value logged on entry.
                If FENREVELTags.TrackTags AndAlso FENREVELLogs.m_LogErrors Then
                    If FENREVELTags.TrackingTags.ContainsKey(m_FullTagPath) Then
                        FENREVELLogs.LogError("Tracking Tag: CalcTagClientValueUpdate: SourceTag: " & SourceTag & " Value After Gain and Offset: " & Convert.ToString(Value) & " Quality: " & TagQuality.ToString)
                    End If
                End If

                'Don't update the source tag - just setting a "source" to evaluate the calc..done above
                If localSetAlarmText = False Then

                    'Added to handle AVG and MOVSUM calcs
                    If IsAVGCalc Then
                        ' For an AVG calc, the AVG sources feed time-frame queues under the
                        ' m_AVGTags lock. The last source quality is recorded, and a good value is
                        ' appended with its timestamp to every time frame registered for this
                        ' source; bad values are not queued.
                        If ClientTagDataForCalcs.IsAVGCalc Then
                            SyncLock m_AVGTags
                                If m_AVGTags.ContainsKey(SourceTag) Then
                                    ' Recorded only when the source is registered in m_AVGTags, so
                                    ' an unregistered source never changes the state read by the
                                    ' MOVBADQUALITY check.
                                    m_LastQualityFromSourceForMOVBADQUALITY = TagQuality
                                    If TagQuality Then
                                        Dim al As List(Of Object) = CType(m_AVGTags.Item(SourceTag), List(Of Object))
                                        For Each CurrentTagAndTimeFrame As ClassTagAndTimeFrame In al
                                            'add value to AVG queue
                                            CurrentTagAndTimeFrame.AddValue(Value, TimeStamp)
                                        Next
                                    End If
                                End If
                            End SyncLock
                        End If
                        ' Sources not flagged IsRegularCalc end here, before the parser is
                        ' touched; only regular sources continue to the variable update and
                        ' evaluation. With OEMCodeIsMOVBADQUALITY set, a bad last source quality
                        ' also forces the calc bad on the way out.
                        If ClientTagDataForCalcs.IsRegularCalc = False Then
                            'Don't exit out if IsRegularCalc is true...just skip the MOVBADQUALITY check below
                            If OEMCodeIsMOVBADQUALITY AndAlso m_LastQualityFromSourceForMOVBADQUALITY = False Then
                                'Make the Quality Bad
                                m_ActualQuality = False
                                m_OPCQuality = 0
                                Quality = False
                                localQualityClientUpdate()
                            End If
                            Exit Sub
                        End If
                    End If
                    If IsMOVSUMCalc Then
                        ' MOVSUM, MOVMIN and MOVMAX sources share one dictionary, m_MOVSUMTags.
                        ' For each of these flags set on the entry, a good value is appended to
                        ' the lists registered for this source, under the same lock.
                        If ClientTagDataForCalcs.IsMOVSUMCalc Then
                            'See if this source tag is a MOVSUM and add to MOVSUM queue
                            Dim tmpTag As String
                            If ClientTagDataForCalcs.IsMOVSUM Then
                                tmpTag = SourceTag
                                SyncLock m_MOVSUMTags
                                    If m_MOVSUMTags.ContainsKey(tmpTag) Then
                                        ' As on the AVG path, the last quality is recorded even
                                        ' when the value is bad and is not queued.
                                        m_LastQualityFromSourceForMOVBADQUALITY = TagQuality
                                        If TagQuality Then
                                            Dim al As List(Of Object) = CType(m_MOVSUMTags.Item(tmpTag), List(Of Object))
                                            For Each CurrentTagAndTimeFrame As ClassTagAndTimeFrameMOVSUM In al
                                                'add value to MOVSUM queue
                                                CurrentTagAndTimeFrame.AddValue(Value, TimeStamp)
                                            Next
                                        End If
                                    End If
                                End SyncLock
                            End If
                            If ClientTagDataForCalcs.IsMOVMIN Then
                                tmpTag = SourceTag
                                SyncLock m_MOVSUMTags
                                    If m_MOVSUMTags.ContainsKey(tmpTag) Then
                                        m_LastQualityFromSourceForMOVBADQUALITY = TagQuality
                                        If TagQuality Then
                                            Dim al As List(Of Object) = CType(m_MOVSUMTags.Item(tmpTag), List(Of Object))
                                            For Each CurrentTagAndTimeFrame As ClassTagAndTimeFrameMOVSUM In al
                                                'add value to MOVSUM queue
                                                CurrentTagAndTimeFrame.AddValue(Value, TimeStamp)
                                            Next
                                        End If
                                    End If
                                End SyncLock
                            End If
                            If ClientTagDataForCalcs.IsMOVMAX Then
                                tmpTag = SourceTag
                                SyncLock m_MOVSUMTags
                                    If m_MOVSUMTags.ContainsKey(tmpTag) Then
                                        m_LastQualityFromSourceForMOVBADQUALITY = TagQuality
                                        If TagQuality Then
                                            Dim al As List(Of Object) = CType(m_MOVSUMTags.Item(tmpTag), List(Of Object))
                                            For Each CurrentTagAndTimeFrame As ClassTagAndTimeFrameMOVSUM In al
                                                'add value to MOVSUM queue

                                                CurrentTagAndTimeFrame.AddValue(Value, TimeStamp)

                                                ' MOVMAX additions can be traced in a per-tag custom
                                                ' log. The timestamp is converted to UTC only for
                                                ' the log line; the queued value keeps the original
                                                ' TimeStamp.
                                                If FENREVELLogs.m_LogTransactionsCalcs Then
                                                    Try
                                                        Dim tmpTimeStamp As Date = TimeStamp
                                                        ' ToUniversalTime treats a timestamp of Unspecified
                                                        ' kind as local time and shifts it by the local
                                                        ' offset.
                                                        If tmpTimeStamp.Kind <> DateTimeKind.Utc Then tmpTimeStamp = tmpTimeStamp.ToUniversalTime
                                                        ' Value is Nothing here only if the caller passed
                                                        ' Nothing with good quality. Logging it as Null
                                                        ' avoids calling ToString on Nothing.
                                                        If Value Is Nothing Then
                                                            FENREVELLogs.LogCustom("CalcTagMOVMAX_" & FullTagPath, "Adding value : Value is Null Timestamp: " & tmpTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                                                        Else
                                                            FENREVELLogs.LogCustom("CalcTagMOVMAX_" & FullTagPath, "Adding value : " & Value.ToString & " Timestamp: " & tmpTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                            Next
                                        Else
                                            If FENREVELLogs.m_LogTransactionsCalcs Then
                                                FENREVELLogs.LogCustom("CalcTagMOVMAX_" & FullTagPath, "*** Value is Bad Quality, was not added to queue.")
                                            End If
                                        End If
                                    End If
                                End SyncLock
                            End If

                        End If
                        ' Same exit as on the AVG path: sources of a MOVSUM calc that are not
                        ' flagged IsRegularCalc never reach the parser here.
                        If ClientTagDataForCalcs.IsRegularCalc = False Then
                            'Don't exit out if IsRegularCalc is true...just skip the MOVBADQUALITY check below
                            If OEMCodeIsMOVBADQUALITY AndAlso m_LastQualityFromSourceForMOVBADQUALITY = False Then
                                'Make the Quality Bad
                                m_ActualQuality = False
                                m_OPCQuality = 0
                                Quality = False
                                localQualityClientUpdate()
                            End If
                            Exit Sub
                        End If
                    End If

                End If

                'Lazy parser creation
                If localSetAlarmText Then
                    ' SetupCalc builds the parser on first use, with True selecting the alarm-text
                    ' parser. It must exist before the SetVariable and Evaluate calls below, which
                    ' use it without a null check.
                    If m_SetAlarmTextParser Is Nothing Then
                        SetupCalc(True)
                    End If
                Else
                    If m_Parser Is Nothing Then
                        SetupCalc(False)
                    End If
                End If

                'Pass the source value to the parser
                If TagQuality Then

                    ' Only good values reach the parser, each as a Double or a String under the
                    ' name CleanTagName(SourceTag). A bad source leaves its variable at the last
                    ' good value. If Value is Nothing with good quality, GetType throws and the
                    ' outer handler marks the calc bad.
                    Select Case Value.GetType

                        Case GetType(Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), CType(Value, Double), Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), CType(Value, Double), Nothing)
                            End If

                        Case GetType(Integer)
                            ' Integer and the other numeric types are widened to Double, so an
                            ' integer source of 7 becomes the parser variable 7.0.
                            Dim tmp As Double = CType(Value, Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            End If

                        Case GetType(String)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), CType(Value, String), Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), CType(Value, String), Nothing)
                            End If

                        ' Booleans reach the parser as 1 for True and 0 for False. This matches
                        ' how results are read back as discrete values: zero is False, anything
                        ' else is True.
                        Case GetType(Boolean)
                            If localSetAlarmText Then
                                If CType(Value, Boolean) = True Then
                                    'something b not equall to 0 will be interpreted as TRUE
                                    'something A not equal to 1 will be interpreted as FALSE
                                    m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), 1, Nothing)
                                Else
                                    m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), 0, Nothing)
                                End If
                            Else
                                If CType(Value, Boolean) = True Then
                                    m_Parser.SetVariable(CleanTagName(SourceTag), 1, Nothing)
                                Else
                                    m_Parser.SetVariable(CleanTagName(SourceTag), 0, Nothing)
                                End If
                            End If

                        Case GetType(Single)
                            Dim tmp As Double = CType(Value, Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            End If

                        Case GetType(SByte)
                            Dim tmp As Double = CType(Value, Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            End If

                        Case GetType(Byte)
                            Dim tmp As Double = CType(Value, Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            End If

                        Case GetType(Short)
                            Dim tmp As Double = CType(Value, Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            End If

                        Case GetType(UShort)
                            Dim tmp As Double = CType(Value, Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            End If

                        Case GetType(UInteger)
                            Dim tmp As Double = CType(Value, Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            End If

                        Case GetType(Long)
                            Dim tmp As Double = CType(Value, Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            End If

                        Case GetType(ULong)
                            ' UInt64 values above 2^53 lose precision when widened to Double:
                            ' 9007199254740993 becomes 9007199254740992.
                            Dim tmp As Double = CType(Value, Double)
                            If localSetAlarmText Then
                                m_SetAlarmTextParser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            Else
                                m_Parser.SetVariable(CleanTagName(SourceTag), tmp, Nothing)
                            End If

                        ' A value of any runtime type not listed above, such as Decimal or Date,
                        ' is treated as a bad source. On the calc path the calc is marked bad and
                        ' clients are notified; the entry's quality is set bad, and the method
                        ' returns without evaluating.
                        Case Else
                            'Ignore other data types
                            If localSetAlarmText = False Then
                                m_ActualQuality = False
                                m_OPCQuality = 0
                                Quality = False
                                localQualityClientUpdate()
                            End If
                            ClientTagDataForCalcs.Quality = False

                            ' This Bad alarm can fire although the incoming quality was good,
                            ' because the type is checked only after the transition alarms. It
                            ' fires only when the entry was good before this call.
                            If LastTagQuality AndAlso IncludeTagErrorsInAlarms Then
                                'Create alarm for transition to bad quality
                                Dim dblValueToUse As Double = 0.0
                                Try
                                    dblValueToUse = Convert.ToDouble(m_ValueToUse)
                                Catch
                                End Try

                                Dim at As ClassAlarmToProcess
                                If OEM_ZALDETOR Then
                                    at = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Bad", True, dblValueToUse, TimeStamp, 5, False, False)
                                Else
                                    at = New ClassAlarmToProcess(m_FullTagPath & "_CalcTagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & SourceTag & " is Bad", True, dblValueToUse, TimeStamp, 5, False, False)
                                End If

                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(at)
                                End SyncLock
                            End If

                            ' Returning here skips the evaluation, so this call produces no new
                            ' result.
                            Exit Sub

                    End Select
                End If

                'use the highest quality of the sources.
                AllSourcesQualityOK = True
                ' The stored quality of every source entry, including the one just written, gates
                ' the evaluation. A bad entry, or an exception while reading one, stops the loop
                ' with AllSourcesQualityOK False. When the entry just updated is flagged
                ' CalcTagIsOneOfTheSourceTags, no entry can fail the check and evaluation
                ' proceeds.
                If localSetAlarmText Then
                    If colSetAlarmTextCalcSourceTags.Count > 0 Then
                        'check quality of all sources
                        For Each cltdc As ClassClientTagDataForCalcs In colSetAlarmTextCalcSourceTags.Values
                            Try
                                If ClientTagDataForCalcs.CalcTagIsOneOfTheSourceTags = False AndAlso cltdc.Quality = False Then
                                    AllSourcesQualityOK = False
                                    Exit For
                                End If
                            Catch
                                AllSourcesQualityOK = False
                                Exit For
                            End Try
                        Next
                    End If
                Else
                    If colCalcSourceTags.Count > 0 Then
                        'check quality of all sources
                        For Each cltdc As ClassClientTagDataForCalcs In colCalcSourceTags.Values
                            Try
                                If ClientTagDataForCalcs.CalcTagIsOneOfTheSourceTags = False AndAlso cltdc.Quality = False Then
                                    AllSourcesQualityOK = False
                                    Exit For
                                End If
                            Catch
                                AllSourcesQualityOK = False
                                Exit For
                            End Try
                        Next
                    End If
                End If

                If AllSourcesQualityOK Then

                    'Evaluate the calc
                    'Write the value to the calcs source
                    Dim evaluated As Boolean = False

                    ' The evaluation has its own handler, so a parser failure marks the calc bad
                    ' and returns without reaching the outer handler.
                    Try

                        Dim tmpString As String
                        Dim originalValueWithDataType As Object

                        If localSetAlarmText Then

                            ' On the alarm-text path the result is used only as text. m_CommonTime
                            ' takes the source timestamp, UpdateAlarmTextToUse receives the
                            ' string, and the alarm records it as its last text. Failures while
                            ' reading or applying the text are swallowed.
                            m_SetAlarmTextParser.Evaluate()

                            Try

                                tmpString = CStr(m_SetAlarmTextParser.ValueAsString)
                                m_CommonTime = TimeStamp
                                UpdateAlarmTextToUse(tmpString)
                                m_ParameterAlarm.m_LastAlarmTextValue = tmpString
                                m_ParameterAlarm.m_LastAlarmTextValueSet = True
                            Catch

                            End Try

                        Else

                            ' On the calc path the result is scaled and converted to m_DataType,
                            ' then compared with m_ValueToUse to decide whether UpdateValue must
                            ' run.
                            m_Parser.Evaluate()

                            Dim UpdateCalcNow As Boolean = False

                            originalValueWithDataType = Nothing

                            ' IsCalcValueGood falls to False when reading, scaling, converting or
                            ' comparing throws. The update then still goes through, flagged bad.
                            Dim IsCalcValueGood As Boolean = True

                            'Special Code Version of Value to Use With Data Types
                            Select Case m_DataType

                                Case DataTypeTypes.DoubleFloat
                                    Dim o As New Object

                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                ' Same scaling as the own-result step: result *
                                                ' m_Gain + m_Offset.
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        ' The typed value is captured before the comparison. If
                                        ' the comparison throws, UpdateValue still gets the new
                                        ' value, flagged bad.
                                        originalValueWithDataType = o

                                        Dim ValueAsDouble As Double = CType(o, Double)

                                        ' With And, both sides are evaluated, so an m_ValueToUse
                                        ' that cannot convert throws even when Quality is False.
                                        ' An unchanged result means equal to m_ValueToUse while
                                        ' Quality is already good, so a bad calc is updated even
                                        ' when its value is identical.
                                        If ValueAsDouble = Convert.ToDouble(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.IntegerNumber

                                    Dim o As New Object
                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        ' The conversion to Integer comes before
                                        ' originalValueWithDataType is set. An overflow therefore
                                        ' leaves it Nothing, and UpdateValue receives Nothing
                                        ' flagged bad. Rounding is to the nearest integer with
                                        ' ties to even: 2.5 becomes 2 and 3.5 becomes 4.
                                        Dim ValueAsInteger As Integer = CType(o, Integer)

                                        originalValueWithDataType = ValueAsInteger

                                        If ValueAsInteger = Convert.ToInt32(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.LogicalDiscrete

                                    Dim ValueAsBoolean As Boolean
                                    Try

                                        ' Discrete results take no scaling: zero is False,
                                        ' anything else True. When the result matches m_ValueToUse
                                        ' under good quality, originalValueWithDataType stays
                                        ' Nothing, and no update follows in that case.
                                        If CType(m_Parser.ValueAsDouble, Double) = 0 Then
                                            'something A not equal to 1 will be interpreted as FALSE
                                            ValueAsBoolean = False
                                        Else
                                            'something b not equall to 0 will be interpreted as TRUE
                                            ValueAsBoolean = True
                                        End If

                                        If ValueAsBoolean = Convert.ToBoolean(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        Else
                                            originalValueWithDataType = ValueAsBoolean
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.ByteInteger

                                    Dim o As New Object
                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        ' Byte, Int64, SByte, Int16, UInt32, UInt64 and UInt16
                                        ' round and range-check the scaled Double in the same way.
                                        ' Out of range throws, IsCalcValueGood becomes False, and
                                        ' originalValueWithDataType stays Nothing.
                                        Dim ValueAsByte As Byte = CType(o, Byte)

                                        originalValueWithDataType = ValueAsByte

                                        If ValueAsByte = Convert.ToByte(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.LongInteger

                                    Dim o As New Object
                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        Dim ValueAsInt64 As Int64 = CType(o, Int64)

                                        originalValueWithDataType = ValueAsInt64

                                        If ValueAsInt64 = Convert.ToInt64(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.SByteInteger

                                    Dim o As New Object
                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        Dim ValueAsSByte As SByte = CType(o, SByte)

                                        originalValueWithDataType = ValueAsSByte

                                        If ValueAsSByte = Convert.ToSByte(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.ShortInteger

                                    Dim o As New Object
                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        Dim ValueAsInt16 As Int16 = CType(o, Int16)

                                        originalValueWithDataType = ValueAsInt16

                                        If ValueAsInt16 = Convert.ToInt16(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.SingleFloat

                                    Dim o As New Object
                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        ' Both sides of the comparison are Single, so results that
                                        ' differ only beyond single precision, such as 1.00000001
                                        ' and 1.0, count as unchanged.
                                        Dim ValueAsSingle As Single = CType(o, Single)

                                        originalValueWithDataType = ValueAsSingle

                                        If ValueAsSingle = Convert.ToSingle(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.UIntegerNumber

                                    Dim o As New Object
                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        Dim ValueAsUInteger As UInteger = CType(o, UInteger)

                                        originalValueWithDataType = ValueAsUInteger

                                        If ValueAsUInteger = Convert.ToUInt32(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.ULongInteger

                                    Dim o As New Object
                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        Dim ValueAsUInt64 As UInt64 = CType(o, UInt64)

                                        originalValueWithDataType = ValueAsUInt64

                                        If ValueAsUInt64 = Convert.ToUInt64(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case DataTypeTypes.UShortInteger

                                    Dim o As New Object
                                    Try

                                        'get value and cast to real data type
                                        o = CType(m_Parser.ValueAsDouble, Double)

                                        'apply gain and offset
                                        If m_UseGainOffset Then
                                            Try
                                                o = (CType(o, Double) * m_Gain) + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch
                                                m_PreviousGainOffsetUpdate = False
                                            End Try
                                        End If

                                        Dim ValueAsUInt16 As UInt16 = CType(o, UInt16)

                                        originalValueWithDataType = ValueAsUInt16

                                        If ValueAsUInt16 = Convert.ToUInt16(m_ValueToUse) And Quality Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        IsCalcValueGood = False
                                    End Try

                                Case Else 'TextString
                                    Dim ValueAsString As String
                                    Try
                                        ' Text results compare as strings. If m_ValueToUse is
                                        ' Nothing, Convert.ToString gives an empty string, so an
                                        ' empty result under good quality counts as unchanged.
                                        Dim o As Object = CType(m_Parser.ValueAsString, String)
                                        ValueAsString = CType(o, String)
                                        originalValueWithDataType = ValueAsString

                                        If Quality And Convert.ToString(m_ValueToUse) = ValueAsString Then
                                            'value did not change
                                            evaluated = True
                                        End If

                                    Catch ex As Exception
                                        ValueAsString = ""
                                        IsCalcValueGood = False
                                    End Try

                            End Select

                            Dim CalcTime As Date

                            ' The update is stamped with the current clock, UTC or local as
                            ' TimeStampIsUTC selects, not with the source's TimeStamp. When the
                            ' value is unchanged, CalcTime stays unset and UpdateValue is not
                            ' called.
                            If evaluated = False Then

                                If TimeStampIsUTC Then
                                    CalcTime = DateTime.UtcNow
                                Else
                                    CalcTime = DateTime.Now
                                End If

                                UpdateCalcNow = True

                            End If

                            If UpdateCalcNow Then

                                ' UpdateValue receives the typed result, the IsCalcValueGood flag
                                ' and the origin UpdateValueTypes.FromCalc.
                                UpdateValue(originalValueWithDataType, CalcTime, False, IsCalcValueGood, UpdateValueTypes.FromCalc, False, Nothing, False, 0, "", False)

                            End If

                            ' A calc that is one of its own sources writes its fresh result back
                            ' into the parser variable named after its own tag, so its next
                            ' evaluation sees it. The raw parser result is written without gain
                            ' and offset, cast to the target type and back to Double.
                            If ClientTagDataForCalcs.CalcTagIsOneOfTheSourceTags Then

                                Dim tmpDataType As DataTypeTypes
                                ' ObjectType has no fixed type, so the target type is taken from
                                ' the runtime type of Value as conditioned earlier in this call.
                                ' An unmatched type stays ObjectType, and no case below writes
                                ' anything.
                                If m_DataType = DataTypeTypes.ObjectType Then
                                    Select Case Value.GetType
                                        Case GetType(Double)
                                            tmpDataType = DataTypeTypes.DoubleFloat
                                        Case GetType(Integer)
                                            tmpDataType = DataTypeTypes.IntegerNumber
                                        Case GetType(String)
                                            tmpDataType = DataTypeTypes.TextString
                                        Case GetType(Boolean)
                                            tmpDataType = DataTypeTypes.LogicalDiscrete
                                        Case GetType(Single)
                                            tmpDataType = DataTypeTypes.SingleFloat
                                        Case GetType(SByte)
                                            tmpDataType = DataTypeTypes.SByteInteger
                                        Case GetType(Byte)
                                            tmpDataType = DataTypeTypes.ByteInteger
                                        Case GetType(Short)
                                            tmpDataType = DataTypeTypes.ShortInteger
                                        Case GetType(UShort)
                                            tmpDataType = DataTypeTypes.UShortInteger
                                        Case GetType(UInteger)
                                            tmpDataType = DataTypeTypes.UIntegerNumber
                                        Case GetType(Long)
                                            tmpDataType = DataTypeTypes.LongInteger
                                        Case GetType(ULong)
                                            tmpDataType = DataTypeTypes.ULongInteger
                                        Case Else
                                            tmpDataType = DataTypeTypes.ObjectType
                                    End Select
                                Else
                                    tmpDataType = m_DataType
                                End If

                                Select Case tmpDataType

                                    Case DataTypeTypes.DoubleFloat
                                        Try
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, Double)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.IntegerNumber
                                        Try
                                            ' Casting through Integer rounds the written-back
                                            ' value: a result of 7.6 is stored as 8.0, and 2.5 as
                                            ' 2.0.
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, Integer)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.LogicalDiscrete
                                        Try
                                            Dim tmpBool As Boolean
                                            ' Written back as 1 or 0, the same encoding used for
                                            ' Boolean source values.
                                            If m_Parser.ValueAsDouble = 0 Then
                                                'something A not equal to 1 will be interpreted as FALSE
                                                tmpBool = False
                                            Else
                                                'something b not equall to 0 will be interpreted as TRUE
                                                tmpBool = True
                                            End If

                                            If tmpBool Then
                                                m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), CType(1, Double), Nothing)
                                            Else
                                                m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), CType(0, Double), Nothing)
                                            End If
                                        Catch ex As Exception
                                        End Try

                                    ' JSON-typed parameters share the text case and write back the
                                    ' string result.
                                    Case DataTypeTypes.TextString, DataTypeTypes.JSON
                                        Try
                                            Dim tmp As String = CStr(m_Parser.ValueAsString)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.ByteInteger
                                        Try
                                            ' A narrowing cast that overflows throws, such as a
                                            ' result of 300 for Byte. The Catch then leaves the
                                            ' variable at its previous value.
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, Byte)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.LongInteger
                                        Try
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, Int64)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.SByteInteger
                                        Try
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, SByte)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.ShortInteger
                                        Try
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, Int16)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.SingleFloat
                                        Try
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, Single)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.UIntegerNumber
                                        Try
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, UInteger)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.ULongInteger
                                        Try
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, UInt64)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                    Case DataTypeTypes.UShortInteger
                                        Try
                                            Dim tmp As Double = CType(m_Parser.ValueAsDouble, UInt16)
                                            m_Parser.SetVariable(CleanTagName(ClientTagDataForCalcs.TagName), tmp, Nothing)
                                        Catch ex As Exception
                                        End Try

                                End Select
                            End If

                        End If

                    Catch ex As Exception
                        ' A failure not caught by the inner handlers ends the call with the calc
                        ' marked bad and clients notified. On the alarm-text path it is dropped.
                        If localSetAlarmText = False Then
                            m_ActualQuality = False
                            m_OPCQuality = 0
                            Quality = False
                            localQualityClientUpdate()
                        End If
                        Exit Sub
                    End Try
                    ' On success, the internal quality follows the Quality property as it stands
                    ' after the update.
                    If localSetAlarmText = False Then m_ActualQuality = Quality
                Else
                    ' When a source is bad, the calc goes bad without evaluating, and clients are
                    ' notified after the tracking log line. The alarm-text path changes nothing
                    ' here, so the previous alarm text stays.
                    If localSetAlarmText = False Then
                        m_ActualQuality = False
                        m_OPCQuality = 0
                        Quality = False
                    End If
                    If FENREVELTags.TrackTags AndAlso FENREVELLogs.m_LogErrors Then
                        If FENREVELTags.TrackingTags.ContainsKey(m_FullTagPath) Then
                            FENREVELLogs.LogError("Tracking Tag: CalcTagClientValueUpdate: SourceTag: " & SourceTag & " Calc is bad quality because one or more sources is bad")
                        End If
                    End If
                    If localSetAlarmText = False Then localQualityClientUpdate()
                End If
            End If
        Catch ex As Exception
            ' Last resort for exceptions from casts, bitmask conversion, queue handling or the
            ' parser feed. The calc path marks the calc bad; the alarm-text path ignores the
            ' failure.
            If localSetAlarmText = False Then
                m_ActualQuality = False
                m_OPCQuality = 0
                Quality = False
                localQualityClientUpdate()
            End If
        End Try

    End Sub

End Class
