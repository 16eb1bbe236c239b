' Property setters for one parameter's simulation, write-only, time-on unit, bitmask and gain
' settings, where a parameter can act as the main value or as one of several alarm roles
' (high-high, high, low, low-low, digital, rate of change). Each setter stores the new value and
' then posts it to a client tag under a suffix picked by the first role flag that is true, if
' CheckForNeedsPosting allows it. The Bitmask, BitmaskCompress and EnableBitmask setters share a
' backup of the unmasked value (m_PreviousBitmaskRawValue) and a flag (m_PreviousBitmaskUpdate)
' saying whether m_Value currently holds a masked result, so each recalculation starts from the
' raw value rather than masking twice. Gain likewise undoes its earlier scaling with the old gain
' before applying the new one. After a value is recalculated, it goes back through UpdateValue
' using the last recorded timestamp if there is one, otherwise the common time.
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic.FileIO

Partial Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable 'Required to keep from obfuscating the private variables

    '---------------(Simulation)---------------(Start)---------------
    '---------------(Simulation)---------------(End)---------------

    '---------------(Time On/Count)---------------(Start)---------------
    '---------------(Time On/Count)---------------(End)---------------


#Region "Properties"

    ''' <summary>
    ''' Sets the WriteOnly value for the parameter. Settings this to "True" will also set the Quality to "False"
    ''' </summary>
    Public Property WriteOnlyValue() As Boolean
        Get
            Return m_WriteOnlyValue
        End Get
        Set(ByVal value As Boolean)
            Try
                ' The field is assigned before any posting, so the stored flag keeps the new value
                ' even if posting throws. Value parameters post the same boolean under two tag
                ' names, WriteOnlyValue and IsWriteOnly, and each name is checked separately by
                ' CheckForNeedsPosting.
                m_WriteOnlyValue = value
                If isValueParam AndAlso CheckForNeedsPosting("WriteOnlyValue") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".WriteOnlyValue", m_WriteOnlyValue, m_CommonTime, True, 192)
                End If
                If isValueParam AndAlso CheckForNeedsPosting("IsWriteOnly") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".IsWriteOnly", m_WriteOnlyValue, m_CommonTime, True, 192)
                End If
                ' Only True clears the quality. Setting False leaves m_Quality as it was, so
                ' turning write-only off does not restore quality here.
                If value = True Then
                    m_Quality = False
                End If
            Catch ex As Exception
                ' Any exception is only logged, and only when m_LogErrors is on. The caller never
                ' sees it.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: WriteOnlyValue: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The Simulation Rate for the parameter.
    ''' </summary>
    Public Property SimulationRate() As Double
        Get
            Return m_SimulationRate
        End Get
        Set(ByVal value As Double)
            Try
                'No Negative Rates allowed
                If value < 0.001 Then value = 0.001
                ' The floor is 0.001, not zero, so both 0 and negative input are stored as 0.001.
                ' For example, -5 becomes 0.001 and 0.0005 becomes 0.001.
                m_SimulationRate = value

                ' The role flags are tested in this fixed order and only the first true one posts.
                ' The same m_SimulationRate field is posted under a different name per role; for
                ' example, a high alarm parameter posts to m_FullTagPath &
                ' ".HighAlarmSimulationRate". A parameter with no role flag set stores the rate
                ' but posts nothing.
                If isValueParam Then
                    If CheckForNeedsPosting("SimulationRate") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".SimulationRate", m_SimulationRate, m_CommonTime, True, 192)
                ElseIf isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmSimulationRate") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmSimulationRate", m_SimulationRate, m_CommonTime, True, 192)
                ElseIf isHighParam Then
                    If CheckForNeedsPosting("HighAlarmSimulationRate") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmSimulationRate", m_SimulationRate, m_CommonTime, True, 192)
                ElseIf isLowParam Then
                    If CheckForNeedsPosting("LowAlarmSimulationRate") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmSimulationRate", m_SimulationRate, m_CommonTime, True, 192)
                ElseIf isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmSimulationRate") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmSimulationRate", m_SimulationRate, m_CommonTime, True, 192)
                ElseIf isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmSimulationRate") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmSimulationRate", m_SimulationRate, m_CommonTime, True, 192)
                ElseIf isROCParam Then
                    If CheckForNeedsPosting("ROCAlarmSimulationRate") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmSimulationRate", m_SimulationRate, m_CommonTime, True, 192)
                End If

            Catch ex As Exception
                ' The rate is already stored by the time a posting failure reaches this log call.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: SimulationRate: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The Simulation Algorithm type for the parameter.
    ''' </summary>
    Public Property SimulationType() As SimulationTypes
        Get
            Return m_SimulationType
        End Get
        Set(ByVal value As SimulationTypes)
            Try

                ' Stored without any check. It is posted as the enum member's name (ToString), not
                ' its number, and uses the same role order as SimulationRate.
                m_SimulationType = value

                If isValueParam Then
                    If CheckForNeedsPosting("SimulationType") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".SimulationType", m_SimulationType.ToString, m_CommonTime, True, 192)
                ElseIf isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmSimulationType") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmSimulationType", m_SimulationType.ToString, m_CommonTime, True, 192)
                ElseIf isHighParam Then
                    If CheckForNeedsPosting("HighAlarmSimulationType") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmSimulationType", m_SimulationType.ToString, m_CommonTime, True, 192)
                ElseIf isLowParam Then
                    If CheckForNeedsPosting("LowAlarmSimulationType") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmSimulationType", m_SimulationType.ToString, m_CommonTime, True, 192)
                ElseIf isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmSimulationType") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmSimulationType", m_SimulationType.ToString, m_CommonTime, True, 192)
                ElseIf isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmSimulationType") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmSimulationType", m_SimulationType.ToString, m_CommonTime, True, 192)
                ElseIf isROCParam Then
                    If CheckForNeedsPosting("ROCAlarmSimulationType") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmSimulationType", m_SimulationType.ToString, m_CommonTime, True, 192)
                End If

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: SimulationType: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The Time On Unit Type
    ''' 0 = Seconds
    ''' 1 = Minutes (The default)
    ''' 2 = Hours
    ''' </summary>
    Public Property TimeOnUnits() As ClassParameterTimeOnAndCount.TimeOnTypes
        Get
            ' With no time-on object the getter reports Minutes, so Minutes acts as the default
            ' without any object being allocated.
            If m_ParameterTimeOnAndCount Is Nothing Then
                Return ClassParameterTimeOnAndCount.TimeOnTypes.Minutes
            Else
                Return m_ParameterTimeOnAndCount.m_TimeOnUnits
            End If
        End Get
        Set(ByVal value As ClassParameterTimeOnAndCount.TimeOnTypes)
            ' Change detection compares against Minutes when no time-on object exists. Setting
            ' Minutes on such a parameter therefore counts as no change: nothing is created, set
            ' up or posted.
            Dim ParameterHasChanged As Boolean = False

            'Check to see if we have a change or not
            If m_ParameterTimeOnAndCount Is Nothing Then
                If value <> ClassParameterTimeOnAndCount.TimeOnTypes.Minutes Then
                    ParameterHasChanged = True
                End If
            Else
                If value <> m_ParameterTimeOnAndCount.m_TimeOnUnits Then
                    ParameterHasChanged = True
                End If
            End If

            'Set the new value
            If m_ParameterTimeOnAndCount IsNot Nothing Then
                ' An existing time-on object is updated in place, whatever the unit.
                m_ParameterTimeOnAndCount.m_TimeOnUnits = value
            Else
                If value <> ClassParameterTimeOnAndCount.TimeOnTypes.Minutes Then
                    ' The time-on object is created only for a non-Minutes unit. A parameter that
                    ' never leaves the default therefore never carries one.
                    m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(False, "", False, 0, 0, 0, 0, value)
                End If
            End If

            'Make sure the time on parameter states are valid based upon the new settings
            If ParameterHasChanged = True Then
                ' The parent tag is asked to set up its time-on and count parameters for this
                ' parameter's type, but only on a real change and before the new unit is posted.
                m_ParentTag.SetupTimeOnAndCountParameters(m_ParameterType)
            End If

            'If we have something new to post then do it.
            If ParameterHasChanged = True Then
                Dim PostingValue As String
                If m_ParameterTimeOnAndCount Is Nothing Then
                    ' The "Minutes" text matches the getter's default, so the posted value and the
                    ' read value agree when no object exists.
                    PostingValue = "Minutes"
                Else
                    PostingValue = m_ParameterTimeOnAndCount.m_TimeOnUnits.ToString
                End If
                'Post the change
                If isValueParam Then
                    ' Separate If blocks with Exit Property give the same first-match order as the
                    ' ElseIf chains in the other setters. Only one role's tag is posted per
                    ' change.
                    If CheckForNeedsPosting("TimeOnUnits") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimeOnUnits", PostingValue, m_CommonTime, True, 192)
                    Exit Property
                End If

                If isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmTimeOnUnits") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeOnUnits", PostingValue, m_CommonTime, True, 192)
                    Exit Property
                End If

                If isHighParam Then
                    If CheckForNeedsPosting("HighAlarmTimeOnUnits") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeOnUnits", PostingValue, m_CommonTime, True, 192)
                    Exit Property
                End If

                If isLowParam Then
                    If CheckForNeedsPosting("LowAlarmTimeOnUnits") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeOnUnits", PostingValue, m_CommonTime, True, 192)
                    Exit Property
                End If

                If isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmTimeOnUnits") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeOnUnits", PostingValue, m_CommonTime, True, 192)
                    Exit Property
                End If

                If isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmTimeOnUnits") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeOnUnits", PostingValue, m_CommonTime, True, 192)
                    Exit Property
                End If

                If isROCParam Then
                    ' The rate-of-change role is checked last, so it needs no Exit Property.
                    If CheckForNeedsPosting("ROCAlarmTimeOnUnits") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimeOnUnits", PostingValue, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' EnableBitmask: Determines if the parameter value will be affected by the Bitmask before the Gain/Offset
    ''' Setting the Bitmask to False will set the original value back to the Value paraneter.
    ''' </summary>
    Public Property EnableBitmask() As Boolean
        Get
            Return m_EnableBitmask
        End Get
        Set(ByVal value As Boolean)
            Try
                ' IsChanged tracks whether the enable flag itself flipped. IsValueUpdated tracks
                ' whether the effective masking state (m_UseBitmask) flipped. Either one triggers
                ' a recalculation below.
                Dim IsChanged As Boolean = False
                Dim IsValueUpdated As Boolean = False 'Holds true if the UpdateValue method needs to be hit
                If value <> m_EnableBitmask Then IsChanged = True
                Dim UseBitmaskValue As Boolean = False

                m_EnableBitmask = value
                ' Only value parameters act on the flag. For alarm roles it is stored but nothing
                ' is posted or recalculated. Masking takes effect only when it is enabled, the
                ' source is not Value or a binary, text or XML file, and the data type is numeric
                ' or Object. For example, enabling it with a FileText source leaves m_UseBitmask
                ' False.
                If isValueParam Then
                    If m_EnableBitmask = True AndAlso m_ParameterSource <> ParameterSourceType.Value AndAlso
                                      m_ParameterSource <> ParameterSourceType.FileBinary AndAlso
                                      m_ParameterSource <> ParameterSourceType.FileText AndAlso
                                      m_ParameterSource <> ParameterSourceType.FileXML AndAlso
                                      (m_DataType = DataTypeTypes.DoubleFloat OrElse m_DataType = DataTypeTypes.IntegerNumber OrElse
                                        m_DataType = DataTypeTypes.LongInteger OrElse m_DataType = DataTypeTypes.ObjectType OrElse
                                        m_DataType = DataTypeTypes.SByteInteger OrElse m_DataType = DataTypeTypes.ShortInteger OrElse
                                        m_DataType = DataTypeTypes.SingleFloat OrElse m_DataType = DataTypeTypes.UIntegerNumber OrElse
                                        m_DataType = DataTypeTypes.ULongInteger OrElse m_DataType = DataTypeTypes.UShortInteger) Then
                        UseBitmaskValue = True
                    End If

                    'Set the new value
                    If UseBitmaskValue <> m_UseBitmask Then IsValueUpdated = True
                    m_UseBitmask = UseBitmaskValue

                    ' This posting does not depend on a change. It is subject only to
                    ' CheckForNeedsPosting.
                    If CheckForNeedsPosting("EnableBitmask") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".EnableBitmask", m_EnableBitmask, m_CommonTime, True, 192)

                    If IsChanged = True OrElse IsValueUpdated = True Then
                        'Reset the parameters value to the proper bitmask value
                        Dim SuccessfullyParsedValue As Boolean = False
                        If m_UseBitmask = True Then
                            ' If the mask text failed to parse in the Bitmask setter, nothing is
                            ' recalculated. SuccessfullyParsedValue stays False and UpdateValue is
                            ' not called.
                            If m_BitmaskAsUInt64IsValid = True Then
                                Try
                                    'If we have a changed value then lets back it up
                                    If m_PreviousBitmaskUpdate = False Then
                                        'Do this: Changing from Compress back to standard and vice versa will cause the previous bitmask raw value to get overwritten.
                                        m_PreviousBitmaskRawValue = m_Value
                                    End If

                                    ' Compress mode gathers the bits selected by the mask into a
                                    ' packed number instead of leaving them in place. Example: raw
                                    ' 45 is binary 101101 and mask hex 1C is 11100. The raw string
                                    ' is trimmed from the left to five characters, 01101. The
                                    ' positions where the mask has a 1 give 011, which is 3.
                                    If m_BitmaskCompress = True Then
                                        'Bitmask Property for ULongs
                                        If m_BitmaskAsBinaryString.Length > 0 Then
                                            ' Both strings lose their high-order characters until
                                            ' they have the same length, so they line up bit for
                                            ' bit from the right. A negative raw value gives the
                                            ' 64-character two's-complement string of Int64.
                                            Dim ParameterBinaryString As String = Convert.ToString(Convert.ToInt64(m_PreviousBitmaskRawValue), 2)
                                            Dim BitmaskLocal As String = m_BitmaskAsBinaryString
                                            If ParameterBinaryString.Length > BitmaskLocal.Length Then
                                                ParameterBinaryString = ParameterBinaryString.Remove(0, ParameterBinaryString.Length - BitmaskLocal.Length)
                                            ElseIf ParameterBinaryString.Length < BitmaskLocal.Length Then
                                                ' When the raw value is shorter than the mask, the
                                                ' mask's extra high bits are dropped. The raw value
                                                ' has only zeros there anyway.
                                                BitmaskLocal = BitmaskLocal.Remove(0, BitmaskLocal.Length - ParameterBinaryString.Length)
                                            End If
                                            Dim CharArray() As Char
                                            Dim CharArrayB() As Char
                                            CharArray = ParameterBinaryString.ToCharArray()
                                            CharArrayB = BitmaskLocal.ToCharArray()
                                            Dim temp As New System.Text.StringBuilder
                                            For m = 0 To CharArrayB.Length - 1
                                                If CType(CharArrayB(m), String) = "1" Then
                                                    temp.Append(CharArray(m))
                                                End If
                                            Next
                                            ' If the overlapping part of the mask has no 1 bits,
                                            ' nothing is collected and the result is 0.
                                            If temp.Length > 0 Then
                                                m_Value = Convert.ToInt64(temp.ToString, 2)
                                            Else
                                                m_Value = 0
                                            End If
                                            ' Setting this flag marks m_Value as already masked,
                                            ' so the next recalculation keeps the earlier raw
                                            ' backup instead of overwriting it with a masked
                                            ' number.
                                            m_PreviousBitmaskUpdate = True
                                        Else
                                            m_Value = 0
                                            m_PreviousBitmaskUpdate = True
                                        End If
                                    Else
                                        ' Standard mode keeps the selected bits in place with a
                                        ' plain AND. For example, 45 And &H1C gives 12. A raw
                                        ' value that does not convert to UInt64, such as a
                                        ' negative number, throws here. The inner catch then
                                        ' leaves m_Value and the flags unchanged.
                                        Dim TempValue As ULong = Convert.ToUInt64(m_PreviousBitmaskRawValue)
                                        m_Value = TempValue And m_BitmaskAsUInt64
                                        m_PreviousBitmaskUpdate = True
                                    End If
                                    ' This is reached only when the masking ran without an
                                    ' exception. It decides below whether the new m_Value is
                                    ' republished.
                                    SuccessfullyParsedValue = True
                                Catch ex As Exception

                                End Try
                            End If
                        Else 'If we are disabling the bitmask then set the value back to the original
                            ' When masking is turned off, the backup is restored only if a masked
                            ' value is in place. Clearing the flag makes the next enable take a
                            ' fresh backup of the current value.
                            If m_PreviousBitmaskUpdate = True Then
                                m_Value = m_PreviousBitmaskRawValue
                                m_PreviousBitmaskUpdate = False
                                SuccessfullyParsedValue = True
                            End If
                        End If

                        ' UpdateValue is given the last recorded timestamp if there is one,
                        ' otherwise m_CommonTime, together with m_ActualQuality and the FromOther
                        ' update type, so the recalculated value is republished.
                        If SuccessfullyParsedValue = True Then
                            If m_LastTimeStampSet = True Then
                                UpdateValue(m_Value, m_LastTimeStamp, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                UpdateValue(m_Value, m_CommonTime, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If

                    End If
                End If
            Catch ex As Exception
                ' Errors in the outer body are logged only. If the error comes after the flags
                ' were assigned, they keep their new values.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: EnableBitmask: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    Public Property BitmaskCompress() As Boolean
        Get
            Return m_BitmaskCompress
        End Get
        Set(ByVal value As Boolean)
            Try
                Dim IsChanged As Boolean = False
                ' Only a real change in the mode flag triggers a recalculation. Posting below
                ' happens either way.
                If value <> m_BitmaskCompress Then IsChanged = True

                m_BitmaskCompress = value
                If isValueParam Then

                    If CheckForNeedsPosting("BitmaskCompress") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".BitmaskCompress", m_BitmaskCompress, m_CommonTime, True, 192)

                    ' Switching modes recomputes from the raw backup, not from the current
                    ' m_Value. With raw 45 and mask 1C, compress gives 3 and standard gives 12,
                    ' and flipping back and forth alternates between those two values.
                    If IsChanged = True Then
                        Dim BitmaskCompressFirstTimeThreadRun As Boolean = False

                        'Set the new value and force the update
                        If m_UseBitmask = True AndAlso m_BitmaskAsUInt64IsValid = True Then
                            ' Recalculation needs m_UseBitmask, which only EnableBitmask sets, and
                            ' a valid parsed mask. Otherwise the mode is only stored and posted,
                            ' and m_Value is left alone.
                            Try
                                'If we have a changed value then lets back it up
                                If m_PreviousBitmaskUpdate = False Then
                                    'Do this: Changing from Compress back to standard and vice versa will cause the previous bitmask raw value to get overwritten.
                                    m_PreviousBitmaskRawValue = m_Value
                                End If
                                If m_BitmaskCompress = True Then
                                    'Bitmask Property for ULongs
                                    If m_BitmaskAsBinaryString.Length > 0 Then
                                        ' This compress path repeats the pack-selected-bits
                                        ' routine used in EnableBitmask, so the same worked
                                        ' example applies: raw 45 with mask 1C gives 3.
                                        Dim ParameterBinaryString As String = Convert.ToString(Convert.ToInt64(m_PreviousBitmaskRawValue), 2)
                                        Dim BitmaskLocal As String = m_BitmaskAsBinaryString
                                        If ParameterBinaryString.Length > BitmaskLocal.Length Then
                                            ParameterBinaryString = ParameterBinaryString.Remove(0, ParameterBinaryString.Length - BitmaskLocal.Length)
                                        ElseIf ParameterBinaryString.Length < BitmaskLocal.Length Then
                                            BitmaskLocal = BitmaskLocal.Remove(0, BitmaskLocal.Length - ParameterBinaryString.Length)
                                        End If
                                        Dim CharArray() As Char
                                        Dim CharArrayB() As Char
                                        CharArray = ParameterBinaryString.ToCharArray()
                                        CharArrayB = BitmaskLocal.ToCharArray()
                                        Dim temp As New System.Text.StringBuilder
                                        For m = 0 To CharArrayB.Length - 1
                                            If CType(CharArrayB(m), String) = "1" Then
                                                temp.Append(CharArray(m))
                                            End If
                                        Next
                                        If temp.Length > 0 Then
                                            m_Value = Convert.ToInt64(temp.ToString, 2)
                                        Else
                                            m_Value = 0
                                        End If
                                        m_PreviousBitmaskUpdate = True
                                    Else
                                        m_Value = 0
                                        m_PreviousBitmaskUpdate = True
                                    End If
                                Else
                                    ' The standard path is a plain AND with the parsed mask,
                                    ' reading from the raw backup.
                                    Dim TempValue As ULong = Convert.ToUInt64(m_PreviousBitmaskRawValue)
                                    m_Value = TempValue And m_BitmaskAsUInt64
                                    m_PreviousBitmaskUpdate = True
                                End If
                                ' Set only after the masking succeeds. A conversion failure leaves
                                ' it False, so no republish happens.
                                BitmaskCompressFirstTimeThreadRun = True
                            Catch ex As Exception

                            End Try
                        End If

                        ' Republishes through UpdateValue with the same timestamp choice as
                        ' EnableBitmask.
                        If BitmaskCompressFirstTimeThreadRun = True Then
                            If m_LastTimeStampSet = True Then
                                UpdateValue(m_Value, m_LastTimeStamp, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                UpdateValue(m_Value, m_CommonTime, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If

                    End If

                End If

            Catch ex As Exception
                ' Errors are logged only when m_LogErrors is on.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: BitmaskCompress: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Bitmask: Hex based bitmask value for the value parameter.
    ''' Settings this to values that result in an invalid conversion will disable the bitmask
    ''' </summary>
    Public Property Bitmask() As String
        Get
            Return m_Bitmask
        End Get
        Set(ByVal value As String)
            Try
                Dim IsChanged As Boolean = False
                ' The change test is an ordinary string comparison, so "ff" and "FF" count as a
                ' change even though they parse to the same mask.
                If value <> m_Bitmask Then IsChanged = True

                ' The text is stored before parsing, so invalid text is still kept, read back and
                ' posted.
                m_Bitmask = value

                If isValueParam Then
                    Try
                        ' The text is parsed as hexadecimal twice: as UInt64 for the AND path and
                        ' as Int64 to build the binary string for the compress path. "00F0" gives
                        ' 240 and "11110000". Sixteen hex digits starting with F parse to a
                        ' negative Int64, whose binary string is 64 characters long. Empty text,
                        ' non-hex text or more than sixteen digits throw and mark the mask
                        ' invalid.
                        m_BitmaskAsUInt64 = ULong.Parse(m_Bitmask, System.Globalization.NumberStyles.HexNumber)
                        Dim TempX As Int64 = Int64.Parse(m_Bitmask, System.Globalization.NumberStyles.HexNumber)
                        m_BitmaskAsBinaryString = Convert.ToString(TempX, 2)
                        m_BitmaskAsUInt64IsValid = True
                    Catch ex As Exception
                        ' On failure the earlier numeric mask and binary string stay in the fields
                        ' but go unused while the valid flag is False.
                        m_BitmaskAsUInt64IsValid = False
                    End Try

                    ' The mask text is posted before any recalculation, even when it did not
                    ' parse.
                    If CheckForNeedsPosting("Bitmask") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Bitmask", m_Bitmask, m_CommonTime, True, 192)

                    'Perform any needed bitmask math
                    If IsChanged = True Then
                        Dim BitmaskThreadRunSuccessful As Boolean = False

                        ' A new mask reshapes m_Value only while masking is already active through
                        ' EnableBitmask. Otherwise it is only stored for later use.
                        If m_UseBitmask = True AndAlso m_BitmaskAsUInt64IsValid = True Then
                            Try
                                'If we have a changed value then lets back it up
                                If m_PreviousBitmaskUpdate = False Then
                                    'Do this: Changing from Compress back to standard and vice versa will cause the previous bitmask raw value to get overwritten.
                                    m_PreviousBitmaskRawValue = m_Value
                                End If

                                If m_BitmaskCompress = True Then
                                    'Bitmask Property for ULongs
                                    If m_BitmaskAsBinaryString.Length > 0 Then
                                        ' This is the same pack-selected-bits routine as in the
                                        ' other two setters. A mask of "0" gives the binary string
                                        ' "0", which selects nothing, so the result is 0.
                                        Dim ParameterBinaryString As String = Convert.ToString(Convert.ToInt64(m_PreviousBitmaskRawValue), 2)
                                        Dim BitmaskLocal As String = m_BitmaskAsBinaryString
                                        If ParameterBinaryString.Length > BitmaskLocal.Length Then
                                            ParameterBinaryString = ParameterBinaryString.Remove(0, ParameterBinaryString.Length - BitmaskLocal.Length)
                                        ElseIf ParameterBinaryString.Length < BitmaskLocal.Length Then
                                            BitmaskLocal = BitmaskLocal.Remove(0, BitmaskLocal.Length - ParameterBinaryString.Length)
                                        End If
                                        Dim CharArray() As Char
                                        Dim CharArrayB() As Char
                                        CharArray = ParameterBinaryString.ToCharArray()
                                        CharArrayB = BitmaskLocal.ToCharArray()
                                        Dim temp As New System.Text.StringBuilder
                                        For m = 0 To CharArrayB.Length - 1
                                            If CType(CharArrayB(m), String) = "1" Then
                                                temp.Append(CharArray(m))
                                            End If
                                        Next
                                        If temp.Length > 0 Then
                                            m_Value = Convert.ToInt64(temp.ToString, 2)
                                        Else
                                            m_Value = 0
                                        End If
                                        m_PreviousBitmaskUpdate = True
                                    Else
                                        m_Value = 0
                                        m_PreviousBitmaskUpdate = True
                                    End If
                                Else
                                    ' In standard mode the new mask is ANDed with the raw backup.
                                    Dim TempValue As ULong = Convert.ToUInt64(m_PreviousBitmaskRawValue)
                                    m_Value = TempValue And m_BitmaskAsUInt64
                                    m_PreviousBitmaskUpdate = True
                                End If
                                BitmaskThreadRunSuccessful = True
                            Catch ex As Exception

                            End Try
                        End If

                        ' The result is republished only when the recalculation completed, with
                        ' the last recorded timestamp preferred over m_CommonTime.
                        If BitmaskThreadRunSuccessful = True Then
                            If m_LastTimeStampSet = True Then
                                UpdateValue(m_Value, m_LastTimeStamp, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            Else
                                UpdateValue(m_Value, m_CommonTime, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                            End If
                        End If

                    End If

                End If
            Catch ex As Exception
                ' Errors in the outer body are logged, and the mask text keeps its new value.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: Bitmask: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property


    ''' <summary>
    ''' Gain: Gain value for the value parameter.
    ''' </summary>
    Public Property Gain() As Double
        Get
            Return m_Gain
        End Get
        Set(ByVal value As Double)
            Try
                Dim IsChanged As Boolean = False
                Dim IsValueUpdated As Boolean = False 'Holds true if the UpdateValue method needs to be hit

                ' The old gain is kept so an earlier scaling can be undone before the new gain is
                ' applied.
                Dim OldGainValue As Double = m_Gain 'Need for double gain change

                If value <> m_Gain Then IsChanged = True
                ' Scaling is active when the gain is not 1 or the offset is not 0, combined with
                ' the same source and data type filter as the bitmask. It uses the incoming value,
                ' so setting the gain to 1 with a zero offset switches scaling off.
                Dim UseGainOffsetValue As Boolean = False
                'Set the new value
                If (value <> 1 OrElse m_Offset <> 0) AndAlso
                                    m_ParameterSource <> ParameterSourceType.Value AndAlso
                                    m_ParameterSource <> ParameterSourceType.FileBinary AndAlso
                                    m_ParameterSource <> ParameterSourceType.FileText AndAlso
                                    m_ParameterSource <> ParameterSourceType.FileXML AndAlso
                                    (m_DataType = DataTypeTypes.DoubleFloat OrElse m_DataType = DataTypeTypes.IntegerNumber OrElse
                                     m_DataType = DataTypeTypes.LongInteger OrElse m_DataType = DataTypeTypes.ObjectType OrElse
                                     m_DataType = DataTypeTypes.SByteInteger OrElse m_DataType = DataTypeTypes.ShortInteger OrElse
                                     m_DataType = DataTypeTypes.SingleFloat OrElse m_DataType = DataTypeTypes.UIntegerNumber OrElse
                                     m_DataType = DataTypeTypes.ULongInteger OrElse m_DataType = DataTypeTypes.UShortInteger) Then
                    UseGainOffsetValue = True
                End If

                ' IsValueUpdated records a flip of the active state, which can happen even when
                ' the gain itself is unchanged.
                If UseGainOffsetValue <> m_UseGainOffset Then IsValueUpdated = True
                m_UseGainOffset = UseGainOffsetValue
                ' Unlike the bitmask setters, the active state and the gain are stored for every
                ' role, not only the value role.
                m_Gain = value
                If isValueParam Then

                    ' Posting follows the same first-match role order as the simulation setters.
                    If CheckForNeedsPosting("Gain") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Gain", m_Gain, m_CommonTime, True, 192)

                ElseIf isHighHighParam Then

                    If CheckForNeedsPosting("HighHighAlarmGain") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmGain", m_Gain, m_CommonTime, True, 192)

                ElseIf isHighParam Then

                    If CheckForNeedsPosting("HighAlarmGain") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmGain", m_Gain, m_CommonTime, True, 192)

                ElseIf isLowParam Then

                    If CheckForNeedsPosting("LowAlarmGain") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmGain", m_Gain, m_CommonTime, True, 192)

                ElseIf isLowLowParam Then

                    If CheckForNeedsPosting("LowLowAlarmGain") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmGain", m_Gain, m_CommonTime, True, 192)

                ElseIf isDigitalParam Then

                    If CheckForNeedsPosting("DigitalAlarmGain") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmGain", m_Gain, m_CommonTime, True, 192)

                ElseIf isROCParam Then

                    If CheckForNeedsPosting("ROCAlarmGain") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmGain", m_Gain, m_CommonTime, True, 192)

                End If
                ' The recalculation and the UpdateValue call run for whichever role this parameter
                ' has, whenever the gain changed or the active state flipped.
                If IsChanged = True OrElse IsValueUpdated = True Then
                    If m_UseGainOffset = True Then
                        '--x - Value, y - Offset, m - gain
                        '--y = mx + b
                        Try
                            ' Starts from the current m_Value. This is already the scaled value if
                            ' scaling was applied before.
                            Dim tempValue As Double = CType(m_Value, Double)

                            ' This undoes the previous scaling with the old gain and the current
                            ' offset, then applies the new gain. Example: raw 10 with gain 2 and
                            ' offset 1 is stored as 21. Changing the gain to 3 gives (21-1)/2=10,
                            ' then 10*3+1=31. With an old gain of 0, or with no earlier scaling,
                            ' the new gain is applied to m_Value directly.
                            If IsChanged = True AndAlso m_PreviousGainOffsetUpdate = True AndAlso OldGainValue <> 0 Then
                                '--Make sure we convert it back to its original state before applying the new gain value
                                tempValue = (CType(m_Value, Double) - m_Offset) / OldGainValue
                            End If

                            tempValue = (tempValue * m_Gain) + m_Offset
                            ' The flag marks m_Value as scaled so a later gain change or
                            ' switch-off knows to undo it first.
                            m_PreviousGainOffsetUpdate = True
                            ' A conversion failure in this block is swallowed, leaving m_Value and
                            ' the flag unchanged.
                            m_Value = tempValue
                        Catch ex As Exception

                        End Try
                    Else
                        '--Handles removing the offset/gain value from the parameter value before passing it back up to here
                        '--x - value, y - offset, m - gain
                        '--x = (y-b)/m
                        Try
                            ' Switching scaling off divides out the old gain after removing the
                            ' current offset. Example: gain 2 with offset 0 turned 10 into 20.
                            ' Setting the gain to 1 gives (20-0)/2=10. Nothing is undone if no
                            ' scaling was in place or the old gain was 0.
                            If m_PreviousGainOffsetUpdate = True AndAlso OldGainValue <> 0 Then
                                Dim TempValue As Double = (CType(m_Value, Double) - m_Offset) / OldGainValue
                                m_Value = TempValue
                            End If
                        Catch ex As Exception

                        End Try
                        ' Cleared even if the undo failed or was skipped, so the next activation
                        ' scales m_Value as it stands.
                        m_PreviousGainOffsetUpdate = False
                    End If

                    ' In this branch UpdateValue is always called, even if the scaling step threw.
                    ' The current m_Value is republished with the last recorded timestamp when one
                    ' exists.
                    If m_LastTimeStampSet = True Then
                        UpdateValue(m_Value, m_LastTimeStamp, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    Else
                        UpdateValue(m_Value, m_CommonTime, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    End If

                End If
            Catch ex As Exception
                ' Errors are logged only when m_LogErrors is on. Fields assigned before the
                ' failure keep their new values.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: Gain: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

#End Region

End Class
