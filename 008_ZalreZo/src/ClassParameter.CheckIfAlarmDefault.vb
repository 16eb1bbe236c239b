' Decides whether a parameter's configuration still matches a fixed set of default values, and
' checks whether a name appears in the parameter's client-item set. CheckIfAlarmDefault compares
' top-level fields and optional nested settings against expected defaults, returning False at the
' first difference. The expected stored value depends on m_ParameterType, and the expected alarm
' delay depends on isROCParam. Any exception during the check yields False. CheckForNeedsPosting
' only reads m_ClientItemsHashSet and changes no state.
Imports System.Runtime.Serialization

Partial Class ClassParameter
    Implements ISerializable


    ''' <summary>
    ''' Read-only check that returns True only when every tested field holds its default. Fields are
    ''' tested in sequence and the first mismatch returns False, so the remaining fields are not
    ''' examined.
    ''' </summary>
    Friend Function CheckIfAlarmDefault() As Boolean
        Try
            If m_Desc <> "" Then Return False
            If m_ParameterSource <> ParameterSourceType.Value Then Return False
            ' A nested settings object that is Nothing is skipped entirely, so a missing
            ' sub-configuration counts as default rather than as a difference.
            If m_ParameterSNMPTag IsNot Nothing Then
                If m_ParameterSNMPTag.m_SNMPOid <> "" Then Return False
                If m_ParameterSNMPTag.m_SNMPWriteType <> SNMPValueTypes.Auto Then Return False
            End If
            If m_ParameteroBIXTag IsNot Nothing Then
                If Not m_ParameteroBIXTag.IsDefault Then Return False
            End If
            If m_ParameterOPCItem IsNot Nothing Then
                If m_ParameterOPCItem.m_OPCItem <> "" Then Return False
                If m_ParameterOPCItem.m_OPCAccessPath <> "" Then Return False
                ' The default update rate is 1.0 and is compared exactly, so a value such as 1.5
                ' returns False.
                If m_ParameterOPCItem.m_OPCUpdateRate <> 1.0 Then Return False
                If m_ParameterOPCItem.m_EnableDeviceRead Then Return False
                If m_ParameterOPCItem.m_DeviceReadTag <> "" Then Return False
                If m_ParameterOPCItem.m_OPCEnableComm Then Return False
                If m_ParameterOPCItem.m_OPCEnableCommTag <> "" Then Return False
            End If
            If m_TagClientItem <> "" Then Return False
            If m_DriverInterface <> "" Then Return False
            If m_UDPClientItem <> "" Then Return False
            If m_KafkaTopic <> "" Then Return False
            If m_IsTrendPoint = True Then Return False
            If m_ParameterAlarm IsNot Nothing Then
                If m_ParameterAlarm.m_AlarmEnable Then Return False
                If m_ParameterAlarm.m_LatchEnable Then Return False
                If m_ParameterAlarm.m_LogAsEvent Then Return False
                If m_ParameterAlarm.m_SetAlarmText <> SetAlarmTextTypes.None Then Return False
                If m_ParameterAlarm.m_SetAlarmTextTag <> "" Then Return False
                If m_ParameterAlarm.m_SetAlarmTextCalculation <> "" Then Return False
                If m_ParameterAlarm.m_DigitalAlarmTextAppendTrue <> "" Then Return False
                If m_ParameterAlarm.m_DigitalAlarmTextAppendFalse <> "" Then Return False
                If m_ParameterAlarm.m_AlarmPriority <> AlarmPriorityTypes.None Then Return False
                If m_ParameterAlarm.m_AlarmGroup <> "" Then Return False
                If m_ParameterAlarm.m_ROCAlarmType <> ROCAlarmTypes.NegativeAndPositive Then Return False
                ' The default delay depends on isROCParam: 3600 when it is True and 0 otherwise.
                ' For example, a ROC parameter with a delay of 0 returns False.
                If isROCParam Then
                    If m_ParameterAlarm.m_AlarmDelayTime <> 3600 Then Return False
                Else
                    If m_ParameterAlarm.m_AlarmDelayTime <> 0 Then Return False
                End If
                If m_ParameterAlarm.m_AlarmDeadband <> 0.0 Then Return False
                If m_ParameterAlarm.m_DailyTimeRangeDisable Then Return False
                If m_ParameterAlarm.m_DailyTimeRangeDisableStartHour <> 0 Then Return False
                If m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute <> 0 Then Return False
                If m_ParameterAlarm.m_DailyTimeRangeDisableEndHour <> 0 Then Return False
                If m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute <> 0 Then Return False
                If m_ParameterAlarm.m_DateRangeDisable Then Return False
                ' New DateTime is DateTime.MinValue, so setting any real start or end date makes
                ' the parameter non-default.
                If m_ParameterAlarm.m_DateRangeDisableStart <> New DateTime Then Return False
                If m_ParameterAlarm.m_DateRangeDisableEnd <> New DateTime Then Return False
                If m_ParameterAlarm.m_AlarmEnableWithTag Then Return False
                If m_ParameterAlarm.m_AlarmEnableTag <> "" Then Return False
                If m_ParameterAlarm.m_AlarmEnableWithTagOnFalse Then Return False
            End If
            If m_ParameterTimeOnAndCount IsNot Nothing Then
                If m_ParameterTimeOnAndCount.m_ResetTimeOnAndCount Then Return False
                If m_ParameterTimeOnAndCount.m_ResetTimeOnAndCountTag <> "" Then Return False
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable Then Return False
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetHour <> 0 Then Return False
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetMinute <> 0 Then Return False
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod1Minutes <> 0.0 Then Return False
                If m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod2Minutes <> 0.0 Then Return False
            End If
            If m_Units <> "" Then Return False
            If m_Document <> "" Then Return False
            If m_TagID <> "" Then Return False
            If m_Calculation <> "" Then Return False
            ' This inner Try handles values that cannot be converted: a Value such as "abc"
            ' returns False here without logging, unlike failures caught by the outer handler.
            Try
                ' The default stored value depends on the parameter type. For example, a
                ' HighAlarmLimit whose Value is "80" converts to 80.0 and passes, while "81"
                ' returns False. Types not listed here skip the value check.
                Select Case m_ParameterType
                    Case "HighHighAlarmLimit"
                        If Not Convert.ToDouble(Me.Value) = 100 Then Return False
                    Case "HighAlarmLimit"
                        If Not Convert.ToDouble(Me.Value) = 80 Then Return False
                    Case "LowAlarmLimit"
                        If Not Convert.ToDouble(Me.Value) = 20 Then Return False
                    Case "LowLowAlarmLimit"
                        If Not Convert.ToDouble(Me.Value) = 0 Then Return False
                    Case "DigitalAlarmLimit"
                        ' For DigitalAlarmLimit the default is True, so a Value that converts to
                        ' False returns False.
                        If Not Convert.ToBoolean(Me.Value) Then Return False
                    Case "ROCAlarmLimit"
                        If Convert.ToDouble(Me.Value) <> 100 Then Return False
                End Select
            Catch ex As Exception
                Return False
            End Try
            ' This check runs after the value check, so a parameter with a non-default value never
            ' reaches it.
            If m_SourceValuesOnBadQuality <> ValuesOnBadQualityTypes.NormalBadQuality Then Return False
            If m_DefaultValueType <> DataTypeTypes.DoubleFloat Then Return False
            Return True
        Catch ex As Exception
            ' Errors are written to the log only when FENREVELLogs.m_LogErrors is set, but the
            ' method returns False in both cases.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: CheckIfAlarmDefault: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the set exists and contains the given name. A Nothing set returns
    ''' False instead of throwing.
    ''' </summary>
    Private Function CheckForNeedsPosting(parameterNameToCheck As String) As Boolean
        If Me.m_ClientItemsHashSet Is Nothing Then Return False
        If Me.m_ClientItemsHashSet.Contains(parameterNameToCheck) Then Return True
        Return False
    End Function

End Class
