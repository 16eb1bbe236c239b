' Exposes a parameter's data type and its OPC item settings as properties of the partial
' ClassParameter class. Setting DataType recomputes whether gain/offset and bitmask apply,
' rescales the stored value when needed, and then resubmits the value, target value or calculation
' according to the parameter source. The OPC item properties read and write fields of
' m_ParameterOPCItem, which is created lazily, only when a non-default value is assigned; until
' then the getters return fixed defaults. Most setters then post the resulting value to
' OASClientTags under a tag name picked by the first true role flag (isValueParam, isHighHighParam
' and so on), gated by CheckForNeedsPosting.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports ZalreZo.ModuleDriverInterface
Imports ZalreZo.ModuleTargets

Partial Friend Class ClassParameter

    Implements System.Runtime.Serialization.ISerializable

#Region "Fields"

#End Region
#Region "PublicProperties"

    ''' <summary>
    ''' Changing the data type can change how the stored value is scaled and which client tags
    ''' report the parameter as read-only, so the setter does far more than store the field; all of
    ''' it sits in one Try so a failure is only logged.
    ''' </summary>
    Public Property DataType As DataTypeTypes
        Get
            Return m_DataType
        End Get
        Set(value As DataTypeTypes)
            Try

                Dim DataTypeChanged As Boolean = False

                ' m_TargetParameterChanged is only ever raised here, never cleared, so a later
                ' step can see that the type changed.
                If m_DataType <> value Then
                    DataTypeChanged = True
                    m_TargetParameterChanged = True
                End If
                ' The field is stored and the DataType client tag may be posted even when the
                ' value is unchanged; everything from the DataTypeChanged check onward runs only
                ' on a real change.
                m_DataType = value

                'update 'post' the client tags
                If CheckForNeedsPosting("DataType") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".DataType", m_DataType.ToString(), m_CommonTime, True, 128 + 64)

                If DataTypeChanged = True Then

                    'set the Usegainoffset flag
                    Dim tmp_UseGainOffset As Boolean = False
                    Dim GainOffsetChange As Boolean = False
                    ' Gain/offset applies only when gain or offset differs from its neutral value
                    ' (gain 1, offset 0), the source is not Value or one of the three file
                    ' sources, and the type is a numeric or object type. Example: gain 2, offset
                    ' 0, source OPCItem, DataType SingleFloat gives True; the same parameter
                    ' switched to an array type gives False.
                    If (m_Gain <> 1 Or m_Offset <> 0) AndAlso (m_ParameterSource <> ClassParameter.ParameterSourceType.Value And m_ParameterSource <> ClassParameter.ParameterSourceType.FileBinary And m_ParameterSource <> ClassParameter.ParameterSourceType.FileText And m_ParameterSource <> ClassParameter.ParameterSourceType.FileXML) Then
                        If m_DataType = DataTypeTypes.DoubleFloat Or
                           m_DataType = DataTypeTypes.IntegerNumber Or
                           m_DataType = DataTypeTypes.LongInteger Or
                           m_DataType = DataTypeTypes.ObjectType Or
                           m_DataType = DataTypeTypes.SByteInteger Or
                           m_DataType = DataTypeTypes.ShortInteger Or
                           m_DataType = DataTypeTypes.SingleFloat Or
                           m_DataType = DataTypeTypes.UIntegerNumber Or
                           m_DataType = DataTypeTypes.ULongInteger Or
                           m_DataType = DataTypeTypes.UShortInteger Then
                            tmp_UseGainOffset = True
                        End If
                    End If
                    ' GainOffsetChange records only a flip of the flag; the rescaling further down
                    ' runs only when it flipped.
                    If tmp_UseGainOffset <> m_UseGainOffset Then GainOffsetChange = True
                    m_UseGainOffset = tmp_UseGainOffset

                    ' Value and file-backed sources hold their own value, so the stored m_Value is
                    ' resubmitted through UpdateValue as FromOther with m_CommonTime and the
                    ' actual quality.
                    If m_ParameterSource = ClassParameter.ParameterSourceType.Value Or
                        m_ParameterSource = ClassParameter.ParameterSourceType.FileBinary Or
                        m_ParameterSource = ClassParameter.ParameterSourceType.FileText Or
                        m_ParameterSource = ClassParameter.ParameterSourceType.FileXML Then

                        UpdateValue(m_Value, m_CommonTime, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)

                        If m_ParameterSource = ClassParameter.ParameterSourceType.FileBinary _
                            Or m_ParameterSource = ClassParameter.ParameterSourceType.FileText _
                            Or m_ParameterSource = ClassParameter.ParameterSourceType.FileXML Then
                            ' For file sources the file is written after UpdateValue has run,
                            ' passing m_ValueToUse and TimeStamp under the "Value" key.
                            UpdateFileValueFromParameter(m_ValueToUse, TimeStamp, "Value", True)
                        End If

                    ElseIf (m_ParameterSource = ClassParameter.ParameterSourceType.Calc Or m_ParameterSource = ClassParameter.ParameterSourceType.JSON) Then
                        ' Calc and JSON sources derive their value, so they are recomputed with
                        ' CalcRefresh instead of being rescaled here.
                        CalcRefresh()
                    Else

                        ' Remaining sources are device or broker backed; the bitmask flag is
                        ' recomputed and needs m_EnableBitmask plus the same numeric/object type
                        ' list used for gain/offset.
                        Dim tmp_UseBitMask As Boolean = False
                        If m_EnableBitmask Then
                            If m_ParameterSource <> ClassParameter.ParameterSourceType.Value And m_ParameterSource <> ClassParameter.ParameterSourceType.FileBinary And m_ParameterSource <> ClassParameter.ParameterSourceType.FileText And m_ParameterSource <> ClassParameter.ParameterSourceType.FileXML Then
                                If m_DataType = DataTypeTypes.DoubleFloat Or
                                m_DataType = DataTypeTypes.IntegerNumber Or
                                m_DataType = DataTypeTypes.LongInteger Or
                                m_DataType = DataTypeTypes.ObjectType Or
                                m_DataType = DataTypeTypes.SByteInteger Or
                                m_DataType = DataTypeTypes.ShortInteger Or
                                m_DataType = DataTypeTypes.SingleFloat Or
                                m_DataType = DataTypeTypes.UIntegerNumber Or
                                m_DataType = DataTypeTypes.ULongInteger Or
                                m_DataType = DataTypeTypes.UShortInteger Then
                                    tmp_UseBitMask = True
                                End If
                            End If
                        End If
                        m_UseBitmask = tmp_UseBitMask

                        ' Rescaling runs only when gain/offset use flipped;
                        ' m_PreviousGainOffsetUpdate records whether m_Value currently holds a
                        ' scaled value.
                        If GainOffsetChange Then
                            If m_UseGainOffset Then
                                ' If the value was already scaled it is first unscaled and then
                                ' scaled again, so it is never scaled twice. Example: m_Value 10,
                                ' gain 2, offset 5, not yet scaled gives 10*2+5 = 25 and marks it
                                ' scaled; with the mark already set, (25-5)/2 = 10 is rescaled
                                ' back to 25. If CDbl fails, m_Value and the mark are left
                                ' unchanged.
                                Try
                                    Dim dbl_TempValue As Double = CDbl(m_Value)
                                    If m_PreviousGainOffsetUpdate AndAlso m_Gain <> 0 Then
                                        dbl_TempValue = (CDbl(m_Value) - m_Offset) / m_Gain
                                    End If
                                    dbl_TempValue = (dbl_TempValue * m_Gain) + m_Offset
                                    m_PreviousGainOffsetUpdate = True
                                    m_Value = dbl_TempValue
                                Catch
                                End Try
                            Else
                                ' Turning gain/offset off reverses a previous scaling. Example: 25
                                ' with gain 2, offset 5 gives (25-5)/2 = 10. The mark is cleared
                                ' even when conversion fails.
                                If m_PreviousGainOffsetUpdate Then
                                    Try
                                        Dim dbl_TempValue As Double
                                        If m_Gain <> 0 Then dbl_TempValue = (CDbl(m_Value) - m_Offset) / m_Gain
                                        m_Value = dbl_TempValue
                                    Catch
                                    End Try
                                    m_PreviousGainOffsetUpdate = False
                                End If
                            End If
                        End If

                        ' The value is resubmitted with the last explicitly set timestamp when
                        ' there is one, otherwise with m_CommonTime.
                        If m_LastTimeStampSet Then
                            UpdateValue(m_Value, m_LastTimeStamp, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        Else
                            UpdateValue(m_Value, m_CommonTime, False, m_ActualQuality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                        End If
                    End If

                    ' A linked target parameter has its current target value resubmitted, stamped
                    ' with the current time in UTC or local time according to TimeStampIsUTC.
                    If Not m_ParameterTarget Is Nothing Then
                        If TimeStampIsUTC Then
                            UpdateTargetValue(m_ParameterTarget.m_TargetValue, Date.UtcNow, TargetQuality)
                        Else
                            UpdateTargetValue(m_ParameterTarget.m_TargetValue, Date.Now, TargetQuality)
                        End If
                    End If

                    m_CommonTime = m_CommonTime

                    ' Only the first matching role posts. Because And binds tighter than Or, the
                    ' posted flag is m_ReadOnlyValue, or a source other than Value, the three file
                    ' sources and OPCItem, or any array type. Example: source Value with DataType
                    ' ArrayDouble posts True; source OPCItem with DataType DoubleFloat posts
                    ' m_ReadOnlyValue.
                    If isValueParam Then
                        If CheckForNeedsPosting("IsReadOnly") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".IsReadOnly", m_ReadOnlyValue Or m_ParameterSource <> ClassParameter.ParameterSourceType.Value And m_ParameterSource <> ClassParameter.ParameterSourceType.FileBinary And m_ParameterSource <> ClassParameter.ParameterSourceType.FileText And m_ParameterSource <> ClassParameter.ParameterSourceType.FileXML And m_ParameterSource <> ClassParameter.ParameterSourceType.OPCItem Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 128 + 64)
                    ElseIf isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmIsReadOnly") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmIsReadOnly", m_ReadOnlyValue Or m_ParameterSource <> ClassParameter.ParameterSourceType.Value And m_ParameterSource <> ClassParameter.ParameterSourceType.FileBinary And m_ParameterSource <> ClassParameter.ParameterSourceType.FileText And m_ParameterSource <> ClassParameter.ParameterSourceType.FileXML And m_ParameterSource <> ClassParameter.ParameterSourceType.OPCItem Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 128 + 64)
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmIsReadOnly") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmIsReadOnly", m_ReadOnlyValue Or m_ParameterSource <> ClassParameter.ParameterSourceType.Value And m_ParameterSource <> ClassParameter.ParameterSourceType.FileBinary And m_ParameterSource <> ClassParameter.ParameterSourceType.FileText And m_ParameterSource <> ClassParameter.ParameterSourceType.FileXML And m_ParameterSource <> ClassParameter.ParameterSourceType.OPCItem Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 128 + 64)
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmIsReadOnly") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmIsReadOnly", m_ReadOnlyValue Or m_ParameterSource <> ClassParameter.ParameterSourceType.Value And m_ParameterSource <> ClassParameter.ParameterSourceType.FileBinary And m_ParameterSource <> ClassParameter.ParameterSourceType.FileText And m_ParameterSource <> ClassParameter.ParameterSourceType.FileXML And m_ParameterSource <> ClassParameter.ParameterSourceType.OPCItem Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 128 + 64)
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmIsReadOnly") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmIsReadOnly", m_ReadOnlyValue Or m_ParameterSource <> ClassParameter.ParameterSourceType.Value And m_ParameterSource <> ClassParameter.ParameterSourceType.FileBinary And m_ParameterSource <> ClassParameter.ParameterSourceType.FileText And m_ParameterSource <> ClassParameter.ParameterSourceType.FileXML And m_ParameterSource <> ClassParameter.ParameterSourceType.OPCItem Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 128 + 64)
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmIsReadOnly") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmIsReadOnly", m_ReadOnlyValue Or m_ParameterSource <> ClassParameter.ParameterSourceType.Value And m_ParameterSource <> ClassParameter.ParameterSourceType.FileBinary And m_ParameterSource <> ClassParameter.ParameterSourceType.FileText And m_ParameterSource <> ClassParameter.ParameterSourceType.FileXML And m_ParameterSource <> ClassParameter.ParameterSourceType.OPCItem Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 128 + 64)
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmIsReadOnly") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmIsReadOnly", m_ReadOnlyValue Or m_ParameterSource <> ClassParameter.ParameterSourceType.Value And m_ParameterSource <> ClassParameter.ParameterSourceType.FileBinary And m_ParameterSource <> ClassParameter.ParameterSourceType.FileText And m_ParameterSource <> ClassParameter.ParameterSourceType.FileXML And m_ParameterSource <> ClassParameter.ParameterSourceType.OPCItem Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 128 + 64)
                    End If
                    ' The write-only tag exists only for the value role and posts the raw
                    ' m_WriteOnlyValue, not the source-filtered IsWriteOnly property.
                    If isValueParam Then If CheckForNeedsPosting("IsWriteOnly") Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".IsWriteOnly", m_WriteOnlyValue, m_CommonTime, True, 128 + 64)
                    ' HostTagChanged runs only when GetSpBTopic returns a non-empty string.
                    If GetSpBTopic() <> "" Then
                        HostTagChanged()
                    End If
                End If
            Catch ex As Exception
                ' Steps completed before an exception, including the new m_DataType, stay in
                ' effect; the error is logged only when m_LogErrors is set.
                If m_LogErrors Then LogError("ClassParameter: DataType: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

#End Region
#Region "OPC Item Properties"

    ''' <summary>
    ''' The getter returns "" when no OPC item object exists. The setter writes through to an
    ''' existing object even for "", but creates a new object only for a non-empty item name.
    ''' </summary>
    Public Property OPCItem As String
        Get
            If m_ParameterOPCItem Is Nothing Then Return ""
            Return m_ParameterOPCItem.m_OPCItem
        End Get
        Set(ByVal value As String)
            ' The posted value is read back from the object, so "" is posted when no object exists
            ' or none was created.
            Dim opcitemvalue As String = ""
            If Not m_ParameterOPCItem Is Nothing Then
                m_ParameterOPCItem.m_OPCItem = value
                opcitemvalue = m_ParameterOPCItem.m_OPCItem
            ElseIf value <> "" Then
                m_ParameterOPCItem = New ClassParameterOPCItem(value, "", 1, False, Nothing, True, False, "", False, "", False, Nothing)
                opcitemvalue = m_ParameterOPCItem.m_OPCItem
            End If

            ' Each role has its own client tag name for the OPC item; the checks run in a fixed
            ' order and nothing is posted when no role flag is set.
            If isValueParam Then
                If CheckForNeedsPosting("OPCItem") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".OPCItem", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCItem") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmOPCItem", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCItem") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmOPCItem", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCItem") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmOPCItem", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCItem") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmOPCItem", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCItem") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmOPCItem", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCItem") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmOPCItem", opcitemvalue, m_CommonTime, True, 128 + 64)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The access path follows the same lazy-creation rule as OPCItem but is never posted to client
    ''' tags.
    ''' </summary>
    Public Property OPCAccessPath As String
        Get
            If m_ParameterOPCItem Is Nothing Then Return ""
            Return m_ParameterOPCItem.m_OPCAccessPath
        End Get
        Set(ByVal value As String)
            If Not m_ParameterOPCItem Is Nothing Then
                m_ParameterOPCItem.m_OPCAccessPath = value
            ElseIf value <> "" Then
                m_ParameterOPCItem = New ClassParameterOPCItem("", value, 1, False, Nothing, True, False, "", False, "", False, Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter reports 1 when no object exists, and 1 is the value that does not trigger
    ''' creation in the setter.
    ''' </summary>
    Public Property OPCUpdateRate As Double
        Get
            If m_ParameterOPCItem Is Nothing Then Return 1
            Return m_ParameterOPCItem.m_OPCUpdateRate
        End Get
        Set(ByVal value As Double)
            ' Rates are capped at 200000 with no lower bound. Example: 500000 is stored as 200000,
            ' while 0 or a negative rate passes through unchanged.
            If value > 200000 Then value = 200000

            If Not m_ParameterOPCItem Is Nothing Then
                m_ParameterOPCItem.m_OPCUpdateRate = value
            ElseIf value <> 1 Then
                m_ParameterOPCItem = New ClassParameterOPCItem("", "", value, False, Nothing, True, False, "", False, "", False, Nothing)
            End If

            ' The posted rate comes from the object when there is one, otherwise it is the default
            ' 1.
            Dim opcitemvalue As Double = 1
            If Not m_ParameterOPCItem Is Nothing Then
                opcitemvalue = m_ParameterOPCItem.m_OPCUpdateRate
            End If

            If isValueParam Then
                If CheckForNeedsPosting("OPCUpdateRate") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".OPCUpdateRate", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCUpdateRate") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmOPCUpdateRate", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCUpdateRate") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmOPCUpdateRate", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCUpdateRate") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmOPCUpdateRate", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCUpdateRate") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmOPCUpdateRate", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCUpdateRate") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmOPCUpdateRate", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCUpdateRate") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmOPCUpdateRate", opcitemvalue, m_CommonTime, True, 128 + 64)
            End If
        End Set
    End Property

    ''' <summary>
    ''' When device read is enabled and a device read tag is set, -1 is returned in place of the
    ''' configured update rate; with no OPC item object the result is 1.
    ''' </summary>
    Public ReadOnly Property ActualOPCUpdateRate As Double
        Get
            If m_ParameterOPCItem Is Nothing Then Return 1
            If m_ParameterOPCItem.m_EnableDeviceRead And m_ParameterOPCItem.m_DeviceReadTag <> "" Then Return -1
            Return m_ParameterOPCItem.m_OPCUpdateRate
        End Get
    End Property

    ''' <summary>
    ''' Applies the same rule to the driver interface tag: 1 when absent, -1 when device read is
    ''' enabled with a non-empty read tag, otherwise its polling rate.
    ''' </summary>
    Public ReadOnly Property ActualDriverInterfacePollingRate As Double
        Get
            If m_ParameterDriverInterfaceTag Is Nothing Then Return 1
            If m_ParameterDriverInterfaceTag.m_EnableDeviceRead And m_ParameterDriverInterfaceTag.m_DeviceReadTag <> "" Then Return -1
            Return m_ParameterDriverInterfaceTag.m_PollingRate
        End Get
    End Property

    ''' <summary>
    ''' Only assigning True creates the OPC item object; False leaves a missing object missing, and
    ''' the getter then reads as False.
    ''' </summary>
    Public Property OPCEnumerated As Boolean
        Get
            If m_ParameterOPCItem Is Nothing Then Return False
            Return m_ParameterOPCItem.m_OPCEnumerated
        End Get
        Set(ByVal value As Boolean)
            If Not m_ParameterOPCItem Is Nothing Then
                m_ParameterOPCItem.m_OPCEnumerated = value
            Else
                If value Then m_ParameterOPCItem = New ClassParameterOPCItem("", "", 1, value, Nothing, True, False, "", False, "", False, Nothing)
            End If

            Dim opcitemvalue As Boolean = False
            If m_ParameterOPCItem Is Nothing Then
                opcitemvalue = False
            Else
                opcitemvalue = m_ParameterOPCItem.m_OPCEnumerated
            End If

            ' Enumeration settings are posted only for the value role.
            If isValueParam Then
                If CheckForNeedsPosting("OPCEnumerate") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".OPCEnumerate", opcitemvalue, m_CommonTime, True, 128 + 64)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter returns an empty array when no object exists, but returns whatever the object
    ''' holds, possibly Nothing, when one does.
    ''' </summary>
    Public Property OPCEnumeratedValues As String()
        Get
            If m_ParameterOPCItem Is Nothing Then Return Array.Empty(Of String)()
            Return m_ParameterOPCItem.m_OPCEnumeratedValues
        End Get
        Set(ByVal value As String())
            ' Assigning Nothing to an existing object stores Nothing there; the object is created
            ' only for a non-Nothing array.
            If Not m_ParameterOPCItem Is Nothing Then
                m_ParameterOPCItem.m_OPCEnumeratedValues = value
            ElseIf Not value Is Nothing Then
                m_ParameterOPCItem = New ClassParameterOPCItem("", "", 1, False, value, True, False, "", False, "", False, Nothing)
            End If

            ' Values are posted as one pipe-separated string with no trailing separator. Example:
            ' {"Off","On"} posts "Off|On"; an empty or Nothing array posts "".
            Dim opcitemvalue As String = ""
            If m_ParameterOPCItem Is Nothing Then
                opcitemvalue = ""
            ElseIf Not m_ParameterOPCItem.m_OPCEnumeratedValues Is Nothing Then
                Dim AddSeparator As Boolean = False
                For Each EnumeratedValue As String In m_ParameterOPCItem.m_OPCEnumeratedValues
                    If AddSeparator Then opcitemvalue &= "|"
                    opcitemvalue &= EnumeratedValue
                    AddSeparator = True
                Next
            End If

            If isValueParam Then
                If CheckForNeedsPosting("OPCEnumerateStrings") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".OPCEnumerateStrings", opcitemvalue, m_CommonTime, True, 128 + 64)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The flag defaults to False; only True creates the object, passing True as the constructor's
    ''' eleventh argument.
    ''' </summary>
    Public Property UseEnumeratedIndex As Boolean
        Get
            If m_ParameterOPCItem Is Nothing Then Return False
            Return m_ParameterOPCItem.m_UseEnumeratedIndex
        End Get
        Set(ByVal value As Boolean)
            If Not m_ParameterOPCItem Is Nothing Then
                m_ParameterOPCItem.m_UseEnumeratedIndex = value
            Else
                If value Then m_ParameterOPCItem = New ClassParameterOPCItem("", "", 1, False, Nothing, True, False, "", False, "", True, Nothing)
            End If

            Dim opcitemvalue As Boolean = False
            If m_ParameterOPCItem Is Nothing Then
                opcitemvalue = False
            Else
                opcitemvalue = m_ParameterOPCItem.m_UseEnumeratedIndex
            End If

            If isValueParam Then
                If CheckForNeedsPosting("UseEnumeratedIndex") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".UseEnumeratedIndex", opcitemvalue, m_CommonTime, True, 128 + 64)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Index lists follow the same lazy-creation and Nothing rules as OPCEnumeratedValues.
    ''' </summary>
    Public Property EnumeratedIndex As Integer()
        Get
            If m_ParameterOPCItem Is Nothing Then Return Array.Empty(Of Integer)()
            Return m_ParameterOPCItem.m_EnumeratedIndex
        End Get
        Set(ByVal value As Integer())
            If Not m_ParameterOPCItem Is Nothing Then
                m_ParameterOPCItem.m_EnumeratedIndex = value
            ElseIf Not value Is Nothing Then
                m_ParameterOPCItem = New ClassParameterOPCItem("", "", 1, False, Nothing, True, False, "", False, "", False, value)
            End If

            ' Indices are posted as pipe-joined text. Example: {0, 2, 5} posts "0|2|5".
            Dim opcitemvalue As String = ""
            If m_ParameterOPCItem Is Nothing Then
                opcitemvalue = ""
            ElseIf Not m_ParameterOPCItem.m_EnumeratedIndex Is Nothing Then
                Dim AddSeparator As Boolean = False
                For Each IndexValue As Integer In m_ParameterOPCItem.m_EnumeratedIndex
                    If AddSeparator Then opcitemvalue &= "|"
                    opcitemvalue &= IndexValue.ToString()
                    AddSeparator = True
                Next
            End If

            If isValueParam Then
                If CheckForNeedsPosting("EnumeratedIndex") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".EnumeratedIndex", opcitemvalue, m_CommonTime, True, 128 + 64)
            End If
        End Set
    End Property

    ''' <summary>
    ''' This flag defaults to True, so, unlike the other flags, only assigning False creates the
    ''' object, passing the value as the sixth constructor argument.
    ''' </summary>
    Public Property KeepOPCItemOnScan As Boolean
        Get
            If m_ParameterOPCItem Is Nothing Then Return True
            Return m_ParameterOPCItem.m_KeepOPCItemOnScan
        End Get
        Set(ByVal value As Boolean)
            If Not m_ParameterOPCItem Is Nothing Then
                m_ParameterOPCItem.m_KeepOPCItemOnScan = value
            Else
                If Not value Then m_ParameterOPCItem = New ClassParameterOPCItem("", "", 1, False, Nothing, value, False, "", False, "", False, Nothing)
            End If

            ' Posting starts from the default True so that a missing object still reports True.
            Dim opcitemvalue As Boolean = True
            If m_ParameterOPCItem Is Nothing Then
                opcitemvalue = True
            Else
                opcitemvalue = m_ParameterOPCItem.m_KeepOPCItemOnScan
            End If

            If isValueParam Then
                If CheckForNeedsPosting("OPCItemKeepOnScan") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".OPCItemKeepOnScan", opcitemvalue, m_CommonTime, True, 128 + 64)
            End If
        End Set
    End Property

    Public ReadOnly Property OPCQuality As Integer
        Get
            Return m_OPCQuality
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean
        Get
            Return m_ReadOnlyValue
        End Get
    End Property

    ''' <summary>
    ''' Write-only applies only to the AWSIoTGateway, AzureIoT, MQTT, SparkplugB and Kafka sources.
    ''' Example: m_WriteOnlyValue True with source MQTT gives True; with source Value it gives
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsWriteOnly As Boolean
        Get
            Return m_WriteOnlyValue And (m_ParameterSource = ClassParameter.ParameterSourceType.AWSIoTGateway Or
                                         m_ParameterSource = ClassParameter.ParameterSourceType.AzureIoT Or
                                         m_ParameterSource = ClassParameter.ParameterSourceType.MQTT Or
                                         m_ParameterSource = ClassParameter.ParameterSourceType.SparkplugB Or
                                         m_ParameterSource = ClassParameter.ParameterSourceType.Kafka)
        End Get
    End Property

    Public ReadOnly Property AlarmActive As Boolean
        Get
            Return m_AlarmActive
        End Get
    End Property

    Public ReadOnly Property AlarmAcknowledged As Boolean
        Get
            Return m_AlarmAcknowledged
        End Get
    End Property

    ''' <summary>
    ''' The device read tag is read by ActualOPCUpdateRate, where a non-empty tag together with
    ''' enabled device read replaces the rate with -1.
    ''' </summary>
    Public Property DeviceReadTag As String
        Get
            If m_ParameterOPCItem Is Nothing Then Return ""
            Return m_ParameterOPCItem.m_DeviceReadTag
        End Get
        Set(ByVal value As String)
            If Not m_ParameterOPCItem Is Nothing Then
                m_ParameterOPCItem.m_DeviceReadTag = value
            ElseIf value <> "" Then
                m_ParameterOPCItem = New ClassParameterOPCItem("", "", 1, False, Nothing, True, False, value, False, "", False, Nothing)
            End If

            ' The posted value is read back from the object, so "" is posted when no object
            ' exists.
            Dim opcitemvalue As String = ""
            If m_ParameterOPCItem Is Nothing Then
                opcitemvalue = ""
            Else
                opcitemvalue = m_ParameterOPCItem.m_DeviceReadTag
            End If

            ' Like OPCItem and OPCUpdateRate, the device read tag is posted for whichever role
            ' flag matches first, each role under its own tag name.
            If isValueParam Then
                If CheckForNeedsPosting("OPCDeviceReadTag") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".OPCDeviceReadTag", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmOPCDeviceReadTag") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighHighAlarmOPCDeviceReadTag", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmOPCDeviceReadTag") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".HighAlarmOPCDeviceReadTag", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmOPCDeviceReadTag") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowAlarmOPCDeviceReadTag", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmOPCDeviceReadTag") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".LowLowAlarmOPCDeviceReadTag", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmOPCDeviceReadTag") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".DigitalAlarmOPCDeviceReadTag", opcitemvalue, m_CommonTime, True, 128 + 64)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmOPCDeviceReadTag") = True Then OASClientTags.UpdateClientTagData(m_FullTagPath + ".ROCAlarmOPCDeviceReadTag", opcitemvalue, m_CommonTime, True, 128 + 64)
            End If
        End Set
    End Property

#End Region

End Class
