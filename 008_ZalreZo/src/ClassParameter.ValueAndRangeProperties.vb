' Holds a parameter's value and its range-style settings, and pushes changes out to file storage
' and client tags. Value writes and SetValue send incoming data through UpdateValue according to
' the configured bad-quality policy. For file-backed sources they then write the resulting
' m_ValueToUse back with UpdateFileValueFromParameter, and they end with localQualityClientUpdate.
' The range, out-of-range and read-only setters first store their field, then post it to a client
' tag whose suffix depends on which is…Param flag is set; each post is gated by
' CheckForNeedsPosting and stamped with m_CommonTime. ValueForStringConvert renders array values
' as a bracketed, delimited string and passes every other type through; apart from the two time
' setters, each member catches its exceptions, returning Nothing or logging only when
' FENREVELLogs.m_LogErrors is set.
Partial Friend Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable

#Region "Value"
    ''' <summary>
    ''' Returns a form of the current value ready for string conversion: array types become a
    ''' bracketed list, and everything else comes back unchanged. A null value returns Nothing
    ''' before the data type is examined, and a failure anywhere also yields Nothing rather than an
    ''' exception.
    ''' </summary>
    Friend Function ValueForStringConvert() As Object
        Try
            If m_ValueToUse Is Nothing Then
                Return Nothing
            End If

            Select Case m_DataType
                ' Scalar numeric, logical, text and JSON values need no rendering, so the stored
                ' object is returned as is and the caller's own conversion applies.
                Case DataTypeTypes.DoubleFloat, DataTypeTypes.SingleFloat, DataTypeTypes.SByteInteger, DataTypeTypes.ByteInteger,
