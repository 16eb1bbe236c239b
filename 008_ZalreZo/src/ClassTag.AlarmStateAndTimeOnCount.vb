' Creates a tag's alarm-limit parameters on demand and applies one operation across the tag's
' Value and whichever of the HighHigh, High, Low, LowLow, Digital and ROC limits exist. The limits
' are shared fields that stay Nothing until a CheckIf method builds them, so each routine here
' tests a limit for Nothing before using it. SetAlarmState records per-level alarm and event flags
' and the last alarm text. StartingRuntime later pushes those flags into the limits, clears
' acknowledgement and marks alarm processing as pending. Time-on-and-count counters are touched
' only when the owning parameter has TimeOnAndCountEnable set, and averaging runs only for
' parameters flagged as AVG or MOVSUM calculations. Several routines catch exceptions and log them
' only when m_LogErrors is set.
Imports System.Runtime.Serialization

Partial Class ClassTag
    Implements ISerializable

    ' Storing the previous alarm text to be used when clearing an existing alarm.

    Public Sub CheckIfLowLowAlarmLimit(ByVal ValueTime As DateTime)
        ' Builds the LowLow limit only on the first call; while it exists, later calls change
        ' nothing, so settings made after creation are kept. It starts as a double with value 0.0
        ' and OutOfRange at Double.MinValue, and both its value time and common time come from the
        ' caller's ValueTime.
        If LowLowAlarmLimit Is Nothing Then
            Dim ParameterName As String
            ' With no reference path the parameter name is the tag name alone; otherwise path and
            ' name are joined by a dot, so path Area1 and name Pump give Area1.Pump.
            If m_ReferencePath = "" Then
                ParameterName = m_Name
            Else
                ParameterName = m_ReferencePath + "." + m_Name
            End If
            LowLowAlarmLimit = New ClassParameter(ParameterName, "LowLowAlarmLimit", Me)
            LowLowAlarmLimit.SetValueTime(ValueTime)
            LowLowAlarmLimit.SetCommonTime(ValueTime)
            LowLowAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
            LowLowAlarmLimit.Value = 0.0
            LowLowAlarmLimit.OutOfRange = Double.MinValue
            ' Runs only after data type, value and range are set, so its work on the LowLow key
            ' sees a fully initialised limit.
            CheckForAlarmLimitClients("LowLowAlarm")
        End If
    End Sub

    ''' <summary>
    ''' This overload takes no time and stamps the new Digital limit with the current clock: UTC
    ''' when TimeStampIsUTC is set, local time otherwise. Like the timed overload, it builds the
    ''' limit only once, as a logical discrete parameter with the default True.
    ''' </summary>
    Public Sub CheckIfDigitalAlarmLimit()
        If DigitalAlarmLimit Is Nothing Then
            Dim ParameterName As String
            If m_ReferencePath = "" Then
                ParameterName = m_Name
            Else
                ParameterName = m_ReferencePath + "." + m_Name
            End If
            Dim timeNow As DateTime

            DigitalAlarmLimit = New ClassParameter(ParameterName, "DigitalAlarmLimit", Me)
            ' The clock is read once, so value time and common time get the same instant.
            If TimeStampIsUTC Then timeNow = DateTime.UtcNow Else timeNow = DateTime.Now
            DigitalAlarmLimit.SetValueTime(timeNow)
            DigitalAlarmLimit.SetCommonTime(timeNow)
            DigitalAlarmLimit.DataType = ClassParameter.DataTypeTypes.LogicalDiscrete
            DigitalAlarmLimit.Value = True
            CheckForAlarmLimitClients("DigitalAlarm")
        End If
    End Sub

    ''' <summary>
    ''' Uses the same one-time creation and defaults as the overload above, but takes its timestamps
    ''' from the caller's ValueTime instead of the clock.
    ''' </summary>
    Public Sub CheckIfDigitalAlarmLimit(ByVal ValueTime As DateTime)
        If DigitalAlarmLimit Is Nothing Then
            Dim ParameterName As String
            If m_ReferencePath = "" Then
                ParameterName = m_Name
            Else
                ParameterName = m_ReferencePath + "." + m_Name
            End If
            DigitalAlarmLimit = New ClassParameter(ParameterName, "DigitalAlarmLimit", Me)
            DigitalAlarmLimit.SetValueTime(ValueTime)
            DigitalAlarmLimit.SetCommonTime(ValueTime)
            DigitalAlarmLimit.DataType = ClassParameter.DataTypeTypes.LogicalDiscrete
            DigitalAlarmLimit.Value = True
            CheckForAlarmLimitClients("DigitalAlarm")
        End If
    End Sub

    ''' <summary>
    ''' Builds the ROC limit once, stamped with the current clock in UTC or local time per
    ''' TimeStampIsUTC. It defaults to a double of 100.0 with AlarmDelayTime 3600. An existing limit
    ''' keeps its own settings.
    ''' </summary>
    Public Sub CheckIfROCAlarmLimit()
        If ROCAlarmLimit Is Nothing Then
            Dim ParameterName As String
            If m_ReferencePath = "" Then
                ParameterName = m_Name
            Else
                ParameterName = m_ReferencePath + "." + m_Name
            End If
            Dim timeNow As DateTime

            ROCAlarmLimit = New ClassParameter(ParameterName, "ROCAlarmLimit", Me)
            If TimeStampIsUTC Then timeNow = DateTime.UtcNow Else timeNow = DateTime.Now
            ROCAlarmLimit.SetValueTime(timeNow)
            ROCAlarmLimit.SetCommonTime(timeNow)
            ROCAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
            ROCAlarmLimit.Value = 100.0
            ' The same 100.0 and 3600 defaults appear in the timed overload, so a change here
            ' needs the matching change there.
            ROCAlarmLimit.AlarmDelayTime = 3600
            CheckForAlarmLimitClients("ROCAlarm")
        End If
    End Sub

    ''' <summary>
    ''' Timed counterpart of the overload above. It uses the same defaults but stamps both times
    ''' with ValueTime.
    ''' </summary>
    Public Sub CheckIfROCAlarmLimit(ByVal ValueTime As DateTime)
        If ROCAlarmLimit Is Nothing Then
            Dim ParameterName As String
            If m_ReferencePath = "" Then
                ParameterName = m_Name
            Else
                ParameterName = m_ReferencePath + "." + m_Name
            End If
            ROCAlarmLimit = New ClassParameter(ParameterName, "ROCAlarmLimit", Me)
            ROCAlarmLimit.SetValueTime(ValueTime)
            ROCAlarmLimit.SetCommonTime(ValueTime)
            ROCAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
            ROCAlarmLimit.Value = 100.0
            ROCAlarmLimit.AlarmDelayTime = 3600
            CheckForAlarmLimitClients("ROCAlarm")
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as any existing limit has AlarmEnable set, checking HighHigh, High,
    ''' Low, LowLow, Digital and ROC in that order. Limits that are still Nothing are skipped, so a
    ''' tag with no limits returns False.
    ''' </summary>
    Friend Function HasAlarmEnabled() As Boolean
        If Not HighHighAlarmLimit Is Nothing Then
            If HighHighAlarmLimit.AlarmEnable Then
                Return True
            End If
        End If
        If Not HighAlarmLimit Is Nothing Then
            If HighAlarmLimit.AlarmEnable Then
                Return True
            End If
        End If
        If Not LowAlarmLimit Is Nothing Then
            If LowAlarmLimit.AlarmEnable Then
                Return True
            End If
        End If
        If Not LowLowAlarmLimit Is Nothing Then
            If LowLowAlarmLimit.AlarmEnable Then
                Return True
            End If
        End If
        If Not DigitalAlarmLimit Is Nothing Then
            If DigitalAlarmLimit.AlarmEnable Then
                Return True
            End If
        End If
        If Not ROCAlarmLimit Is Nothing Then
            If ROCAlarmLimit.AlarmEnable Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Prepares the limits at runtime start. With ResetAlarmActives, all twelve alarm and event
    ''' flags are cleared first; without it, their current values are kept and republished. Each
    ''' existing limit then gets its active value and an acknowledged value of False, both stamped
    ''' with TimeToSet.
    ''' </summary>
    Friend Sub StartingRuntime(ByVal ResetAlarmActives As Boolean, ByVal TimeToSet As DateTime)
        Try
            If ResetAlarmActives Then
                ' Both the alarm and the event flag of each level are cleared, because the active
                ' value set below combines the two.
                m_HiHiAlarmActive = False
                m_HiHiEventActive = False
                m_HiAlarmActive = False
                m_HiEventActive = False
                m_LoAlarmActive = False
                m_LoEventActive = False
                m_LoLoAlarmActive = False
                m_LoLoEventActive = False
                m_DigAlarmActive = False
                m_DigEventActive = False
                m_ROCAlarmActive = False
                m_ROCEventActive = False
                ' ResetROCIfNotEnabled is reached only on the reset path and only when the ROC
                ' limit exists.
                If Not (ROCAlarmLimit Is Nothing) Then
                    ResetROCIfNotEnabled(True)
                End If
            End If
            ' Client failures on Value are reset whether or not the alarm flags were cleared.
            Value.ResetClientFailures()
            If Not HighHighAlarmLimit Is Nothing Then
                ' The active value is alarm flag Or event flag. For example, HiHi alarm False with
                ' HiHi event True gives True, so either source keeps the limit active.
                HighHighAlarmLimit.UpdateActiveValue(m_HiHiAlarmActive Or m_HiHiEventActive, TimeToSet)
                ' Acknowledgement is cleared even when the flags were kept, so a preserved active
                ' alarm restarts as unacknowledged.
                HighHighAlarmLimit.UpdateAcknowledgedValue(False, TimeToSet)

            End If
            If Not HighAlarmLimit Is Nothing Then
                HighAlarmLimit.UpdateActiveValue(m_HiAlarmActive Or m_HiEventActive, TimeToSet)
                HighAlarmLimit.UpdateAcknowledgedValue(False, TimeToSet)
            End If
            If Not LowAlarmLimit Is Nothing Then
                LowAlarmLimit.UpdateActiveValue(m_LoAlarmActive Or m_LoEventActive, TimeToSet)
                LowAlarmLimit.UpdateAcknowledgedValue(False, TimeToSet)
            End If
            If Not LowLowAlarmLimit Is Nothing Then
                LowLowAlarmLimit.UpdateActiveValue(m_LoLoAlarmActive Or m_LoLoEventActive, TimeToSet)
                LowLowAlarmLimit.UpdateAcknowledgedValue(False, TimeToSet)
            End If
            If Not DigitalAlarmLimit Is Nothing Then
                DigitalAlarmLimit.UpdateActiveValue(m_DigAlarmActive Or m_DigEventActive, TimeToSet)
                DigitalAlarmLimit.UpdateAcknowledgedValue(False, TimeToSet)
            End If
            If Not ROCAlarmLimit Is Nothing Then
                ROCAlarmLimit.UpdateActiveValue(m_ROCAlarmActive Or m_ROCEventActive, TimeToSet)
                ROCAlarmLimit.UpdateAcknowledgedValue(False, TimeToSet)
            End If
            ' These Value calls come only after every limit has been updated, so they see the
            ' final limit state.
            Value.SetTargetParameterChanged()
            Value.JSONStructureValueUpdate()
            ' Set last, so it is reached only when nothing above threw; an exception jumps to the
            ' Catch and leaves this flag unchanged.
            m_WaitOnProcessingAlarms = True
        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassTag: StartingRuntime: Main Exception: " + ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Records one flag and its text by key. The keys are case-sensitive literals, and any other
    ''' key falls through the Select with no effect. The alarm key and the event key of a level
    ''' write the same text field, so whichever was called last wins, even when ActiveValue is
    ''' False.
    ''' </summary>
    Friend Sub SetAlarmState(ByVal AlarmParameterType As String, ByVal ActiveValue As Boolean, ByVal AlarmText As String)
        Try
            Select Case AlarmParameterType
                Case "Hi"
                    m_HiAlarmActive = ActiveValue
                    m_HiPrevAlarmText = AlarmText ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                Case "HiEvent"
                    m_HiEventActive = ActiveValue
                    m_HiPrevAlarmText = AlarmText ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                Case "HiHi"
                    m_HiHiAlarmActive = ActiveValue
                    m_HiHiPrevAlarmText = AlarmText ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                Case "HiHiEvent"
                    m_HiHiEventActive = ActiveValue
                    m_HiHiPrevAlarmText = AlarmText ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                Case "Lo"
                    m_LoAlarmActive = ActiveValue
                    m_LoPrevAlarmText = AlarmText ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                Case "LoEvent"
                    m_LoEventActive = ActiveValue
                    m_LoPrevAlarmText = AlarmText ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                Case "LoLo"
                    m_LoLoAlarmActive = ActiveValue
                    m_LoLoPrevAlarmText = AlarmText  ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                Case "LoLoEvent"
                    m_LoLoEventActive = ActiveValue
                    m_LoLoPrevAlarmText = AlarmText  ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                Case "Dig"
                    m_DigAlarmActive = ActiveValue
                    m_DigPrevAlarmText = AlarmText  ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                Case "DigEvent"
                    m_DigEventActive = ActiveValue
                    m_DigPrevAlarmText = AlarmText  ' Storing the previous alarm text so it can be restored when the active alarm returns to normal.
                ' ROC follows the same pattern as the other levels, with alarm and event sharing
                ' m_ROCPrevAlarmText.
                Case "ROC"
                    m_ROCAlarmActive = ActiveValue
                    m_ROCPrevAlarmText = AlarmText
                Case "ROCEvent"
                    m_ROCEventActive = ActiveValue
                    m_ROCPrevAlarmText = AlarmText
            End Select
        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassTag: SetAlarmState: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Passes the on/off state of the tag value to its counter only when counting is enabled on
    ''' Value; otherwise the call does nothing.
    ''' </summary>
    Friend Sub SetValueTimeOnPoint(ByVal newValue As Boolean)
        If Value.TimeOnAndCountEnable Then
            ValueTimeOnAndCount.SetValue(newValue)
        End If
    End Sub

    ''' <summary>
    ''' Routes an on/off state to the counter of the named parameter, keyed by the exact limit field
    ''' names; unknown names do nothing. A limit must exist and also have TimeOnAndCountEnable set.
    ''' There is no Try here, so an exception from a counter reaches the caller.
    ''' </summary>
    Friend Sub SetTimeOnPoint(ByVal newValue As Boolean, ByVal ParameterName As String)
        Select Case ParameterName
            Case "Value"
                ' Value is used without a Nothing check, so it must exist before this is called.
                If Value.TimeOnAndCountEnable Then
                    ValueTimeOnAndCount.SetValue(newValue)
                End If
            Case "HighHighAlarmLimit"
                If Not HighHighAlarmLimit Is Nothing Then
                    If HighHighAlarmLimit.TimeOnAndCountEnable Then
                        AlarmHighHighTimeOnAndCount.SetValue(newValue)
                    End If
                End If
            Case "HighAlarmLimit"
                If Not HighAlarmLimit Is Nothing Then
                    If HighAlarmLimit.TimeOnAndCountEnable Then
                        AlarmHighTimeOnAndCount.SetValue(newValue)
                    End If
                End If
            Case "LowAlarmLimit"
                If Not LowAlarmLimit Is Nothing Then
                    If LowAlarmLimit.TimeOnAndCountEnable Then
                        AlarmLowTimeOnAndCount.SetValue(newValue)
                    End If
                End If
            Case "LowLowAlarmLimit"
                If Not LowLowAlarmLimit Is Nothing Then
                    If LowLowAlarmLimit.TimeOnAndCountEnable Then
                        AlarmLowLowTimeOnAndCount.SetValue(newValue)
                    End If
                End If
            Case "DigitalAlarmLimit"
                If Not DigitalAlarmLimit Is Nothing Then
                    If DigitalAlarmLimit.TimeOnAndCountEnable Then
                        AlarmDigitalTimeOnAndCount.SetValue(newValue)
                    End If
                End If
            Case "ROCAlarmLimit"
                If Not ROCAlarmLimit Is Nothing Then
                    If ROCAlarmLimit.TimeOnAndCountEnable Then
                        AlarmROCTimeOnAndCount.SetValue(newValue)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same routing and gating as SetTimeOnPoint, but calls the counter's
    ''' ResetTimeOnAndCount with newValue. Exceptions are caught here and logged only when
    ''' m_LogErrors is set.
    ''' </summary>
    Friend Sub ResetTimeOnAndCount(ByVal newValue As Boolean, ByVal ParameterName As String)
        Try
            Select Case ParameterName
                Case "Value"
                    If Value.TimeOnAndCountEnable Then
                        ValueTimeOnAndCount.ResetTimeOnAndCount(newValue)
                    End If
                Case "HighHighAlarmLimit"
                    If Not HighHighAlarmLimit Is Nothing Then
                        If HighHighAlarmLimit.TimeOnAndCountEnable Then
                            AlarmHighHighTimeOnAndCount.ResetTimeOnAndCount(newValue)
                        End If
                    End If
                Case "HighAlarmLimit"
                    If Not HighAlarmLimit Is Nothing Then
                        If HighAlarmLimit.TimeOnAndCountEnable Then
                            AlarmHighTimeOnAndCount.ResetTimeOnAndCount(newValue)
                        End If
                    End If
                Case "LowAlarmLimit"
                    If Not LowAlarmLimit Is Nothing Then
                        If LowAlarmLimit.TimeOnAndCountEnable Then
                            AlarmLowTimeOnAndCount.ResetTimeOnAndCount(newValue)
                        End If
                    End If
                Case "LowLowAlarmLimit"
                    If Not LowLowAlarmLimit Is Nothing Then
                        If LowLowAlarmLimit.TimeOnAndCountEnable Then
                            AlarmLowLowTimeOnAndCount.ResetTimeOnAndCount(newValue)
                        End If
                    End If
                Case "DigitalAlarmLimit"
                    If Not DigitalAlarmLimit Is Nothing Then
                        If DigitalAlarmLimit.TimeOnAndCountEnable Then
                            AlarmDigitalTimeOnAndCount.ResetTimeOnAndCount(newValue)
                        End If
                    End If
                Case "ROCAlarmLimit"
                    If Not ROCAlarmLimit Is Nothing Then
                        If ROCAlarmLimit.TimeOnAndCountEnable Then
                            AlarmROCTimeOnAndCount.ResetTimeOnAndCount(newValue)
                        End If
                    End If
            End Select
        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassTag: ResetTimeOnAndCount: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This overload takes no state and calls ResetValues on the named counter instead. The name
    ''' keys and the Nothing and enable checks are the same as in the overload above.
    ''' </summary>
    Friend Sub ResetTimeOnAndCount(ByVal ParameterName As String)
        Try
            Select Case ParameterName
                Case "Value"
                    If Value.TimeOnAndCountEnable Then
                        ValueTimeOnAndCount.ResetValues()
                    End If
                Case "HighHighAlarmLimit"
                    If Not HighHighAlarmLimit Is Nothing Then
                        If HighHighAlarmLimit.TimeOnAndCountEnable Then
                            AlarmHighHighTimeOnAndCount.ResetValues()
                        End If
                    End If
                Case "HighAlarmLimit"
                    If Not HighAlarmLimit Is Nothing Then
                        If HighAlarmLimit.TimeOnAndCountEnable Then
                            AlarmHighTimeOnAndCount.ResetValues()
                        End If
                    End If
                Case "LowAlarmLimit"
                    If Not LowAlarmLimit Is Nothing Then
                        If LowAlarmLimit.TimeOnAndCountEnable Then
                            AlarmLowTimeOnAndCount.ResetValues()
                        End If
                    End If
                Case "LowLowAlarmLimit"
                    If Not LowLowAlarmLimit Is Nothing Then
                        If LowLowAlarmLimit.TimeOnAndCountEnable Then
                            AlarmLowLowTimeOnAndCount.ResetValues()
                        End If
                    End If
                Case "DigitalAlarmLimit"
                    If Not DigitalAlarmLimit Is Nothing Then
                        If DigitalAlarmLimit.TimeOnAndCountEnable Then
                            AlarmDigitalTimeOnAndCount.ResetValues()
                        End If
                    End If
                Case "ROCAlarmLimit"
                    If Not ROCAlarmLimit Is Nothing Then
                        If ROCAlarmLimit.TimeOnAndCountEnable Then
                            AlarmROCTimeOnAndCount.ResetValues()
                        End If
                    End If
            End Select
        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassTag: ResetTimeOnAndCount: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Passes CurrentTime to Value and to each existing limit flagged as an AVG or MOVSUM
    ''' calculation. A single Try wraps all seven parameters, so an exception from one skips every
    ''' parameter after it in the order shown.
    ''' </summary>
    Friend Sub AVGUpdate(ByVal CurrentTime As DateTime)
        Try
            ' Or does not short-circuit, so both flags are read even when the first is True.
            If Value.IsAVGCalc Or Value.IsMOVSUMCalc Then
                Value.AVGUpdate(CurrentTime)
            End If
            If Not HighHighAlarmLimit Is Nothing Then
                If HighHighAlarmLimit.IsAVGCalc Or HighHighAlarmLimit.IsMOVSUMCalc Then
                    HighHighAlarmLimit.AVGUpdate(CurrentTime)
                End If
            End If
            If Not HighAlarmLimit Is Nothing Then
                If HighAlarmLimit.IsAVGCalc Or HighAlarmLimit.IsMOVSUMCalc Then
                    HighAlarmLimit.AVGUpdate(CurrentTime)
                End If
            End If
            If Not LowAlarmLimit Is Nothing Then
                If LowAlarmLimit.IsAVGCalc Or LowAlarmLimit.IsMOVSUMCalc Then
                    LowAlarmLimit.AVGUpdate(CurrentTime)
                End If
            End If
            If Not LowLowAlarmLimit Is Nothing Then
                If LowLowAlarmLimit.IsAVGCalc Or LowLowAlarmLimit.IsMOVSUMCalc Then
                    LowLowAlarmLimit.AVGUpdate(CurrentTime)
                End If
            End If
            If Not DigitalAlarmLimit Is Nothing Then
                If DigitalAlarmLimit.IsAVGCalc Or DigitalAlarmLimit.IsMOVSUMCalc Then
                    DigitalAlarmLimit.AVGUpdate(CurrentTime)
                End If
            End If
            If Not ROCAlarmLimit Is Nothing Then
                If ROCAlarmLimit.IsAVGCalc Or ROCAlarmLimit.IsMOVSUMCalc Then
                    ROCAlarmLimit.AVGUpdate(CurrentTime)
                End If
            End If
        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassTag: AVGUpdate: Exception: " + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to ProcessAlarms with the given time and fixed second and third arguments, giving
    ''' callers an entry point that takes only a time.
    ''' </summary>
    Friend Sub UpdateProcessAlarmsForDisable(ByVal newTime As DateTime)
        ProcessAlarms(newTime, "", False)
    End Sub

    ''' <summary>
    ''' Forwards newUTCTime to every counter whose parameter exists and has counting enabled;
    ''' missing or disabled limits are skipped. One Try covers all of them, so an exception stops
    ''' the counters that come later.
    ''' </summary>
    Friend Sub UpdateTimeOnParameters(ByVal newUTCTime As DateTime)
        Try
            If Value.TimeOnAndCountEnable Then
                ValueTimeOnAndCount.UpdateUTCTime(newUTCTime)
            End If
            If Not HighHighAlarmLimit Is Nothing Then
                If HighHighAlarmLimit.TimeOnAndCountEnable Then
                    AlarmHighHighTimeOnAndCount.UpdateUTCTime(newUTCTime)
                End If
            End If
            If Not HighAlarmLimit Is Nothing Then
                If HighAlarmLimit.TimeOnAndCountEnable Then
                    AlarmHighTimeOnAndCount.UpdateUTCTime(newUTCTime)
                End If
            End If
            If Not LowAlarmLimit Is Nothing Then
                If LowAlarmLimit.TimeOnAndCountEnable Then
                    AlarmLowTimeOnAndCount.UpdateUTCTime(newUTCTime)
                End If
            End If
            If Not LowLowAlarmLimit Is Nothing Then
                If LowLowAlarmLimit.TimeOnAndCountEnable Then
                    AlarmLowLowTimeOnAndCount.UpdateUTCTime(newUTCTime)
                End If
            End If
            If Not DigitalAlarmLimit Is Nothing Then
                If DigitalAlarmLimit.TimeOnAndCountEnable Then
                    AlarmDigitalTimeOnAndCount.UpdateUTCTime(newUTCTime)
                End If
            End If
            If Not ROCAlarmLimit Is Nothing Then
                If ROCAlarmLimit.TimeOnAndCountEnable Then
                    AlarmROCTimeOnAndCount.UpdateUTCTime(newUTCTime)
                End If
            End If
        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassTag: UpdateTimeOnParameters: Exception: " + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if Value or any existing limit is an AVG calculation. Unlike AVGUpdate, it does
    ''' not look at IsMOVSUMCalc, so a parameter flagged only as MOVSUM gives False here. If a check
    ''' throws, the error is logged when m_LogErrors is set and the function returns False.
    ''' </summary>
    Friend Function IsAVGCalc() As Boolean
        Try
            If Value.IsAVGCalc Then Return True
            If Not HighHighAlarmLimit Is Nothing Then
                If HighHighAlarmLimit.IsAVGCalc Then Return True
            End If
            If Not HighAlarmLimit Is Nothing Then
                If HighAlarmLimit.IsAVGCalc Then Return True
            End If
            If Not LowAlarmLimit Is Nothing Then
                If LowAlarmLimit.IsAVGCalc Then Return True
            End If
            If Not LowLowAlarmLimit Is Nothing Then
                If LowLowAlarmLimit.IsAVGCalc Then Return True
            End If
            If Not DigitalAlarmLimit Is Nothing Then
                If DigitalAlarmLimit.IsAVGCalc Then Return True
            End If
            If Not ROCAlarmLimit Is Nothing Then
                If ROCAlarmLimit.IsAVGCalc Then Return True
            End If
            Return False
        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassTag: IsAVGCalc: Exception: " + ex.Message)
            End If
        End Try
        Return False
    End Function

End Class
