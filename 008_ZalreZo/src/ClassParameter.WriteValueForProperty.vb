Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Reflection

Partial Friend Class ClassParameter

#Region "Write Value For Property"

    ''' <summary>
    ''' Client tag property names (the names localUpdateClientTagData posts, alarm ones with their
    ''' limit prefix stripped) that differ from the parameter property they stand for. Any other
    ''' name is the property's own name, as the CSV import and the tag parameter getter use it.
    ''' </summary>
    Private Shared ReadOnly s_ClientPropertyNames As New Dictionary(Of String, String) From {
        {"Description", "Desc"}, {"Text", "Desc"}, {"TrendPoint", "IsTrendPoint"}, {"DataSource", "ParameterSource"},
        {"Tag", "TagClientItem"}, {"UDPClientTag", "UDPClientItem"}, {"SourceWhenBad", "SourceValuesOnBadQuality"},
        {"DefaultValueWhenBad", "DefaultValue"}, {"DefaultValueDataTypeWhenBad", "DefaultValueType"},
        {"OverrideOPCQualityWhenBad", "OverrideOPCQualityOnBadQuality"}, {"OPCItemKeepOnScan", "KeepOPCItemOnScan"},
        {"OPCDeviceRead", "EnableDeviceRead"}, {"OPCDeviceReadTag", "DeviceReadTag"}, {"ABAddress", "ABLogixAddress"},
        {"OPCEnumerate", "OPCEnumerated"}, {"OPCEnumerateStrings", "OPCEnumeratedValues"}, {"TargetEnableOPCItem", "TargetEnable"},
        {"TargetFloatDeadband", "TargetDeadband"}, {"TimeOnAndCountsEnable", "TimeOnAndCountEnable"},
        {"TimeOnAndCountsDailyResetHour", "TimeOnAndCountCurrentDayResetHour"}, {"TimeOnAndCountsDailyResetMinute", "TimeOnAndCountCurrentDayResetMinute"},
        {"TimeOnAndCountsPeriod1", "TimeOnAndCountPeriod1Minutes"}, {"TimeOnAndCountsPeriod2", "TimeOnAndCountPeriod2Minutes"},
        {"TimeOnAndCountsResetEnable", "ResetTimeOnAndCount"}, {"TimeOnAndCountsResetTag", "ResetTimeOnAndCountTag"},
        {"AcknowledgeAlarmsEnable", "EnableAlarmAck"}, {"AcknowledgeAlarmsGroups", "AlarmAckGroups"},
        {"Enable", "AlarmEnable"}, {"Group", "AlarmGroup"}, {"Priority", "AlarmPriority"}, {"Deadband", "AlarmDeadband"},
        {"TimeDelay", "AlarmDelayTime"}, {"SampleRate", "AlarmDelayTime"}, {"DynamicAlarmText", "SetAlarmText"},
        {"DynamicAlarmTextTag", "SetAlarmTextTag"}, {"DynamicAlarmTextCalculation", "SetAlarmTextCalculation"},
        {"EnableWithTag", "AlarmEnableWithTag"}, {"EnableTag", "AlarmEnableTag"}, {"TimeStampOffset", "TimeStampOffsetHours"},
        {"DateRangeDisableStartString", "DateRangeDisableStart"}, {"DateRangeDisableEndString", "DateRangeDisableEnd"}}

    Private Shared ReadOnly s_AlarmPrefixes As String() = {"HighHighAlarm", "HighAlarm", "LowLowAlarm", "LowAlarm", "DigitalAlarm", "ROCAlarm"}

    ''' <summary>
    ''' The texts the getter gives for data types and sources that are not the member's name. "System"
    ''' is any system counter: the counter (ParameterSourceSystem) that follows it picks which.
    ''' </summary>
    Private Shared ReadOnly s_EnumTexts As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
        {"Float", DataTypeTypes.DoubleFloat}, {"Integer", DataTypeTypes.IntegerNumber}, {"Discrete", DataTypeTypes.LogicalDiscrete},
        {"Text", DataTypeTypes.TextString}, {"Single", DataTypeTypes.SingleFloat}, {"SByte", DataTypeTypes.SByteInteger},
        {"Byte", DataTypeTypes.ByteInteger}, {"Short", DataTypeTypes.ShortInteger}, {"UShort", DataTypeTypes.UShortInteger},
        {"UInteger", DataTypeTypes.UIntegerNumber}, {"Long", DataTypeTypes.LongInteger}, {"ULong", DataTypeTypes.ULongInteger},
        {"String", DataTypeTypes.TextString}, {"Calculation", ParameterSourceType.Calc}, {"PostiveOnly", ROCAlarmTypes.PositiveOnly},
        {"System", ParameterSourceType.SysCPUPercent}}

    ''' <summary>The prefix of the members whose name the getter gives without it ("Int32", "String").</summary>
    Private Shared ReadOnly s_EnumPrefixes As New Dictionary(Of Type, String) From {
        {GetType(ClassParameterSiemensTag.SiemensDataTypes), "SiemensDataType_"}, {GetType(ClassParameterOPCUATag.IdTypes), "IdType"}}

    Private Shared ReadOnly s_Properties As New ConcurrentDictionary(Of String, PropertyInfo)

    ''' <summary>
    ''' Sets one property of this parameter by name: a client tag property name as written to
    ''' the tag ("Description", "HighHighAlarmEnable", "AlarmsDateRangeDisableStart"…) or the
    ''' property's own name as the CSV import gives it ("Desc", "AlarmEnable"). Text values are
    ''' taken the way the tag parameter getter gives them back ("Float", "True", enum names).
    ''' Acknowledge, LatchReset, TimeOnAndCountsReset and Quality_ResetCountsAndTime act when
    ''' written True. Returns "" when set, else the reason.
    ''' </summary>
    Friend Function WriteValueForProperty(ByVal PropertyName As String, ByVal Value As Object, ByVal ValueTime As DateTime) As String
        Try
            Dim Name As String = PropertyName
            If Name.StartsWith("Alarms", StringComparison.Ordinal) AndAlso Name.Contains("RangeDisable") Then Name = Name.Substring(6)
            If Name <> "ROCAlarmType" AndAlso Not Name.StartsWith("DigitalAlarmTextAppend", StringComparison.Ordinal) Then
                For Each Prefix As String In s_AlarmPrefixes
                    If Name.StartsWith(Prefix, StringComparison.Ordinal) AndAlso Name.Length > Prefix.Length Then
                        Name = Name.Substring(Prefix.Length)
                        Exit For
                    End If
                Next
            End If

            Select Case Name
                Case "Acknowledge"
                    If ToBooleanValue(Value) Then OASAlarms.AlarmIdToAcknowledge(m_FullTagPath & AlarmIDSuffix())
                    Return ""
                Case "LatchReset"
                    If ToBooleanValue(Value) AndAlso m_ParentTag IsNot Nothing Then m_ParentTag.ProcessAlarms(ValueTime, m_ParameterType.Replace("AlarmLimit", "Alarm") & "LatchReset")
                    Return ""
                Case "TimeOnAndCountsReset"
                    If ToBooleanValue(Value) Then TimeOnAndCountReset()
                    Return ""
                Case "Quality_ResetCountsAndTime"
                    If ToBooleanValue(Value) Then ResetQualityStats()
                    Return ""
            End Select

            Dim Mapped As String = Nothing
            If s_ClientPropertyNames.TryGetValue(Name, Mapped) Then Name = Mapped
            ' A UDI source is named by its driver type ("UDI HandDrv"), as the CSV export writes it.
            If Name = "ParameterSource" AndAlso TypeOf Value Is String AndAlso CStr(Value).StartsWith("UDI ", StringComparison.Ordinal) Then
                UDIType = CStr(Value)
                Value = ParameterSourceType.UDI
            End If

            Dim Target As PropertyInfo = s_Properties.GetOrAdd(Name, Function(Key) GetType(ClassParameter).GetProperty(Key, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic))
            If Target Is Nothing OrElse Not Target.CanWrite OrElse Target.GetIndexParameters.Length > 0 Then
                Return "Property " & PropertyName & " cannot be set"
            End If

            Target.SetValue(Me, ConvertForProperty(Value, Target.PropertyType))
            Return ""

        Catch ex As Exception
            Dim Reason As Exception = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: WriteValueForProperty: " & m_FullTagPath & " " & PropertyName & ": " & Reason.Message)
            Return "Property " & PropertyName & " could not be set: " & Reason.Message
        End Try
    End Function

    ''' <summary>The alarm ID suffix ClassTag.ProcessAlarms gives this limit's alarms.</summary>
    Private Function AlarmIDSuffix() As String
        Select Case m_ParameterType
            Case "HighHighAlarmLimit" : Return "_HiHi"
            Case "HighAlarmLimit" : Return "_Hi"
            Case "LowAlarmLimit" : Return "_Lo"
            Case "LowLowAlarmLimit" : Return "_LoLo"
            Case "DigitalAlarmLimit" : Return "_Dig"
            Case "ROCAlarmLimit" : Return "_ROC"
        End Select
        Return ""
    End Function

    Private Shared Function ToBooleanValue(ByVal Value As Object) As Boolean
        If Value Is Nothing Then Return False
        Dim Text As String = TryCast(Value, String)
        If Text IsNot Nothing Then
            Text = Text.Trim
            If Text = "" Then Return False
            Dim Number As Double
            If Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Number) Then Return Number <> 0
            Return Boolean.Parse(Text)
        End If
        Return Convert.ToBoolean(Value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Value as the property's type: enums by member name (spaces for "_x_", prefix left out as the
    ''' getter gives it), getter text or number, Booleans from
    ''' True/False or numbers, numbers and dates from invariant text first. Object properties take
    ''' the value as given; Nothing gives "" for text and leaves other types to fail.
    ''' </summary>
    Private Shared Function ConvertForProperty(ByVal Value As Object, ByVal TargetType As Type) As Object
        If TargetType Is GetType(Object) Then Return Value
        If Value Is Nothing Then
            If TargetType Is GetType(String) Then Return ""
            Throw New InvalidCastException("No value given")
        End If
        If TargetType.IsInstanceOfType(Value) Then Return Value

        Dim Text As String = TryCast(Value, String)
        If TargetType Is GetType(String) Then Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        If TargetType Is GetType(Boolean) Then Return ToBooleanValue(Value)

        If TargetType.IsEnum Then
            If Text IsNot Nothing Then
                Text = Text.Trim
                Dim Known As Object = Nothing
                If s_EnumTexts.TryGetValue(Text, Known) AndAlso Known.GetType Is TargetType Then Return Known
                Dim Number As Long
                If Long.TryParse(Text, NumberStyles.Integer, CultureInfo.InvariantCulture, Number) Then Return [Enum].ToObject(TargetType, Number)
                Text = ClassDriverInterface.EnumMemberName(Text)
                Dim Prefix As String = Nothing
                If s_EnumPrefixes.TryGetValue(TargetType, Prefix) AndAlso Not Text.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then Text = Prefix & Text
                Return [Enum].Parse(TargetType, Text, True)
            End If
            Return [Enum].ToObject(TargetType, Convert.ToInt64(Value, CultureInfo.InvariantCulture))
        End If

        If Text IsNot Nothing Then
            Text = Text.Trim
            If TargetType Is GetType(DateTime) Then
                Dim Parsed As DateTime
                If DateTime.TryParse(Text, CultureInfo.InvariantCulture, DateTimeStyles.None, Parsed) Then Return Parsed
                Return DateTime.Parse(Text, CultureInfo.CurrentCulture)
            End If
            Try
                Return Convert.ChangeType(Text, TargetType, CultureInfo.InvariantCulture)
            Catch ex As FormatException
                Return Convert.ChangeType(Text, TargetType, CultureInfo.CurrentCulture)
            End Try
        End If

        Return Convert.ChangeType(Value, TargetType, CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
