' Evaluates a tag's rate-of-change alarm and routes alarm acknowledgement, delay-timer and
' active-state updates to the matching limit object. CheckForROCExecute is called with sample
' times. The first good sample sets a baseline. Later calls compare the current value against that
' baseline once per delay window and call ProcessAlarms when the alarm state changes. The three
' Set methods share one suffix mapping, where both the plain and "_Event" forms of a suffix reach
' the same limit. HasROC and HasAnAlarmLimit report which limits are configured.
Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports NModbus
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports EvviRen
Imports BrateRa
Imports BrilaRel
Imports ProtoBuf


Friend Partial Class ClassTag

    ''' <summary>
    ''' The baseline value, next due time and in-alarm flag persist in fields between calls. Samples
    ''' that arrive between due times are ignored, so only one comparison happens per AlarmDelayTime
    ''' window.
    ''' </summary>
    Friend Sub CheckForROCExecute(ByVal DateValue As DateTime)
        Try

            If ROCAlarmLimit Is Nothing Then Exit Sub

            If ROCAlarmLimit.AlarmEnable = False Then Exit Sub

            ' The first good sample that converts to Double becomes the baseline. The first check
            ' is scheduled one delay period after the boundary that GetBaseDate returns for this
            ' time, with the delay passed in milliseconds.
            If m_ROCPreviousValueSet = False Then
                If Value.Quality Then
                    Try
                        m_ROCPreviousValue = Convert.ToDouble(Value.Value) ' Try to convert the value 
                        m_NextTimeToCheck = GetBaseDate(DateValue, ROCAlarmLimit.AlarmDelayTime * 1000).AddSeconds(ROCAlarmLimit.AlarmDelayTime)
                        m_ROCPreviousValueSet = True
                    Catch ex As Exception
                        Exit Sub
                    End Try
                End If
                ' The call returns here even after a successful seed, so the seeding sample is
                ' never itself evaluated. Bad quality or a failed conversion leaves the state
                ' unseeded, and the next call tries again.
                Exit Sub
            End If

            If DateValue < m_NextTimeToCheck Then Exit Sub

            ' The limit and deadband are rates per hour, scaled to one delay window. For example,
            ' a limit of 120/h with a 60 s delay gives 120*60/3600 = 2, and a deadband of 30/h
            ' gives 0.5.
            Dim LimitValue As Double = CDbl(ROCAlarmLimit.Value) * (ROCAlarmLimit.AlarmDelayTime / 3600)
            Dim LimitDeadband As Double = ROCAlarmLimit.AlarmDeadband * (ROCAlarmLimit.AlarmDelayTime / 3600)

            If Value.Quality Then
                Try
                    Dim CurrentValue As Double = Convert.ToDouble(Value.Value) ' Must convert to same type

                    ' Clearing requires the change to fall back inside the limit by at least the
                    ' deadband. With baseline 10, limit 2 and deadband 0.5, NegativeAndPositive
                    ' clears only when 8.5 < current < 11.5.
                    If m_InROCAlarm Then
                        Select Case ROCAlarmLimit.ROCAlarmType
                            Case ClassParameter.ROCAlarmTypes.NegativeAndPositive
                                If CurrentValue < m_ROCPreviousValue + LimitValue - LimitDeadband And CurrentValue > m_ROCPreviousValue - LimitValue + LimitDeadband Then
                                    m_InROCAlarm = False
                                    ' Transitions are reported with the scheduled window time
                                    ' m_NextTimeToCheck, not the sample's own DateValue.
                                    ProcessAlarms(m_NextTimeToCheck, "", False)
                                End If
                            Case ClassParameter.ROCAlarmTypes.NegativeOnly
                                If CurrentValue > m_ROCPreviousValue - LimitValue + LimitDeadband Then
                                    m_InROCAlarm = False
                                    ProcessAlarms(m_NextTimeToCheck, "", False)
                                End If
                            Case ClassParameter.ROCAlarmTypes.PositiveOnly
                                If CurrentValue < m_ROCPreviousValue + LimitValue - LimitDeadband Then
                                    m_InROCAlarm = False
                                    ProcessAlarms(m_NextTimeToCheck, "", False)
                                End If
                        End Select
                    Else
                        Select Case ROCAlarmLimit.ROCAlarmType
                            Case ClassParameter.ROCAlarmTypes.NegativeAndPositive
                                ' Raising uses no deadband and includes equality. With baseline 10
                                ' and limit 2, a value of 12 or more, or 8 or less, raises the
                                ' alarm.
                                If CurrentValue >= m_ROCPreviousValue + LimitValue Or CurrentValue <= m_ROCPreviousValue - LimitValue Then
                                    m_InROCAlarm = True
                                    m_ROCPreviousValue = CurrentValue
                                    ProcessAlarms(m_NextTimeToCheck, "", False)
                                End If
                            Case ClassParameter.ROCAlarmTypes.NegativeOnly
                                If CurrentValue <= m_ROCPreviousValue - LimitValue Then
                                    m_InROCAlarm = True
                                    m_ROCPreviousValue = CurrentValue
                                    ProcessAlarms(m_NextTimeToCheck, "", False)
                                End If
                            Case ClassParameter.ROCAlarmTypes.PositiveOnly
                                If CurrentValue >= m_ROCPreviousValue + LimitValue Then
                                    m_InROCAlarm = True
                                    m_ROCPreviousValue = CurrentValue
                                    ProcessAlarms(m_NextTimeToCheck, "", False)
                                End If
                        End Select
                    End If

                    ' The baseline moves to the current value after every evaluated window. Each
                    ' check therefore measures change over one window, not change since the alarm
                    ' began.
                    m_ROCPreviousValue = CurrentValue
                    m_NextTimeToCheck = m_NextTimeToCheck.AddSeconds(ROCAlarmLimit.AlarmDelayTime)
                    ' Normally the schedule steps forward by one window. If it has fallen behind
                    ' the sample time, as after a gap in samples, or lies more than one window
                    ' ahead, it is realigned from the current sample.
                    If m_NextTimeToCheck < DateValue Or m_NextTimeToCheck > DateValue.AddSeconds(ROCAlarmLimit.AlarmDelayTime) Then
                        m_NextTimeToCheck = GetBaseDate(DateValue, ROCAlarmLimit.AlarmDelayTime * 1000).AddSeconds(ROCAlarmLimit.AlarmDelayTime)
                    End If
                Catch ex As Exception
                    ' A value that fails to convert leaves the baseline and schedule unchanged, so
                    ' the next sample is evaluated against the same window. A bad-quality sample
                    ' also skips the advance.
                    Exit Sub
                End Try
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTag: CheckForROCExecute: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a ROC limit exists and its alarm is enabled.
    ''' </summary>
    Friend Function HasROC() As Boolean
        If ROCAlarmLimit Is Nothing Then Return False
        Return ROCAlarmLimit.AlarmEnable
    End Function

    ''' <summary>
    ''' Strings that match no case are ignored. If the matching limit is Nothing, the resulting
    ''' exception is caught and logged, and nothing is updated.
    ''' </summary>
    Friend Sub SetAlarmAcknowledgedValue(ByVal ShortAlarmParameterString As String, ByVal localDateTime As Date, ByVal AckedValue As Boolean)
        Try
            Select Case ShortAlarmParameterString
                Case "_HiHi", "_HiHi_Event"
                    Me.HighHighAlarmLimit.UpdateAcknowledgedValue(AckedValue, localDateTime)
                Case "_Hi", "_Hi_Event"
                    Me.HighAlarmLimit.UpdateAcknowledgedValue(AckedValue, localDateTime)
                Case "_Lo", "_Lo_Event"
                    Me.LowAlarmLimit.UpdateAcknowledgedValue(AckedValue, localDateTime)
                Case "_LoLo", "_LoLo_Event"
                    Me.LowLowAlarmLimit.UpdateAcknowledgedValue(AckedValue, localDateTime)
                Case "_ROC", "_ROC_Event"
                    Me.ROCAlarmLimit.UpdateAcknowledgedValue(AckedValue, localDateTime)
                Case "_Dig", "_Dig_Event"
                    Me.DigitalAlarmLimit.UpdateAcknowledgedValue(AckedValue, localDateTime)
            End Select
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTag: SetAlarmAcknowledgedValue: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same suffix mapping and the same handling of unknown suffixes and Nothing limits as
    ''' SetAlarmAcknowledgedValue, forwarding the delay values to the limit unchanged.
    ''' </summary>
    Friend Sub SetTimeDelayRemaining(ByVal ShortAlarmParameterString As String, ByVal UseTimeRemainingFromAlarm As Boolean, ByVal TimeRemainingFromAlarm As Double)
        Try
            Select Case ShortAlarmParameterString
                Case "_HiHi", "_HiHi_Event"
                    Me.HighHighAlarmLimit.UpdateTimeDelayRemaining(UseTimeRemainingFromAlarm, TimeRemainingFromAlarm)
                Case "_Hi", "_Hi_Event"
                    Me.HighAlarmLimit.UpdateTimeDelayRemaining(UseTimeRemainingFromAlarm, TimeRemainingFromAlarm)
                Case "_Lo", "_Lo_Event"
                    Me.LowAlarmLimit.UpdateTimeDelayRemaining(UseTimeRemainingFromAlarm, TimeRemainingFromAlarm)
                Case "_LoLo", "_LoLo_Event"
                    Me.LowLowAlarmLimit.UpdateTimeDelayRemaining(UseTimeRemainingFromAlarm, TimeRemainingFromAlarm)
                Case "_ROC", "_ROC_Event"
                    Me.ROCAlarmLimit.UpdateTimeDelayRemaining(UseTimeRemainingFromAlarm, TimeRemainingFromAlarm)
                Case "_Dig", "_Dig_Event"
                    Me.DigitalAlarmLimit.UpdateTimeDelayRemaining(UseTimeRemainingFromAlarm, TimeRemainingFromAlarm)
            End Select
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTag: SetTimeDelayRemaining: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This method only sets the alarm active, always passing True, and never clears it. The
    ''' time-on-and-count tracker is set only when that limit enables it.
    ''' </summary>
    Friend Sub SetAlarmStatus(ByVal ShortAlarmParameterString As String, ByVal localDateTime As Date)
        Try
            Select Case ShortAlarmParameterString
                Case "_HiHi", "_HiHi_Event"
                    Me.HighHighAlarmLimit.UpdateActiveValue(True, localDateTime)
                    If Me.HighHighAlarmLimit.TimeOnAndCountEnable Then Me.AlarmHighHighTimeOnAndCount.SetValue(True)
                Case "_Hi", "_Hi_Event"
                    Me.HighAlarmLimit.UpdateActiveValue(True, localDateTime)
                    If Me.HighAlarmLimit.TimeOnAndCountEnable Then Me.AlarmHighTimeOnAndCount.SetValue(True)
                Case "_Lo", "_Lo_Event"
                    Me.LowAlarmLimit.UpdateActiveValue(True, localDateTime)
                    If Me.LowAlarmLimit.TimeOnAndCountEnable Then Me.AlarmLowTimeOnAndCount.SetValue(True)
                Case "_LoLo", "_LoLo_Event"
                    Me.LowLowAlarmLimit.UpdateActiveValue(True, localDateTime)
                    If Me.LowLowAlarmLimit.TimeOnAndCountEnable Then Me.AlarmLowLowTimeOnAndCount.SetValue(True)
                Case "_ROC", "_ROC_Event"
                    Me.ROCAlarmLimit.UpdateActiveValue(True, localDateTime)
                    If Me.ROCAlarmLimit.TimeOnAndCountEnable Then Me.AlarmROCTimeOnAndCount.SetValue(True)
                Case "_Dig", "_Dig_Event"
                    Me.DigitalAlarmLimit.UpdateActiveValue(True, localDateTime)
                    If Me.DigitalAlarmLimit.TimeOnAndCountEnable Then Me.AlarmDigitalTimeOnAndCount.SetValue(True)
            End Select
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTag: SetAlarmStatus: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if any of the six limits exists, whether or not its alarm is enabled.
    ''' </summary>
    Friend Function HasAnAlarmLimit() As Boolean
        If Me.HighHighAlarmLimit Is Nothing AndAlso Me.HighAlarmLimit Is Nothing AndAlso Me.LowAlarmLimit Is Nothing AndAlso Me.LowLowAlarmLimit Is Nothing AndAlso Me.DigitalAlarmLimit Is Nothing AndAlso Me.ROCAlarmLimit Is Nothing Then Return False
        Return True
    End Function


End Class