DataTypeTypes.ShortInteger, DataTypeTypes.UShortInteger, DataTypeTypes.IntegerNumber, DataTypeTypes.UIntegerNumber,
DataTypeTypes.LongInteger, DataTypeTypes.ULongInteger, DataTypeTypes.LogicalDiscrete, DataTypeTypes.TextString,
DataTypeTypes.JSON
                    Return m_ValueToUse
                Case DataTypeTypes.ArrayDouble
                    Try
                        ' This is an implicit conversion from Object. If the stored value is not
                        ' actually a Double array it throws, and the inner Catch turns that into
                        ' Nothing.
                        Dim tmpvalue() As Double = m_ValueToUse
                        If tmpvalue Is Nothing Then Return Nothing
                        Dim sb As Text.StringBuilder
                        sb = New Text.StringBuilder
                        sb.Append("[")
                        ' Elements are joined with ModuleCommon.ArrayDelimiter between them, never
                        ' before the first one. An array of 1.5 and 2 gives "[1.5", the delimiter,
                        ' then "2]", and an empty array gives "[]". Double.ToString follows the
                        ' current culture, so the decimal mark can differ between machines.
                        For i As Integer = 0 To tmpvalue.GetLength(0) - 1
                            If i > 0 Then sb.Append(ModuleCommon.ArrayDelimiter)
                            sb.Append(tmpvalue(i).ToString)
                        Next i
                        sb.Append("]")
                        Return sb.ToString
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case DataTypeTypes.ArrayInteger
                    Try
                        ' Same rendering as the Double case: {4, 7, 9} becomes "[4", delimiter,
                        ' "7", delimiter, "9]".
                        Dim tmpvalue() As Integer = m_ValueToUse
                        If tmpvalue Is Nothing Then Return Nothing
                        Dim sb As Text.StringBuilder
                        sb = New Text.StringBuilder
                        sb.Append("[")
                        For i As Integer = 0 To tmpvalue.GetLength(0) - 1
                            If i > 0 Then sb.Append(ModuleCommon.ArrayDelimiter)
                            sb.Append(tmpvalue(i).ToString)
                        Next i
                        sb.Append("]")
                        Return sb.ToString
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case DataTypeTypes.ArrayString
                    Try
                        Dim tmpvalue() As String = m_ValueToUse
                        If tmpvalue Is Nothing Then Return Nothing
                        Dim sb As Text.StringBuilder
                        sb = New Text.StringBuilder
                        sb.Append("[")
                        For i As Integer = 0 To tmpvalue.GetLength(0) - 1
                            If i > 0 Then sb.Append(ModuleCommon.ArrayDelimiter)
                            ' A Nothing element makes ToString throw, which lands in the Catch
                            ' below. A string array holding any Nothing entry therefore renders as
                            ' Nothing as a whole, never as a partial list.
                            sb.Append(tmpvalue(i).ToString)
                        Next i
                        sb.Append("]")
                        Return sb.ToString
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case DataTypeTypes.ArraySingle
                    Try
                        ' Single.ToString is culture-dependent just like Double, so the same array
                        ' can render with a different decimal mark on another machine.
                        Dim tmpvalue() As Single = m_ValueToUse
                        If tmpvalue Is Nothing Then Return Nothing
                        Dim sb As Text.StringBuilder
                        sb = New Text.StringBuilder
                        sb.Append("[")
                        For i As Integer = 0 To tmpvalue.GetLength(0) - 1
                            If i > 0 Then sb.Append(ModuleCommon.ArrayDelimiter)
                            sb.Append(tmpvalue(i).ToString)
                        Next i
                        sb.Append("]")
                        Return sb.ToString
                    Catch ex As Exception
                        Return Nothing
                    End Try

                Case DataTypeTypes.ArrayByte
                    Try
                        ' Each byte is written as its decimal number, so 255 becomes "255", not a
                        ' character or hex digits.
                        Dim tmpvalue() As Byte = m_ValueToUse
                        If tmpvalue Is Nothing Then Return Nothing
                        Dim sb As Text.StringBuilder
                        sb = New Text.StringBuilder
                        sb.Append("[")
                        For i As Integer = 0 To tmpvalue.GetLength(0) - 1
                            If i > 0 Then sb.Append(ModuleCommon.ArrayDelimiter)
                            sb.Append(tmpvalue(i).ToString)
                        Next i
                        sb.Append("]")
                        Return sb.ToString
                    Catch ex As Exception
                        Return Nothing
                    End Try

                Case DataTypeTypes.ArrayBool
                    Try
                        Dim tmpvalue() As Boolean = m_ValueToUse
                        If tmpvalue Is Nothing Then Return Nothing
                        Dim sb As Text.StringBuilder
                        sb = New Text.StringBuilder
                        sb.Append("[")
                        For i As Integer = 0 To tmpvalue.GetLength(0) - 1
                            If i > 0 Then sb.Append(ModuleCommon.ArrayDelimiter)
                            ' Boolean.ToString writes "True" or "False", so {True, False} renders
                            ' as "[True", delimiter, "False]".
                            sb.Append(tmpvalue(i).ToString)
                        Next i
                        sb.Append("]")
                        Return sb.ToString
                    Catch ex As Exception
                        Return Nothing
                    End Try

                ' ObjectType and any type not listed above are passed through unconverted, leaving
                ' rendering to the caller.
                Case DataTypeTypes.ObjectType
                    Return m_ValueToUse
                Case Else
                    Return m_ValueToUse
            End Select
        Catch ex As Exception
            ' Covers failures outside the per-array handlers, such as reading m_DataType, so
            ' callers never see an exception from this function.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Applies a value read from a retain file. Unlike the Value setter, it does not check runtime
    ''' state or parameter source. It marks the parameter as set from the retain file before
    ''' anything else, even when the value is Nothing or the update later fails.
    ''' </summary>
    Friend Sub SetValue(ByVal Value As Object)
        Try
            m_ValueSetFromRetainFile = True
            ' A null value counts as bad quality: the actual quality flag drops to False, the
            ' quality code to 0, and m_SourceValuesOnBadQuality picks what goes to UpdateValue. If
            ' the mode matches none of the three checks, no UpdateValue call is made, but the file
            ' write-back and client quality update below still run.
            If Value Is Nothing Then
                m_ActualQuality = False
                m_OPCQuality = 0
                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                    ' SetToDefaults substitutes m_DefaultValue and keeps m_ValueTime as the
                    ' timestamp.
                    UpdateValue(m_DefaultValue, m_ValueTime, False, True, UpdateValueTypes.FromRetainFile, False, Nothing, False, 0, "", False)
                End If
                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                    ' HoldToLastGoodValue passes the null through, with the fourth argument False,
                    ' and leaves the rest to UpdateValue.
                    UpdateValue(Value, m_ValueTime, False, False, UpdateValueTypes.FromRetainFile, False, Nothing, False, 0, "", False)
                End If
                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
                    ' SetToTagValue uses the last value captured from the designated tag, with
                    ' that tag's own timestamp and FromOther as the update type. This happens only
                    ' once m_LastTagForSourceOnBadQualityValueSet shows a value has been captured;
                    ' otherwise it falls back to the same call as the hold case.
                    If m_LastTagForSourceOnBadQualityValueSet Then
                        UpdateValue(m_LastTagForSourceOnBadQualityValue, m_LastTagForSourceOnBadQualityValueTimeStamp, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    Else
                        UpdateValue(Value, m_ValueTime, False, False, UpdateValueTypes.FromRetainFile, False, Nothing, False, 0, "", False)
                    End If
                End If
            Else
                ' A non-null value is good quality: both quality flags go True and the code
                ' becomes 192, the same code this file passes with every client tag post.
                m_Quality = True
                m_ActualQuality = True
                m_OPCQuality = 192
                UpdateValue(Value, m_ValueTime, False, True, UpdateValueTypes.FromRetainFile, False, Nothing, False, 0, "", False)
            End If

            ' For file-backed sources, the file receives whatever UpdateValue left in
            ' m_ValueToUse, not the raw argument, so this step must come after the update. The
            ' non-short-circuit Or is harmless here because every operand is a plain comparison.
            If m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                UpdateFileValueFromParameter(m_ValueToUse, Me.TimeStamp, "Value", True)
            End If
            ' Runs last so that clients are notified only after both the value and the file have
            ' been updated.
            localQualityClientUpdate()
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: Value: Main Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reading returns m_ValueToUse, the same field that the file write-back reads after an update.
    ''' </summary>
    Public Property Value As Object
        Get
            Return m_ValueToUse
        End Get
        Set(ByVal Value As Object)
            Try
                ' Writes take effect only outside runtime, or when the source is a plain value or
                ' one of the three file kinds. During runtime, an assignment to a parameter with
                ' any other source is ignored without logging; for example, with m_InRuntime True
                ' and an OPCItem source, setting Value changes nothing.
                If Not FENREVELRuntime.m_InRuntime OrElse m_ParameterSource = ParameterSourceType.Value OrElse m_ParameterSource = ParameterSourceType.FileBinary OrElse m_ParameterSource = ParameterSourceType.FileText OrElse m_ParameterSource = ParameterSourceType.FileXML Then
                    ' Same bad-quality handling as SetValue, except that every path uses FromOther
                    ' as the update type and the retain-file flag is left untouched.
                    If Value Is Nothing Then
                        m_ActualQuality = False
                        m_OPCQuality = 0
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults Then
                            UpdateValue(m_DefaultValue, m_ValueTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.HoldToLastGoodValue Then
                            UpdateValue(Value, m_ValueTime, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
                            If m_LastTagForSourceOnBadQualityValueSet Then
                                UpdateValue(m_LastTagForSourceOnBadQualityValue, m_LastTagForSourceOnBadQualityValueTimeStamp, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                UpdateValue(Value, m_ValueTime, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If
                    Else
                        m_Quality = True
                        m_ActualQuality = True
                        m_OPCQuality = 192
                        UpdateValue(Value, m_ValueTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    End If

                    If m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                        UpdateFileValueFromParameter(m_ValueToUse, Me.TimeStamp, "Value", True)
                    End If
                    localQualityClientUpdate()
                End If

            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: Value: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' m_CommonTime is the timestamp attached to every client tag post made by the range and
    ''' read-only setters below.
    ''' </summary>
    Friend Sub SetCommonTime(ByVal newDate As Date)
        'I don't see anyway where this should be called outside of internal Get and Set property routines
        Me.m_CommonTime = newDate
    End Sub
    ''' <summary>
    ''' m_ValueTime is the timestamp that SetValue and the Value setter hand to UpdateValue on every
    ''' path except SetToTagValue with a captured tag value.
    ''' </summary>
    Friend Sub SetValueTime(ByVal newDate As Date)
        'I don't see anyway where this should be called outside of internal Get and Set property routines
        Me.m_ValueTime = newDate
    End Sub

#End Region
    ''' <summary>
    ''' The setter stores the value first, then posts it only for the first matching parameter kind,
    ''' checked in the order value, high-high, high, low, low-low, digital, ROC; if no kind matches,
    ''' the value is stored without any post. For example, a high alarm parameter set to 80 posts 80
    ''' to m_FullTagPath &amp; ".HighAlarmHighRange" when CheckForNeedsPosting approves that suffix.
    ''' </summary>
    Public Property HighRange As Double
        Get
            Return Me.m_HighRange
        End Get
        Set(ByVal Value As Double)
            Try
                ' The field is assigned before any client call, so a failure while posting still
                ' leaves the new range in place, and the getter returns it.
                Me.m_HighRange = Value
                ' Each branch ends in Return, so at most one tag is posted even if several kind
                ' flags are true; the order of these checks decides which tag name wins.
                If Me.isValueParam Then
                    If Me.CheckForNeedsPosting("HighRange") Then
                        ' The suffix passed to CheckForNeedsPosting is the same one appended to
                        ' m_FullTagPath, so each check and its post always refer to the same tag.
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighRange", Me.m_HighRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isHighHighParam Then
                    If Me.CheckForNeedsPosting("HighHighAlarmHighRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmHighRange", Me.m_HighRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isHighParam Then
                    If Me.CheckForNeedsPosting("HighAlarmHighRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmHighRange", Me.m_HighRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isLowParam Then
                    If Me.CheckForNeedsPosting("LowAlarmHighRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmHighRange", Me.m_HighRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isLowLowParam Then
                    If Me.CheckForNeedsPosting("LowLowAlarmHighRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmHighRange", Me.m_HighRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isDigitalParam Then
                    If Me.CheckForNeedsPosting("DigitalAlarmHighRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmHighRange", Me.m_HighRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isROCParam Then
                    If Me.CheckForNeedsPosting("ROCAlarmHighRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmHighRange", Me.m_HighRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: HighRange: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Mirrors HighRange with LowRange suffixes, using the same check order and the same
    ''' first-match-then-Return rule; a parameter matching no kind only stores the value.
    ''' </summary>
    Public Property LowRange As Double
        Get
            Return Me.m_LowRange
        End Get
        Set(ByVal Value As Double)
            Try
                Me.m_LowRange = Value
                If Me.isValueParam Then
                    If Me.CheckForNeedsPosting("LowRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowRange", Me.m_LowRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isHighHighParam Then
                    If Me.CheckForNeedsPosting("HighHighAlarmLowRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmLowRange", Me.m_LowRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isHighParam Then
                    If Me.CheckForNeedsPosting("HighAlarmLowRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmLowRange", Me.m_LowRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isLowParam Then
                    If Me.CheckForNeedsPosting("LowAlarmLowRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmLowRange", Me.m_LowRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isLowLowParam Then
                    If Me.CheckForNeedsPosting("LowLowAlarmLowRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmLowRange", Me.m_LowRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isDigitalParam Then
                    If Me.CheckForNeedsPosting("DigitalAlarmLowRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmLowRange", Me.m_LowRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isROCParam Then
                    If Me.CheckForNeedsPosting("ROCAlarmLowRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmLowRange", Me.m_LowRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: LowRange: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Clamps to a minimum of 1, so 0 or -5 is stored as 1, while larger values are kept as given.
    ''' Unlike the other setters here, nothing is posted to clients.
    ''' </summary>
    Public Property ArrayLength As Integer
        Get
            Return Me.m_ArrayLength
        End Get
        Set(ByVal Value As Integer)
            Try
                If Value < 1 Then Value = 1
                m_ArrayLength = Value
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: ArrayLength: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Only the four limit kinds post an out-of-range tag; value, digital and ROC parameters just
    ''' store the number.
    ''' </summary>
    Public Property OutOfRange As Double
        Get
            Return Me.m_OutOfRange
        End Get
        Set(ByVal Value As Double)
            Try
                Me.m_OutOfRange = Value
                If Me.isHighHighParam Then
                    If Me.CheckForNeedsPosting("HighHighAlarmOutOfRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmOutOfRange", Me.m_OutOfRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isHighParam Then
                    If Me.CheckForNeedsPosting("HighAlarmOutOfRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmOutOfRange", Me.m_OutOfRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isLowParam Then
                    ' For a low-side alarm, an exact Double.MaxValue is replaced by
                    ' Double.MinValue, the most negative double, before posting. The field is
                    ' overwritten too, so the getter also returns MinValue. Any other number, and
                    ' any value set on a high-side alarm, is kept as given.
                    If Me.m_OutOfRange = Double.MaxValue Then Me.m_OutOfRange = Double.MinValue
                    If Me.CheckForNeedsPosting("LowAlarmOutOfRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmOutOfRange", Me.m_OutOfRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
                If Me.isLowLowParam Then
                    ' Same MaxValue-to-MinValue replacement as the low alarm, applied before the
                    ' low-low tag is posted.
                    If Me.m_OutOfRange = Double.MaxValue Then Me.m_OutOfRange = Double.MinValue
                    If Me.CheckForNeedsPosting("LowLowAlarmOutOfRange") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmOutOfRange", Me.m_OutOfRange, m_CommonTime, True, 192)
                    End If
                    Return
                End If
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: OutOfRange: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Unlike the range setters, this uses ElseIf chains without Return. After posting the
    ''' ReadOnlyValue tag for the first matching kind, it moves on to the second chain and also
    ''' posts the effective IsReadOnly tag for that same kind.
    ''' </summary>
    Public Property ReadOnlyValue As Boolean
        Get
            Return Me.m_ReadOnlyValue
        End Get
        Set(ByVal Value As Boolean)
            Try
                Me.m_ReadOnlyValue = Value
                If Me.isValueParam Then
                    If Me.CheckForNeedsPosting("ReadOnlyValue") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ReadOnlyValue", Me.m_ReadOnlyValue, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isHighHighParam Then
                    If Me.CheckForNeedsPosting("HighHighAlarmReadOnlyValue") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmReadOnlyValue", Me.m_ReadOnlyValue, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isHighParam Then
                    If Me.CheckForNeedsPosting("HighAlarmReadOnlyValue") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmReadOnlyValue", Me.m_ReadOnlyValue, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isLowParam Then
                    If Me.CheckForNeedsPosting("LowAlarmReadOnlyValue") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmReadOnlyValue", Me.m_ReadOnlyValue, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isLowLowParam Then
                    If Me.CheckForNeedsPosting("LowLowAlarmReadOnlyValue") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmReadOnlyValue", Me.m_ReadOnlyValue, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isDigitalParam Then
                    If Me.CheckForNeedsPosting("DigitalAlarmReadOnlyValue") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmReadOnlyValue", Me.m_ReadOnlyValue, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isROCParam Then
                    If Me.CheckForNeedsPosting("ROCAlarmReadOnlyValue") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmReadOnlyValue", Me.m_ReadOnlyValue, m_CommonTime, True, 192)
                    End If
                End If


                ' The IsReadOnly tag reports the effective writability that clients should honour,
                ' which can be true even when m_ReadOnlyValue is False.
                If Me.isValueParam Then
                    If Me.CheckForNeedsPosting("IsReadOnly") Then
                        ' VB's And binds tighter than Or, so the posted flag is True when the
                        ' parameter is marked read-only, or its source is none of Value,
                        ' FileBinary, FileText, FileXML and OPCItem, or its data type is one of
                        ' the six array types. For example, an OPCItem source of type DoubleFloat
                        ' with ReadOnlyValue False posts False, while the same parameter typed
                        ' ArrayDouble posts True.
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".IsReadOnly", Me.m_ReadOnlyValue Or m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem Or m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isHighHighParam Then
                    If Me.CheckForNeedsPosting("HighHighAlarmIsReadOnly") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmIsReadOnly", Me.m_ReadOnlyValue Or m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem Or m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isHighParam Then
                    If Me.CheckForNeedsPosting("HighAlarmIsReadOnly") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmIsReadOnly", Me.m_ReadOnlyValue Or m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem Or m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isLowParam Then
                    If Me.CheckForNeedsPosting("LowAlarmIsReadOnly") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmIsReadOnly", Me.m_ReadOnlyValue Or m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem Or m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isLowLowParam Then
                    If Me.CheckForNeedsPosting("LowLowAlarmIsReadOnly") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmIsReadOnly", Me.m_ReadOnlyValue Or m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem Or m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isDigitalParam Then
                    If Me.CheckForNeedsPosting("DigitalAlarmIsReadOnly") Then
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmIsReadOnly", Me.m_ReadOnlyValue Or m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem Or m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString, m_CommonTime, True, 192)
                    End If
                ElseIf Me.isROCParam Then
                    If Me.CheckForNeedsPosting("ROCAlarmIsReadOnly") Then
                        ' This is the same expression as in the other IsReadOnly posts; changing
                        ' which sources or types count as writable means editing all seven copies,
                        ' one per parameter kind.
                        FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmIsReadOnly", Me.m_ReadOnlyValue Or m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem Or m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString, m_CommonTime, True, 192)
                    End If
                End If
            Catch ex As Exception
                ' A failure here is only logged. m_ReadOnlyValue is already updated, and any posts
                ' made before the failure stay sent.
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: ReadOnlyValue: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

End Class
