' Holds the ClassParameter properties that scale the stored value by gain and offset and that
' decide what value the parameter carries while its quality is bad. Most setters store the new
' setting, post it to a client tag whose name suffix depends on which role flag (value or one of
' the alarm kinds) is set, and, when the change affects the current value, push a recomputed value
' through UpdateValue or UpdateValueWhenBadAndSourceFromTag. Offset rescales m_Value from the
' previous offset, tracking whether scaling is currently applied in m_PreviousGainOffsetUpdate.
' The default-value setters go through SetDefaultValue, which converts according to
' m_DefaultValueType. The setters with a Try block log any exception through OASLogs when
' m_LogErrors is set, instead of passing it to the caller.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Collections.Concurrent
Imports System.Text.Json.Serialization

Partial Friend Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable

#Region "Properties"
#Region "General"

    'Data values


#Region "Property Getters/Setters"



    'Gain and Offset
    Public Property Offset() As Double
        Get
            Return m_Offset
        End Get
        Set(ByVal value As Double)
            ' The setter remembers the old offset, stores the new one, posts it, and then rewrites
            ' m_Value so that it reflects raw * gain + offset under the new offset.
            Try
                Dim ForceValueUpdate As Boolean = False
                Dim DoPreviousGainOffset As Boolean = False
                Dim PreviousOffset As Double = m_Offset

                ' A changed offset means any scaling already applied to m_Value has to be undone
                ' with the old offset before the new one is applied.
                If value <> m_Offset Then
                    DoPreviousGainOffset = True
                End If

                Dim UseGainOffset As Boolean = False
                ' Scaling is active only when gain and offset are not the identity pair (offset 0,
                ' gain 1) and the source is set and is not one of the three file sources. The
                ' value being tested is the incoming offset, not the stored one. With And/Or,
                ' every operand is evaluated even after one is already false.
                If Not (value = 0 And m_Gain = 1) AndAlso m_ParameterSource <> Nothing And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML Then
                    ' Only numeric data types and ObjectType take part in scaling; for any other
                    ' data type UseGainOffset stays False.
                    If m_DataType = DataTypeTypes.DoubleFloat Or m_DataType = DataTypeTypes.IntegerNumber Or m_DataType = DataTypeTypes.LongInteger Or m_DataType = DataTypeTypes.ObjectType Or m_DataType = DataTypeTypes.SByteInteger Or m_DataType = DataTypeTypes.ShortInteger Or m_DataType = DataTypeTypes.SingleFloat Or m_DataType = DataTypeTypes.UIntegerNumber Or m_DataType = DataTypeTypes.ULongInteger Or m_DataType = DataTypeTypes.UShortInteger Then
                        UseGainOffset = True
                    End If
                End If
                ' When scaling switches on or off, m_Value must be recomputed even if the offset
                ' itself did not change.
                If UseGainOffset <> m_UseGainOffset Then
                    ForceValueUpdate = True
                End If

                'This has to be done first so that the client tag is read as well
                m_Offset = value

                ' The If/ElseIf chain posts to at most one client tag: the first role flag that is
                ' True chooses the suffix. CheckForNeedsPosting is asked with the same suffix name
                ' before the call.
                If isValueParam Then
                    If CheckForNeedsPosting("Offset") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".Offset", m_Offset, m_CommonTime, True, 192)
                    End If
                ElseIf isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmOffset") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmOffset", m_Offset, m_CommonTime, True, 192)
                    End If
                ElseIf isHighParam Then
                    If CheckForNeedsPosting("HighAlarmOffset") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmOffset", m_Offset, m_CommonTime, True, 192)
                    End If
                ElseIf isLowParam Then
                    If CheckForNeedsPosting("LowAlarmOffset") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmOffset", m_Offset, m_CommonTime, True, 192)
                    End If
                ElseIf isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmOffset") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmOffset", m_Offset, m_CommonTime, True, 192)
                    End If
                ElseIf isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmOffset") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmOffset", m_Offset, m_CommonTime, True, 192)
                    End If
                ElseIf isROCParam Then
                    If CheckForNeedsPosting("ROCAlarmOffset") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmOffset", m_Offset, m_CommonTime, True, 192)
                    End If
                End If

                ' Stored only after the posting step, so the flag that is read back below is the
                ' newly computed one.
                m_UseGainOffset = UseGainOffset

                ' Or evaluates both flags. Either a changed offset or a switch in scaling mode
                ' leads to a recompute and a call to UpdateValue. Setting the same offset with no
                ' change in mode does nothing further.
                If DoPreviousGainOffset = True Or ForceValueUpdate = True Then
                    If m_UseGainOffset Then
                        ' CDbl throws on a value that cannot be converted. The empty Catch then
                        ' leaves m_Value and m_PreviousGainOffsetUpdate as they were, and
                        ' UpdateValue still runs below.
                        Try
                            Dim TempValue As Double = CDbl(m_Value)
                            ' The old offset is removed only if scaling was applied before;
                            ' otherwise m_Value is taken as raw. Example: gain 2, old offset 5,
                            ' m_Value 25 and new offset 3 gives (25 - 5) / 2 = 10, then 10 * 2 + 3
                            ' = 23. A zero gain skips the un-scaling, and the stored value is then
                            ' scaled as if it were raw.
                            If DoPreviousGainOffset And m_PreviousGainOffsetUpdate Then
                                If m_Gain <> 0 Then
                                    TempValue = (CDbl(m_Value) - PreviousOffset) / m_Gain
                                End If
                            End If
                            TempValue = TempValue * m_Gain + m_Offset
                            m_Value = TempValue
                            ' Marks m_Value as holding a scaled value, so the next offset change
                            ' knows to divide it back out first.
                            m_PreviousGainOffsetUpdate = True
                        Catch

                        End Try
                    Else
                        ' Scaling has just been switched off. The last offset is stripped once to
                        ' return to the raw value. Example: gain 1, offset 5, m_Value 15 and new
                        ' offset 0 gives (15 - 5) / 1 = 10.
                        If m_PreviousGainOffsetUpdate Then
                            Try
                                If m_Gain <> 0 Then
                                    Dim TempValue As Double = (CDbl(m_Value) - PreviousOffset) / m_Gain
                                    m_Value = TempValue
                                End If
                            Catch

                            End Try
                            ' Cleared even when the division was skipped or failed, so a later
                            ' change treats m_Value as raw.
                            m_PreviousGainOffsetUpdate = False
                        End If
                    End If
                    ' Re-publishes with the last known timestamp when one was recorded, otherwise
                    ' with m_CommonTime, keeping m_ActualQuality as the quality.
                    If m_LastTimeStampSet Then
                        UpdateValue(m_Value, m_LastTimeStamp, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    Else
                        UpdateValue(m_Value, m_CommonTime, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    End If
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: Offset: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Shows the scaling state as last computed by the Offset setter.
    ''' </summary>
    Friend ReadOnly Property UseGainOffset() As Boolean
        Get
            Return m_UseGainOffset
        End Get
    End Property

    ''' <summary>
    ''' Shows m_UseBitmask; no setter in this part of the class writes it.
    ''' </summary>
    Friend ReadOnly Property UseBitmask() As Boolean
        Get
            Return m_UseBitmask
        End Get
    End Property

    ''' <summary>
    ''' Chooses how the parameter behaves while quality is bad. A change has an immediate effect
    ''' only when the parameter is currently in bad quality (m_ActualQuality False).
    ''' </summary>
    Public Property SourceValuesOnBadQuality() As ValuesOnBadQualityTypes
        Get
            Return m_SourceValuesOnBadQuality
        End Get
        Set(ByVal value As ValuesOnBadQualityTypes)
            Try
                Dim MustUpdate As Boolean = False
                ' Nothing is recomputed when the mode is unchanged or the actual quality is good;
                ' the new mode is still stored and posted below.
                If m_SourceValuesOnBadQuality <> value AndAlso Not m_ActualQuality Then
                    'If the value we're setting it to is set to defaults and the parameter is from a value, calc or an external point such as a tag or OPC and we currently have bad quality then we need to set the value to the defaults
                    If value = ValuesOnBadQualityTypes.SetToDefaults AndAlso (m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.Calc Or m_ParameterSource = ParameterSourceType.JSON Or m_ParameterSource = ParameterSourceType.OPCItem Or m_ParameterSource = ParameterSourceType.Tag Or m_ParameterSource = ParameterSourceType.UDPClientTag Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                        MustUpdate = True
                    End If
                    ' Selecting the enum's zero member while the Quality property reads True
                    ' forces m_Quality to False and schedules an update. That update takes the
                    ' default-value branch below because the mode is not SetToTagValue.
                    If value = CType(0, ValuesOnBadQualityTypes) AndAlso Quality = True Then
                        m_Quality = False
                        MustUpdate = True
                    End If
                    ' Uses the same nine source kinds as the SetToDefaults test above.
                    If value = ValuesOnBadQualityTypes.SetToTagValue AndAlso (m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.Calc Or m_ParameterSource = ParameterSourceType.JSON Or m_ParameterSource = ParameterSourceType.OPCItem Or m_ParameterSource = ParameterSourceType.Tag Or m_ParameterSource = ParameterSourceType.UDPClientTag Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                        MustUpdate = True
                    End If
                End If

                ' Must be stored before the MustUpdate block, because that block branches on
                ' m_SourceValuesOnBadQuality rather than on value.
                m_SourceValuesOnBadQuality = value

                ' Posts the mode's name (ToString of the enum) to the client tag for this
                ' parameter's role.
                If isValueParam Then
                    If CheckForNeedsPosting("SourceWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".SourceWhenBad", m_SourceValuesOnBadQuality.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmSourceWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmSourceWhenBad", m_SourceValuesOnBadQuality.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isHighParam Then
                    If CheckForNeedsPosting("HighAlarmSourceWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmSourceWhenBad", m_SourceValuesOnBadQuality.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isLowParam Then
                    If CheckForNeedsPosting("LowAlarmSourceWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmSourceWhenBad", m_SourceValuesOnBadQuality.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmSourceWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmSourceWhenBad", m_SourceValuesOnBadQuality.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmSourceWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmSourceWhenBad", m_SourceValuesOnBadQuality.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isROCParam Then
                    If CheckForNeedsPosting("ROCAlarmSourceWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmSourceWhenBad", m_SourceValuesOnBadQuality.ToString, m_CommonTime, True, 192)
                    End If
                End If

                ' SetToTagValue takes its value from the configured tag through
                ' UpdateValueWhenBadAndSourceFromTag. Every other mode that reaches here pushes
                ' m_DefaultValue with the current Quality. The timestamp is again the last stored
                ' one when available.
                If MustUpdate Then
                    If m_LastTimeStampSet Then
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
                            UpdateValueWhenBadAndSourceFromTag()
                        Else
                            UpdateValue(m_DefaultValue, m_LastTimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If
                    Else
                        If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue Then
                            UpdateValueWhenBadAndSourceFromTag()
                        Else
                            UpdateValue(m_DefaultValue, m_CommonTime, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If
                    End If
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: SourceValuesOnBadQuality: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Stores and posts the flag only. It does not re-evaluate the current value or quality, and it
    ''' has no exception handler.
    ''' </summary>
    Public Property OverrideOPCQualityOnBadQuality() As Boolean
        Get
            Return m_OverrideOPCQualityOnBadQuality
        End Get
        Set(ByVal value As Boolean)
            m_OverrideOPCQualityOnBadQuality = value
            If isValueParam Then
                If CheckForNeedsPosting("OverrideOPCQualityWhenBad") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".OverrideOPCQualityWhenBad", m_OverrideOPCQualityOnBadQuality, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOverrideOPCQualityWhenBad") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmOverrideOPCQualityWhenBad", m_OverrideOPCQualityOnBadQuality, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOverrideOPCQualityWhenBad") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmOverrideOPCQualityWhenBad", m_OverrideOPCQualityOnBadQuality, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOverrideOPCQualityWhenBad") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmOverrideOPCQualityWhenBad", m_OverrideOPCQualityOnBadQuality, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOverrideOPCQualityWhenBad") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmOverrideOPCQualityWhenBad", m_OverrideOPCQualityOnBadQuality, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOverrideOPCQualityWhenBad") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmOverrideOPCQualityWhenBad", m_OverrideOPCQualityOnBadQuality, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOverrideOPCQualityWhenBad") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmOverrideOPCQualityWhenBad", m_OverrideOPCQualityOnBadQuality, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing the default type re-converts the existing default value into the new type. If the
    ''' parameter is showing defaults during bad quality, the converted default is pushed again.
    ''' </summary>
    Public Property DefaultValueType() As DataTypeTypes
        Get
            Return m_DefaultValueType
        End Get
        Set(ByVal value As DataTypeTypes)
            Try
                Dim MustUpdate As Boolean = False
                ' All four conditions must hold: the type really changed, the mode is
                ' SetToDefaults, quality is bad, and the source is one of the nine listed kinds.
                If m_DefaultValueType <> value AndAlso m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults AndAlso Not m_ActualQuality AndAlso (m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.Calc Or m_ParameterSource = ParameterSourceType.JSON Or m_ParameterSource = ParameterSourceType.OPCItem Or m_ParameterSource = ParameterSourceType.Tag Or m_ParameterSource = ParameterSourceType.UDPClientTag Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                    MustUpdate = True
                End If
                ' Has to be assigned before SetDefaultValue, which switches on m_DefaultValueType.
                ' Example: a Double default of 3.7 converted to IntegerNumber becomes 4 through
                ' Convert.ToInt32.
                m_DefaultValueType = value
                ' If the current default cannot be converted to the new type, SetDefaultValue sets
                ' m_DefaultValue to Nothing, and that Nothing is what gets pushed and posted.
                SetDefaultValue(m_DefaultValue)
                If MustUpdate Then
                    If m_LastTimeStampSet Then
                        UpdateValue(m_DefaultValue, m_LastTimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    Else
                        UpdateValue(m_DefaultValue, m_CommonTime, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    End If
                End If
                ' In this setter the posting happens after the value update, not before it as in
                ' the Offset and SourceValuesOnBadQuality setters.
                If isValueParam Then
                    If CheckForNeedsPosting("DefaultValueDataTypeWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".DefaultValueDataTypeWhenBad", m_DefaultValueType.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmDefaultValueDataTypeWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDefaultValueDataTypeWhenBad", m_DefaultValueType.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isHighParam Then
                    If CheckForNeedsPosting("HighAlarmDefaultValueDataTypeWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDefaultValueDataTypeWhenBad", m_DefaultValueType.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isLowParam Then
                    If CheckForNeedsPosting("LowAlarmDefaultValueDataTypeWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDefaultValueDataTypeWhenBad", m_DefaultValueType.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmDefaultValueDataTypeWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDefaultValueDataTypeWhenBad", m_DefaultValueType.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmDefaultValueDataTypeWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDefaultValueDataTypeWhenBad", m_DefaultValueType.ToString, m_CommonTime, True, 192)
                    End If
                ElseIf isROCParam Then
                    If CheckForNeedsPosting("ROCAlarmDefaultValueDataTypeWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDefaultValueDataTypeWhenBad", m_DefaultValueType.ToString, m_CommonTime, True, 192)
                    End If
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: DefaultValueType: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Names the tag that supplies the value while quality is bad. This setter has no exception
    ''' handler and posts no client tag.
    ''' </summary>
    Public Property TagForSourceOnBadQuality() As String
        Get
            Return m_TagForSourceOnBadQuality
        End Get
        Set(ByVal value As String)
            Dim MustUpdate As Boolean = False
            ' String <> in VB treats Nothing and an empty string as equal. Setting an empty name,
            ' or the same name again, never triggers a refresh.
            If m_TagForSourceOnBadQuality <> value Then
                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToTagValue AndAlso value <> "" Then
                    MustUpdate = True
                End If
            End If
            m_TagForSourceOnBadQuality = value
            If MustUpdate Then
                ' The flag is reset before the refresh whenever a new non-empty tag name takes
                ' effect in SetToTagValue mode. If the mode is anything else, the name is stored
                ' with no refresh.
                m_LastTagForSourceOnBadQualityValueSet = False
                UpdateValueWhenBadAndSourceFromTag()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Converts the incoming value to m_DefaultValueType and, if defaults are currently being shown
    ''' for bad quality, republishes them at once.
    ''' </summary>
    Public Property DefaultValue() As Object
        Get
            Return m_DefaultValue
        End Get
        Set(ByVal value As Object)
            Try
                Dim MustUpdate As Boolean = False
                ' Unlike the other setters, there is no check that the value changed. Assigning
                ' the same default while in bad quality with SetToDefaults pushes it again.
                If m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.SetToDefaults AndAlso Not m_ActualQuality AndAlso (m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.Calc Or m_ParameterSource = ParameterSourceType.JSON Or m_ParameterSource = ParameterSourceType.OPCItem Or m_ParameterSource = ParameterSourceType.Tag Or m_ParameterSource = ParameterSourceType.UDPClientTag Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                    MustUpdate = True
                End If
                ' Conversion happens here, so both UpdateValue and the client tag receive the
                ' converted value, or Nothing if conversion failed.
                SetDefaultValue(value)
                If MustUpdate Then
                    If m_LastTimeStampSet Then
                        UpdateValue(m_DefaultValue, m_LastTimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    Else
                        UpdateValue(m_DefaultValue, m_CommonTime, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                    End If
                End If
                ' Posts the converted default itself, not its text form, under the role-specific
                ' DefaultValueWhenBad name.
                If isValueParam Then
                    If CheckForNeedsPosting("DefaultValueWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".DefaultValueWhenBad", m_DefaultValue, m_CommonTime, True, 192)
                    End If
                ElseIf isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmDefaultValueWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDefaultValueWhenBad", m_DefaultValue, m_CommonTime, True, 192)
                    End If
                ElseIf isHighParam Then
                    If CheckForNeedsPosting("HighAlarmDefaultValueWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDefaultValueWhenBad", m_DefaultValue, m_CommonTime, True, 192)
                    End If
                ElseIf isLowParam Then
                    If CheckForNeedsPosting("LowAlarmDefaultValueWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDefaultValueWhenBad", m_DefaultValue, m_CommonTime, True, 192)
                    End If
                ElseIf isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmDefaultValueWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDefaultValueWhenBad", m_DefaultValue, m_CommonTime, True, 192)
                    End If
                ElseIf isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmDefaultValueWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDefaultValueWhenBad", m_DefaultValue, m_CommonTime, True, 192)
                    End If
                ElseIf isROCParam Then
                    If CheckForNeedsPosting("ROCAlarmDefaultValueWhenBad") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDefaultValueWhenBad", m_DefaultValue, m_CommonTime, True, 192)
                    End If
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: DefaultValue: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Converts valueToSet into the CLR type that matches m_DefaultValueType and stores it in
    ''' m_DefaultValue. Any conversion failure, such as a non-numeric string or an out-of-range
    ''' number, leaves m_DefaultValue as Nothing rather than throwing. A type that matches none of
    ''' the cases leaves m_DefaultValue as it was.
    ''' </summary>
    Private Sub SetDefaultValue(ByVal valueToSet As Object)
        Try
            Select Case m_DefaultValueType
                Case DataTypeTypes.DoubleFloat
                    m_DefaultValue = Convert.ToDouble(valueToSet)
                Case DataTypeTypes.IntegerNumber
                    ' Convert.ToInt32 rounds a floating value to the nearest integer, with halves
                    ' going to even: 2.5 gives 2, 3.5 gives 4.
                    m_DefaultValue = Convert.ToInt32(valueToSet)
                ' Convert.ToBoolean accepts "True" or "False" text and numeric values. Text such
                ' as "1" throws, so the catch falls back to a numeric test: "1" gives 1 and then
                ' True, "0" gives False. If that second conversion also throws, the outer handler
                ' sets Nothing.
                Case DataTypeTypes.LogicalDiscrete
                    Try
                        m_DefaultValue = Convert.ToBoolean(valueToSet)
                    Catch ex As Exception
                        If Convert.ToInt32(valueToSet) <> 0 Then
                            m_DefaultValue = True
                        Else
                            m_DefaultValue = False
                        End If
                    End Try
                Case DataTypeTypes.LongInteger
                    m_DefaultValue = Convert.ToInt64(valueToSet)
                Case DataTypeTypes.ByteInteger
                    ' Byte range is 0 to 255. An input of 300 throws OverflowException and the
                    ' default becomes Nothing.
                    m_DefaultValue = Convert.ToByte(valueToSet)
                Case DataTypeTypes.SByteInteger
                    m_DefaultValue = Convert.ToSByte(valueToSet)
                Case DataTypeTypes.ShortInteger
                    m_DefaultValue = Convert.ToInt16(valueToSet)
                Case DataTypeTypes.SingleFloat
                    m_DefaultValue = Convert.ToSingle(valueToSet)
                ' Text and JSON defaults are stored as strings with no further checking of the
                ' content.
                Case DataTypeTypes.TextString, DataTypeTypes.JSON
                    m_DefaultValue = Convert.ToString(valueToSet)
                Case DataTypeTypes.UIntegerNumber
                    m_DefaultValue = Convert.ToUInt32(valueToSet)
                Case DataTypeTypes.ULongInteger
                    m_DefaultValue = Convert.ToUInt64(valueToSet)
                Case DataTypeTypes.UShortInteger
                    m_DefaultValue = Convert.ToUInt16(valueToSet)
                ' Object and array types are stored exactly as passed, with no conversion and no
                ' check of element types.
                Case DataTypeTypes.ObjectType
                    m_DefaultValue = valueToSet
                Case DataTypeTypes.ArrayBool
                    m_DefaultValue = valueToSet
                Case DataTypeTypes.ArrayByte
                    m_DefaultValue = valueToSet
                Case DataTypeTypes.ArrayDouble
                    m_DefaultValue = valueToSet
                Case DataTypeTypes.ArrayInteger
                    m_DefaultValue = valueToSet
                Case DataTypeTypes.ArraySingle
                    m_DefaultValue = valueToSet
                Case DataTypeTypes.ArrayString
                    m_DefaultValue = valueToSet
            End Select

        Catch ex As Exception
            ' Every failed conversion ends here, so callers see Nothing as the default instead of
            ' an exception.
            m_DefaultValue = Nothing
        End Try
    End Sub

#End Region

#End Region

#End Region


End Class
