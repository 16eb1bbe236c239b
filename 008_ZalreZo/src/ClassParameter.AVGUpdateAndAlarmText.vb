' Recomputes a calculated tag whose expression uses time-window results (averages, and moving sum,
' minimum and maximum), and builds the alarm text shown for the tag. AVGUpdate asks each monitored
' window frame for its value at the given time and copies any new value into the matching parser
' variable. It then evaluates the expression once, converts the result to the tag's data type with
' optional gain and offset, and writes it only when it differs from the current value or the
' quality is bad. Every failure path sets the same quality fields and then calls
' localQualityClientUpdate. UpdateAlarmText picks the alarm text from the description, the
' alarm-text value or both, according to the alarm's mode. It records the shared time stamp in
' m_CommonTime and then passes the text to UpdateAlarmTextToUse.
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization


Partial Class ClassParameter : Implements ISerializable

    ''' <summary>
    ''' Do the average computation
    ''' </summary>
    ''' <param name="CurrentTime">The current time stamp</param>
    Friend Sub AVGUpdate(ByVal CurrentTime As DateTime)
        ' Starts False and turns True only when at least one window frame reports a new value. The
        ' expression is evaluated and the tag written only when it is True.
        Dim UpdateIt As Boolean
        Dim NewValue As Double
        ' Read after each GetAvg call to decide whether that frame's result replaces its parser
        ' variable. It is reused across all AVG frames in the loop.
        Dim ComputedNewValue As Boolean
        ' Shared by the sum, min and max branches. Each call resets its meaning for the frame
        ' being handled, so it is read right after its own call.
        Dim ComputedNewMOVValue As Boolean

        'Make sure that this parameter is configured an an average
        If m_ParameterSource <> ParameterSourceType.Calc Or (IsAVGCalc = False And IsMOVSUMCalc = False) Then
            ' Parameters that are not calculations, or that have neither the AVG flag nor the
            ' MOVSUM flag, return here and leave the tag and its quality untouched.
            Exit Sub
        End If

        ' The outer Try only logs. The inner Try below turns any error from parser setup or the
        ' frame loops into bad quality on the tag.
        Try

            ' Errors raised while setting up the parser or walking the frames land in this block's
            ' catch, which marks the tag's quality bad but does not log.
            Try

                'Make sure that the parser is configured
                If m_Parser Is Nothing Then SetupCalc(False)

                'Handle the AVG

                If IsAVGCalc = True Then

                    'Loop for each tag we need to monitor in this calculation
                    SyncLock m_AVGTags
                        ' The lock on m_AVGTags is held while every frame is read and every parser
                        ' variable is set, so other code that locks the same dictionary waits
                        ' until the whole pass ends. Each value is a List(Of Object) whose items
                        ' are treated as ClassTagAndTimeFrame. An item of another type throws on
                        ' the cast and ends up in the inner catch, which marks the tag bad.
                        For Each MyPair As KeyValuePair(Of String, Object) In m_AVGTags

                            'Cast the list
                            Dim MyList As List(Of Object) = MyPair.Value

                            'Loop for each frame
                            For Each MyFrame As ClassTagAndTimeFrame In MyList

                                'Get the AVG value
                                Dim MyAVGValue As Double = MyFrame.GetAvg(CurrentTime, ComputedNewValue)
                                ' A frame that reports no new value leaves its parser variable
                                ' holding whatever was set on an earlier pass, so the expression
                                ' can mix fresh and older window results.
                                If ComputedNewValue = True Then
                                    ' The frame's CalcVariable names the variable in the
                                    ' expression that receives this window's average.
                                    m_Parser.SetVariable(MyFrame.CalcVariable, MyAVGValue, Nothing)
                                    ' One fresh input is enough to trigger a full re-evaluation of
                                    ' the expression.
                                    UpdateIt = True
                                End If
                            Next
                        Next
                    End SyncLock

                End If

                ''''''''''''''''''''''''

                'Handle the MOVSUM

                If IsMOVSUMCalc = True Then

                    'Loop for each tag we need to monitor in this calculation
                    SyncLock m_MOVSUMTags
                        ' Same pattern as the AVG loop, under its own lock. Each
                        ' ClassTagAndTimeFrameMOVSUM is handled by at most one of the three
                        ' branches below, picked by its MOVType. The matching IsMOVSUM, IsMOVMIN
                        ' or IsMOVMAX flag must also be set, or the frame is skipped and its
                        ' variable is not updated.
                        For Each MyPair As KeyValuePair(Of String, Object) In m_MOVSUMTags

                            'Cast the list
                            Dim MyList As List(Of Object) = MyPair.Value

                            'Loop for each frame
                            For Each MyFrame As ClassTagAndTimeFrameMOVSUM In MyList

                                'Get the MOVSUM value
                                If IsMOVSUM = True AndAlso MyFrame.MOVType = ClassTagAndTimeFrameMOVSUM.MOVTypes.Sum Then
                                    ' Moving sum over the frame's window at CurrentTime. Its
                                    ' variable is overwritten only when the frame flags the result
                                    ' as newly computed.
                                    Dim MyMOVSUMValue As Double = MyFrame.GetMovSum(CurrentTime, ComputedNewMOVValue)
                                    If ComputedNewMOVValue = True Then
                                        m_Parser.SetVariable(MyFrame.CalcVariable, MyMOVSUMValue, Nothing)
                                        UpdateIt = True
                                    End If
                                End If

                                'Get the MOVMIN value
                                If IsMOVMIN = True AndAlso MyFrame.MOVType = ClassTagAndTimeFrameMOVSUM.MOVTypes.Min Then
                                    ' Moving minimum, handled the same way as the sum.
                                    Dim MyMOVMINValue As Double = MyFrame.GetMovMin(CurrentTime, ComputedNewMOVValue)
                                    If ComputedNewMOVValue = True Then
                                        m_Parser.SetVariable(MyFrame.CalcVariable, MyMOVMINValue, Nothing)
                                        UpdateIt = True
                                    End If
                                End If

                                'Get the MOVMAX value
                                If IsMOVMAX = True AndAlso MyFrame.MOVType = ClassTagAndTimeFrameMOVSUM.MOVTypes.Max Then
                                    ' Moving maximum. Unlike sum and min, this branch can also
                                    ' write a per-tag transaction log entry whether or not the
                                    ' result is valid.
                                    Dim MyMOVMAXValue As Double = MyFrame.GetMovMax(CurrentTime, ComputedNewMOVValue)
                                    If ComputedNewMOVValue = True Then
                                        ' The log name is built from FullTagPath, so each tag gets
                                        ' its own MOVMAX log. The time stamp is written with
                                        ' milliseconds so log entries can be matched to individual
                                        ' passes.
                                        If m_LogTransactionsCalcs = True Then LogCustom("CalcTagMOVMAX_" & FullTagPath, "Result value : " & MyMOVMAXValue.ToString & " CurrentTime: " & CurrentTime.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                                        m_Parser.SetVariable(MyFrame.CalcVariable, MyMOVMAXValue, Nothing)
                                        UpdateIt = True
                                    ElseIf m_LogTransactionsCalcs = True Then
                                        ' Logged when the frame reports no new value. The parser
                                        ' variable keeps its previous value in that case.
                                        LogCustom("CalcTagMOVMAX_" & FullTagPath, "*** Calculation is invalid")
                                    End If
                                End If

                            Next

                        Next
                    End SyncLock

                End If

                ''''''''''''''''''''''''

                'Evaluate the mathematical expression


                'We should evaluate the calculation only if flags are set
                If OEMCodeIsMOVBADQUALITY = True AndAlso m_LastQualityFromSourceForMOVBADQUALITY = False Then
                    ' With the MOVBADQUALITY option on and the last source quality bad, evaluation
                    ' is skipped even when new window values arrived. Control goes to the Else
                    ' branch below, which marks the tag bad.
                    UpdateIt = False
                End If


                ' Reached with True only if some frame produced a new value and the MOVBADQUALITY
                ' gate did not clear the flag.
                If UpdateIt = True Then

                    ' True means the new result equals the current value and the quality is
                    ' already good. In that case UpdateValue is not called, so the value and time
                    ' stamp are not refreshed for an unchanged result.
                    Dim ValueComparisonResult As Boolean = False
                    ' Errors from Evaluate itself, or anything else not caught inside a data-type
                    ' case, end here. The catch marks the quality bad and leaves the method.
                    Try
                        'Evaluate the math expression
                        m_Parser.Evaluate()

                        'Put the result into the destination tag
                        If m_DataType = DataTypeTypes.TextString Or m_DataType = DataTypeTypes.JSON Then

                            ' String and JSON tags take the parser's text result instead of a
                            ' number. Gain and offset do not apply to them.
                            Dim StringValueFromParser As String
                            Try
                                StringValueFromParser = m_Parser.ValueAsString
                            Catch ex As Exception
                                ' A failure to read the text result is compared as an empty
                                ' string. The write below reads ValueAsString again instead of
                                ' using this local, so a second failure there reaches the
                                ' surrounding catch and marks the quality bad.
                                StringValueFromParser = ""
                            End Try
                            ' Example: current value "OK" with good quality and a parser result
                            ' "OK" skips the write. The same result with bad quality is written
                            ' again, which gives UpdateValue a chance to restore quality.
                            If Quality = True And Convert.ToString(m_ValueToUse) = StringValueFromParser Then ValueComparisonResult = True

                            If ValueComparisonResult = False Then
                                'Update the OPC Item
                                Dim UpdateTime As DateTime
                                ' The update time is the wall clock at write time, not the
                                ' CurrentTime passed in. TimeStampIsUTC decides whether it is UTC
                                ' or local.
                                If TimeStampIsUTC = True Then
                                    UpdateTime = DateTime.UtcNow
                                Else
                                    UpdateTime = DateTime.Now
                                End If
                                ' The result is tagged as FromOther, the same as every numeric
                                ' case below.
                                UpdateValue(m_Parser.ValueAsString, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If

                        ElseIf m_DataType = DataTypeTypes.ObjectType Or m_DataType < 12 Then

                            ' The branch is taken for ObjectType or for any data type whose value
                            ' is below 12. A type listed in neither this Select nor the string
                            ' branch gets no write and no quality change.
                            Select Case m_DataType
                                ' An object tag stores the result as a Double, handled exactly
                                ' like DoubleFloat.
                                Case DataTypeTypes.ObjectType
                                    'We already know that this object is not Null

                                    Dim MyNewValue As Double

                                    Try
                                        ' Reading ValueAsDouble can throw. This case's catch is
                                        ' empty, so such a failure leaves the tag's value and
                                        ' quality as they were.
                                        MyNewValue = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                ' Linear scaling: a raw result of 10 with gain 2 and
                                                ' offset 5 gives 25. If scaling throws, the unscaled
                                                ' value is kept and m_PreviousGainOffsetUpdate
                                                ' records that gain and offset were not applied.
                                                MyNewValue = MyNewValue * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' The current value is converted to Double for the
                                        ' comparison. If it cannot be converted, the exception
                                        ' skips the write and is swallowed by this case's empty
                                        ' catch.
                                        If MyNewValue = Convert.ToDouble(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime

                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If

                                            ' The value passed is the scaled Double.
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception

                                    End Try


                                ' Identical to the ObjectType case: Double result, optional gain
                                ' and offset, and an empty catch, so conversion or comparison
                                ' errors leave value and quality unchanged.
                                Case DataTypeTypes.DoubleFloat

                                    Dim MyNewValue As Double


                                    Try
                                        ' The parser's numeric result, before any scaling.
                                        MyNewValue = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValue = MyNewValue * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' Equality is exact, so a result that differs only in the
                                        ' last bits from the stored value still counts as a change
                                        ' and is written.
                                        If MyNewValue = Convert.ToDouble(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception

                                    End Try

                                ' Integer tags scale in Double first and convert only afterwards.
                                ' This way the gain and offset act on the full-precision result
                                ' before any rounding.
                                Case DataTypeTypes.IntegerNumber

                                    Dim MyNewValue As Integer


                                    Try
                                        ' Kept as Double so that scaling is applied before
                                        ' rounding and range checks.
                                        Dim MyNewValueToHandleGainOffset As Double = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValueToHandleGainOffset = MyNewValueToHandleGainOffset * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If


                                        ' Assigning the Double to an Integer rounds half to even,
                                        ' e.g. 2.5 becomes 2 and 3.5 becomes 4. A result outside
                                        ' the Integer range throws, and the catch below leaves the
                                        ' tag unwritten and marks its quality bad.
                                        MyNewValue = MyNewValueToHandleGainOffset

                                        ' The stored value is converted to Int32 for comparison. A
                                        ' value that will not convert throws and reaches
                                        ' SetAVGResultBad.
                                        If MyNewValue = Convert.ToInt32(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime

                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception
                                        ' Unlike the ObjectType, DoubleFloat, LogicalDiscrete and
                                        ' SingleFloat cases, a failure here marks the tag bad and
                                        ' is logged with the type name.
                                        SetAVGResultBad("IntegerNumber", ex)
                                    End Try

                                ' Boolean tags skip gain and offset. The Double result is
                                ' converted directly.
                                Case DataTypeTypes.LogicalDiscrete

                                    Dim MyNewValue As Boolean


                                    Try
                                        ' Any nonzero result becomes True and zero becomes False.
                                        ' For example 0.3 and -2 both give True.
                                        MyNewValue = (m_Parser.ValueAsDouble)

                                        ' Compared as Booleans, so results of 1 and 5 count as the
                                        ' same value and do not trigger a write.
                                        If MyNewValue = Convert.ToBoolean(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            ' Failures in this case fall into an empty catch,
                                            ' which leaves value and quality unchanged.
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception

                                    End Try


                                ' Byte tags accept 0 through 255 after scaling.
                                Case DataTypeTypes.ByteInteger

                                    Dim MyNewValue As Byte

                                    Try
                                        Dim MyNewValueToHandleGainOffset As Double = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValueToHandleGainOffset = MyNewValueToHandleGainOffset * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' Conversion rounds half to even, as in the Integer case.
                                        ' A scaled result of 255.6 rounds to 256 and throws, as
                                        ' does any negative result below -0.5. The catch then
                                        ' marks the tag bad.
                                        MyNewValue = MyNewValueToHandleGainOffset
                                        ' The stored value is converted to Byte. A stored value
                                        ' outside the Byte range also throws and marks the tag
                                        ' bad.
                                        If MyNewValue = Convert.ToByte(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception
                                        ' Logs with the Byte type name so out-of-range errors can
                                        ' be traced to this tag type.
                                        SetAVGResultBad("ByteInteger", ex)
                                    End Try


                                ' Long tags follow the same scale-then-convert path. Overflow is
                                ' only possible for very large scaled results.
                                Case DataTypeTypes.LongInteger

                                    Dim MyNewValue As Long


                                    Try
                                        Dim MyNewValueToHandleGainOffset As Double = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValueToHandleGainOffset = MyNewValueToHandleGainOffset * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' Rounds half to even. A scaled result beyond the Long
                                        ' range throws and reaches SetAVGResultBad.
                                        MyNewValue = MyNewValueToHandleGainOffset
                                        If MyNewValue = Convert.ToInt64(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception
                                        SetAVGResultBad("LongInteger", ex)
                                    End Try

                                ' SByte tags accept -128 through 127 after scaling and rounding. A
                                ' result of 127.5 rounds to 128 and throws.
                                Case DataTypeTypes.SByteInteger

                                    Dim MyNewValue As SByte

                                    Try
                                        Dim MyNewValueToHandleGainOffset As Double = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValueToHandleGainOffset = MyNewValueToHandleGainOffset * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' The conversion may throw on overflow, and the catch then
                                        ' marks the tag bad.
                                        MyNewValue = MyNewValueToHandleGainOffset
                                        If MyNewValue = Convert.ToSByte(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception
                                        SetAVGResultBad("SByteInteger", ex)
                                    End Try

                                ' Short tags accept -32768 through 32767 after scaling and
                                ' rounding.
                                Case DataTypeTypes.ShortInteger

                                    Dim MyNewValue As Short

                                    Try
                                        Dim MyNewValueToHandleGainOffset As Double = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValueToHandleGainOffset = MyNewValueToHandleGainOffset * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' A result outside the Short range throws here and the tag
                                        ' is marked bad.
                                        MyNewValue = MyNewValueToHandleGainOffset
                                        If MyNewValue = Convert.ToInt16(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception
                                        SetAVGResultBad("ShortInteger", ex)
                                    End Try

                                ' Single tags scale in Double, then narrow to Single precision.
                                Case DataTypeTypes.SingleFloat

                                    Dim MyNewValue As Single

                                    Try
                                        Dim MyNewValueToHandleGainOffset As Double = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValueToHandleGainOffset = MyNewValueToHandleGainOffset * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' Narrowing loses precision rather than throwing. For
                                        ' example 0.1 becomes the nearest Single, and a result too
                                        ' large for Single becomes infinity instead of raising an
                                        ' error.
                                        MyNewValue = MyNewValueToHandleGainOffset
                                        ' The comparison is made in Single precision, so Double
                                        ' results that round to the same Single are treated as
                                        ' unchanged.
                                        If MyNewValue = Convert.ToSingle(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            ' Failures in this case fall into an empty catch,
                                            ' which leaves value and quality unchanged.
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception

                                    End Try

                                ' UInteger tags accept 0 through 4294967295. Any scaled result
                                ' that rounds below zero throws.
                                Case DataTypeTypes.UIntegerNumber

                                    Dim MyNewValue As UInteger

                                    Try
                                        Dim MyNewValueToHandleGainOffset As Double = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValueToHandleGainOffset = MyNewValueToHandleGainOffset * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' A result of -0.4 rounds to 0 and is accepted, while -0.6
                                        ' rounds to -1 and throws into SetAVGResultBad.
                                        MyNewValue = MyNewValueToHandleGainOffset
                                        If MyNewValue = Convert.ToUInt32(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception
                                        SetAVGResultBad("UIntegerNumber", ex)
                                    End Try

                                ' ULong tags accept only non-negative results after scaling and
                                ' rounding.
                                Case DataTypeTypes.ULongInteger

                                    Dim MyNewValue As ULong

                                    Try
                                        Dim MyNewValueToHandleGainOffset As Double = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValueToHandleGainOffset = MyNewValueToHandleGainOffset * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' A negative or too-large scaled result throws here and
                                        ' the tag is marked bad.
                                        MyNewValue = MyNewValueToHandleGainOffset
                                        If MyNewValue = Convert.ToUInt64(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception
                                        SetAVGResultBad("ULongInteger", ex)
                                    End Try

                                ' UShort tags accept 0 through 65535 after scaling and rounding.
                                Case DataTypeTypes.UShortInteger

                                    Dim MyNewValue As UShort

                                    Try
                                        Dim MyNewValueToHandleGainOffset As Double = (m_Parser.ValueAsDouble)

                                        'Handle the Gain and Offset
                                        If m_UseGainOffset Then
                                            Try
                                                MyNewValueToHandleGainOffset = MyNewValueToHandleGainOffset * m_Gain + m_Offset
                                                m_PreviousGainOffsetUpdate = True
                                            Catch ex As Exception
                                                'Gain and offset can not be applied because it resulted in an exeption
                                                m_PreviousGainOffsetUpdate = False 'Flag that the gain and offset where not appplied
                                            End Try
                                        End If

                                        ' For example 65535.4 rounds to 65535 and is written,
                                        ' while 65535.6 rounds to 65536 and throws.
                                        MyNewValue = MyNewValueToHandleGainOffset
                                        If MyNewValue = Convert.ToUInt16(m_ValueToUse) And Quality = True Then
                                            ValueComparisonResult = True
                                        End If

                                        If ValueComparisonResult = False Then
                                            'Update the OPC Item
                                            Dim UpdateTime As DateTime
                                            If TimeStampIsUTC = True Then
                                                UpdateTime = DateTime.UtcNow
                                            Else
                                                UpdateTime = DateTime.Now
                                            End If
                                            UpdateValue(MyNewValue, UpdateTime, False, True, ClassParameter.UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                                        End If

                                    Catch ex As Exception
                                        SetAVGResultBad("UShortInteger", ex)
                                    End Try

                            End Select

                        End If

                    Catch ex As Exception

                        'In case of error keep going
                        m_ActualQuality = False
                        ' The failure sequence clears m_ActualQuality, sets m_OPCQuality to 0,
                        ' clears Quality, and then calls localQualityClientUpdate. The same order
                        ' is used in every failure path in this file.
                        m_OPCQuality = 0
                        Quality = False
                        ' Called only after all three quality fields are set, so it sees the final
                        ' bad state.
                        localQualityClientUpdate()

                        ' Leaving here skips the MOVBADQUALITY handling in the Else branch, which
                        ' only runs when no evaluation was attempted.
                        Exit Sub
                    End Try

                Else

                    'This case will be invoked when the calculation is set with MOVBADQUALITY
                    'Invalidate the quality
                    'Check if Bad quality needs to be set as we skipp the recalculation
                    If OEMCodeIsMOVBADQUALITY = True Then
                        ' This branch runs whenever UpdateIt is False with the MOVBADQUALITY
                        ' option on. That covers both the bad-source-quality gate above and a pass
                        ' where no frame produced a new value. In both cases the tag is marked bad
                        ' and no value is written.
                        m_ActualQuality = False
                        m_OPCQuality = 0
                        Quality = False
                        localQualityClientUpdate()

                    End If

                End If


            Catch ex As Exception

                'In case of error keep going
                m_ActualQuality = False
                ' Reached for errors outside the evaluate-and-write block, such as SetupCalc
                ' failing or a frame call throwing. Quality is set bad without logging.
                m_OPCQuality = 0
                Quality = False
                localQualityClientUpdate()

            End Try

        Catch ex As Exception
            ' Only errors escaping the inner handler reach this point, for example one thrown by
            ' localQualityClientUpdate. Only the message is logged, and only when error logging is
            ' on.
            If m_LogErrors = True Then LogError("ClassParameter: AVGUpdate: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Marks the tag bad and logs, for an average result that does not fit the tag's data type.
    ''' </summary>
    Private Sub SetAVGResultBad(ByVal DataTypeName As String, ByVal ex As Exception)
        ' Same four quality steps as the other failure paths in AVGUpdate. Used by the
        ' integer-like cases so that an out-of-range result marks the tag bad instead of leaving
        ' the stale value looking good.
        m_ActualQuality = False
        m_OPCQuality = 0
        Quality = False
        localQualityClientUpdate()
        ' The data type name in the message tells which conversion failed.
        If m_LogErrors = True Then LogError("ClassParameter: AVGUpdate: " & DataTypeName & ": " & ex.Message)
    End Sub

    ''' <summary>
    ''' Handle the update of the ParameterAlarm.AlarmText
    ''' </summary>
    ''' <param name="Value">The value to compare with</param>
    ''' <param name="TimeStamp">The common TimeStamp to be used to update all to at the same time</param>
    ''' <remarks>If needed it will update local variable AlarmTextToUse</remarks>
    Friend Sub UpdateAlarmText(ByVal Value As Object, ByVal TimeStamp As DateTime, ByVal TagQuality As Boolean)

        ' The mode in m_ParameterAlarm.m_SetAlarmText decides the text. With no alarm, mode 0, or
        ' a mode whose source is not configured, the description is used. Modes 1 to 4 combine the
        ' latest good value with the description. Every path that produces text sets m_CommonTime
        ' before calling UpdateAlarmTextToUse.
        Try

            'If there is no parameter alarm, use local description
            If m_ParameterAlarm Is Nothing Then
                ' Without a description nothing is updated. AlarmTextToUse keeps its previous text
                ' and m_CommonTime is not touched.
                If m_Desc IsNot Nothing Then
                    'This is ok, use parameter desc
                    If RemoveCRLFFromAlarms = True Then
                        ' Each CR and each LF becomes a space separately, so "Pump" CR LF "Trip"
                        ' becomes "Pump  Trip" with two spaces.
                        AlarmTextToUse = m_Desc.Replace(vbCr, " ").Replace(vbLf, " ")
                    Else
                        AlarmTextToUse = m_Desc
                    End If
                    'Set the commonly used TimeStamp
                    m_CommonTime = TimeStamp
                    ' The time stamp is stored before the text is passed on, so both refer to the
                    ' same update.
                    UpdateAlarmTextToUse(AlarmTextToUse)
                End If
                ' Without an alarm object, Value and TagQuality are ignored entirely.
                Exit Sub
            End If

            'If the Alarm Text is N/A, use local Description
            If m_ParameterAlarm.m_SetAlarmText = 0 Then
                ' Mode 0 uses only the description. The incoming value is neither stored nor used.
                If m_Desc IsNot Nothing Then
                    'This is ok, use parameter desc
                    If RemoveCRLFFromAlarms = True Then
                        AlarmTextToUse = m_Desc.Replace(vbCr, " ").Replace(vbLf, " ")
                    Else
                        AlarmTextToUse = m_Desc
                    End If
                    'Set the commonly used TimeStamp
                    m_CommonTime = TimeStamp
                    UpdateAlarmTextToUse(AlarmTextToUse)
                End If
                Exit Sub
            End If

            ' Modes 1, 2 and 3 read an alarm-text tag. If no tag name is configured, they fall
            ' back to the description, the same way as mode 0.
            If m_ParameterAlarm.m_SetAlarmTextTag = "" And (m_ParameterAlarm.m_SetAlarmText = 1 Or m_ParameterAlarm.m_SetAlarmText = 2 Or m_ParameterAlarm.m_SetAlarmText = 3) Then
                'We are asking for a tag which has not been configured, right
                'Use Local Parameter Desc if available
                If m_Desc IsNot Nothing Then
                    'This is ok, use parameter desc
                    If RemoveCRLFFromAlarms = True Then
                        AlarmTextToUse = m_Desc.Replace(vbCr, " ").Replace(vbLf, " ")
                    Else
                        AlarmTextToUse = m_Desc
                    End If
                    'Set the commonly used TimeStamp
                    m_CommonTime = TimeStamp
                    UpdateAlarmTextToUse(AlarmTextToUse)
                End If
                Exit Sub
            End If

            ' Mode 4 reads a calculation instead. If no calculation is configured, it falls back
            ' to the description.
            If m_ParameterAlarm.m_SetAlarmTextCalculation = "" And m_ParameterAlarm.m_SetAlarmText = 4 Then
                'We are asking for a calc which has not been configured
                If m_Desc IsNot Nothing Then
                    'This is ok, use parameter desc
                    If RemoveCRLFFromAlarms = True Then
                        AlarmTextToUse = m_Desc.Replace(vbCr, " ").Replace(vbLf, " ")
                    Else
                        AlarmTextToUse = m_Desc
                    End If
                    'Set the commonly used TimeStamp
                    m_CommonTime = TimeStamp
                    UpdateAlarmTextToUse(AlarmTextToUse)
                End If
                Exit Sub
            End If


            'We should have an alarmtext tag
            Try

                'Is this value updated only based on Quality
                If TagQuality = True Then
                    ' The value is stored only when TagQuality is True. A bad-quality update
                    ' leaves both the last stored value and the displayed text as they were.
                    m_ParameterAlarm.m_LastAlarmTextValue = Convert.ToString(Value)
                    m_ParameterAlarm.m_LastAlarmTextValueSet = True
                    ' Modes outside 1 through 4 still store the value above but produce no text.
                    Select Case m_ParameterAlarm.m_SetAlarmText

                        Case 4

                            'Calculation is ready, get the value
                            If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                ' Mode 4 uses the value as is, for example a calculation result of
                                ' "Level high" becomes the whole alarm text.
                                AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue
                                If RemoveCRLFFromAlarms = True Then
                                    AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                End If
                                'Set the commonly used TimeStamp
                                m_CommonTime = TimeStamp
                                UpdateAlarmTextToUse(AlarmTextToUse)
                            End If

                        Case 3

                            'Tag and Description
                            If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                ' Mode 3 puts the description first. For example, description
                                ' "Tank 1" with value "High" gives "Tank 1 High".
                                AlarmTextToUse = m_Desc & " " & m_ParameterAlarm.m_LastAlarmTextValue
                                If RemoveCRLFFromAlarms = True Then
                                    AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                End If
                                'Set the commonly used TimeStamp
                                m_CommonTime = TimeStamp
                                UpdateAlarmTextToUse(AlarmTextToUse)
                            End If

                        Case 2

                            'Only AlarmText tag value
                            If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                ' Mode 2 uses only the tag value, and the description is ignored
                                ' even if present.
                                AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue
                                If RemoveCRLFFromAlarms = True Then
                                    AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                End If
                                'Set the commonly used TimeStamp
                                m_CommonTime = TimeStamp
                                UpdateAlarmTextToUse(AlarmTextToUse)
                            End If

                        Case 1

                            'AlarmText tag and Description
                            If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                ' Mode 1 puts the value first. The same inputs as mode 3 give
                                ' "High Tank 1".
                                AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue & " " & m_Desc
                                If RemoveCRLFFromAlarms = True Then
                                    AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                End If
                                'Set the commonly used TimeStamp
                                m_CommonTime = TimeStamp
                                UpdateAlarmTextToUse(AlarmTextToUse)
                            End If

                    End Select
                End If

            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' Errors inside the mode handling are swallowed by the inner empty catch, so only
            ' failures in the fallback checks before it, such as reading m_Desc, are logged here.
            If m_LogErrors = True Then LogError("ClassParameter: UpdateAlarmText: Main Exception: " & ex.Message)
        End Try

    End Sub

End Class
