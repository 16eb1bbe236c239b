' Marks a parameter's value as bad and pushes its alarm state out to client tags and trend data.
' The three SetAsBadValue routines clear the quality fields and run localQualityClientUpdate. They
' then re-post the current Value through UpdateValue with a False flag, stamped with the last
' recorded timestamp if there is one and with the current clock otherwise. UpdateActiveValue
' records alarm activation times and posts the active flag for the parameter's alarm kind. It then
' calls UpdateAcknowledgedValue when the alarm went active, or UpdateTimeDelayRemaining when it
' cleared; the latter takes no time argument and posts with m_CommonTime, so that field is set
' before it runs.
Imports System.Runtime.Serialization

Partial Class ClassParameter
    Implements ISerializable

    '******************************************************************************
    '* Sub to set ClassParameter to bad if stops communicating with the OPC Client
    '******************************************************************************
    Friend Sub SetAsBadValue()
        Try
            Dim RealTime As DateTime
            ' The clock is read once up front, so the value post and every client item below share
            ' one instant; TimeStampIsUTC picks UTC or local time.
            If TimeStampIsUTC Then RealTime = Date.UtcNow Else RealTime = Date.Now
            ' Quality is held in three fields; m_OPCQuality is zeroed here and in
            ' SetAsBadValueIfStillOPCItem but left unchanged by
            ' SetAsBadValueIfStillDriverInterface.
            m_Quality = False
            m_ActualQuality = False
            m_OPCQuality = 0
            ' The quality change is posted first; UpdateValue then gets the unchanged Value, False
            ' as its third argument, and whatever the Quality property returns at this point.
            localQualityClientUpdate()
            ' Reusing m_LastTimeStamp means a bad-quality post does not move the value's timestamp
            ' forward; only a parameter that never got a timestamp is stamped with the current
            ' clock.
            If m_LastTimeStampSet Then
                UpdateValue(Value, m_LastTimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            Else
                UpdateValue(Value, RealTime, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            End If
            ' Each extra client item is posted as the full tag path plus "." plus the item name,
            ' with a Nothing value, False, 0 and RealTime, even when the value above used
            ' m_LastTimeStamp. A Nothing set skips this step and an empty set posts nothing.
            If m_ClientItemsHashSet IsNot Nothing Then
                For Each ClientItem In m_ClientItemsHashSet
                    UpdateClientTagData(m_FullTagPath & "." & ClientItem, Nothing, RealTime, False, 0)
                Next
            End If
        Catch ex As Exception
            ' Any failure is swallowed and logged only when m_LogErrors is set; an exception
            ' inside the loop leaves the remaining client items unposted.
            If m_LogErrors Then LogError("ClassParameter: SetAsBadValue: Main Exception: " & ex.Message)
        End Try
    End Sub

#Region "Internal MTC Quality Update"

    '******************************************************************************
    '* Sub to set ClassParameter to bad if stops communicating with the OPC Client
    '******************************************************************************
    Friend Sub SetAsBadValueIfStillOPCItem()
        ' Unlike SetAsBadValue, this does nothing unless the parameter still comes from an OPC
        ' item, has no Try block, posts no client items, and reads the clock only when no last
        ' timestamp exists.
        If m_ParameterSource = ParameterSourceType.OPCItem Then
            m_Quality = False
            m_ActualQuality = False
            m_OPCQuality = 0
            localQualityClientUpdate()
            If m_LastTimeStampSet Then
                UpdateValue(Value, m_LastTimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            Else
                Dim RealTime As DateTime
                If TimeStampIsUTC Then RealTime = Date.UtcNow Else RealTime = Date.Now
                UpdateValue(Value, RealTime, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            End If
        End If
    End Sub

    '******************************************************************************
    '* Sub to set ClassParameter to bad if stops communicating with the driver interface
    '******************************************************************************
    Friend Sub SetAsBadValueIfStillDriverInterface()
        ' Same steps as the OPC variant but gated on ParameterSourceIsDriverInterface, and
        ' m_OPCQuality is not touched.
        If ParameterSourceIsDriverInterface() Then
            m_Quality = False
            m_ActualQuality = False
            localQualityClientUpdate()
            If m_LastTimeStampSet Then
                UpdateValue(Value, m_LastTimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            Else
                Dim RealTime As DateTime
                If TimeStampIsUTC Then RealTime = Date.UtcNow Else RealTime = Date.Now
                UpdateValue(Value, RealTime, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            End If
        End If
    End Sub

    '******************************************************************************
    '*  Subs to change settings for parameter
    '******************************************************************************
    Friend Sub UpdateActiveValue(ByVal AlarmState As Boolean, ByVal CurrentTimeValue As DateTime)
        Try
            ' The flag is stored for both states; the timestamp fields below move only when the
            ' alarm becomes active.
            m_AlarmActive = AlarmState
            If AlarmState = True Then
                ' On the first activation there is no earlier alarm time, so previous and last
                ' both get the current time. Example: activation at 10:00 gives previous 10:00 and
                ' last 10:00; a second activation at 10:05 gives previous 10:00 and last 10:05.
                If m_LastAlarmTimeStampSet Then
                    m_PreviousAlarmTimeStamp = m_LastAlarmTimeStamp
                Else
                    m_PreviousAlarmTimeStamp = CurrentTimeValue
                End If
                m_LastAlarmTimeStamp = CurrentTimeValue
                m_LastAlarmTimeStampSet = True
                ' The string keeps seven fractional-second digits with a 24-hour clock, so it
                ' sorts in time order as text.
                m_LastAlarmTimeStampAsString = m_LastAlarmTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fffffff")
                localTimeStampClientUpdate()
            End If
            ' Set on every call, active or not, because UpdateTimeDelayRemaining at the end posts
            ' with this field.
            m_CommonTime = CurrentTimeValue
            ' Only the first matching kind in this order is handled, so a parameter flagged as
            ' more than one kind posts for the first only. Each kind checks two tag names through
            ' CheckForNeedsPosting and posts m_AlarmActive with True and 192.
            If isHighHighParam Then
                ' These client posts use m_CommonTime, set above to CurrentTimeValue, which is
                ' also the time the trend point uses.
                If CheckForNeedsPosting("HighHighAlarmActive") Then UpdateClientTagData(m_FullTagPath & ".HighHighAlarmActive", m_AlarmActive, m_CommonTime, True, 192)
                If CheckForNeedsPosting("AlarmStatusHighHigh") Then UpdateClientTagData(m_FullTagPath & ".AlarmStatusHighHigh", m_AlarmActive, m_CommonTime, True, 192)
                ' Trend points receive the flag as a number, 1.0 when active and 0.0 when not,
                ' stamped with CurrentTimeValue.
                If m_IsTrendPoint Then UpdateTrendData(m_FullTagPath & ".AlarmStatusHighHigh", If(m_AlarmActive = True, 1.0, 0.0), CurrentTimeValue, True)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmActive") Then UpdateClientTagData(m_FullTagPath & ".HighAlarmActive", m_AlarmActive, m_CommonTime, True, 192)
                If CheckForNeedsPosting("AlarmStatusHigh") Then UpdateClientTagData(m_FullTagPath & ".AlarmStatusHigh", m_AlarmActive, m_CommonTime, True, 192)
                If m_IsTrendPoint Then UpdateTrendData(m_FullTagPath & ".AlarmStatusHigh", If(m_AlarmActive = True, 1.0, 0.0), CurrentTimeValue, True)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmActive") Then UpdateClientTagData(m_FullTagPath & ".LowAlarmActive", m_AlarmActive, m_CommonTime, True, 192)
                If CheckForNeedsPosting("AlarmStatusLow") Then UpdateClientTagData(m_FullTagPath & ".AlarmStatusLow", m_AlarmActive, m_CommonTime, True, 192)
                If m_IsTrendPoint Then UpdateTrendData(m_FullTagPath & ".AlarmStatusLow", If(m_AlarmActive = True, 1.0, 0.0), CurrentTimeValue, True)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmActive") Then UpdateClientTagData(m_FullTagPath & ".LowLowAlarmActive", m_AlarmActive, m_CommonTime, True, 192)
                If CheckForNeedsPosting("AlarmStatusLowLow") Then UpdateClientTagData(m_FullTagPath & ".AlarmStatusLowLow", m_AlarmActive, m_CommonTime, True, 192)
                If m_IsTrendPoint Then UpdateTrendData(m_FullTagPath & ".AlarmStatusLowLow", If(m_AlarmActive = True, 1.0, 0.0), CurrentTimeValue, True)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmActive") Then UpdateClientTagData(m_FullTagPath & ".DigitalAlarmActive", m_AlarmActive, m_CommonTime, True, 192)
                If CheckForNeedsPosting("AlarmStatusDigital") Then UpdateClientTagData(m_FullTagPath & ".AlarmStatusDigital", m_AlarmActive, m_CommonTime, True, 192)
                If m_IsTrendPoint Then UpdateTrendData(m_FullTagPath & ".AlarmStatusDigital", If(m_AlarmActive = True, 1.0, 0.0), CurrentTimeValue, True)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmActive") Then UpdateClientTagData(m_FullTagPath & ".ROCAlarmActive", m_AlarmActive, m_CommonTime, True, 192)
                If CheckForNeedsPosting("AlarmStatusROC") Then UpdateClientTagData(m_FullTagPath & ".AlarmStatusROC", m_AlarmActive, m_CommonTime, True, 192)
                If m_IsTrendPoint Then UpdateTrendData(m_FullTagPath & ".AlarmStatusROC", If(m_AlarmActive = True, 1.0, 0.0), CurrentTimeValue, True)
            End If
            ' An activation always resets acknowledgement to False at the same time; a clear
            ' instead posts the delay remaining with False and 0 stored first.
            If m_AlarmActive = True Then
                UpdateAcknowledgedValue(False, CurrentTimeValue)
            Else
                UpdateTimeDelayRemaining(False, 0)
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameter: UpdateActiveValue: Main Exception: Tag: " & m_FullTagPathWithParameter & " Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Posts only the one Acknowledged tag for the first matching kind, checked through
    ''' CheckForNeedsPosting.
    ''' </summary>
    Friend Sub UpdateAcknowledgedValue(ByVal AckedState As Boolean, ByVal CurrentTimeValue As DateTime)
        Try
            m_AlarmAcknowledged = AckedState
            ' Moving m_CommonTime here means a later UpdateTimeDelayRemaining call posts with this
            ' time too.
            m_CommonTime = CurrentTimeValue
            If isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmAcknowledged") Then UpdateClientTagData(m_FullTagPath & ".HighHighAlarmAcknowledged", m_AlarmAcknowledged, m_CommonTime, True, 192)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmAcknowledged") Then UpdateClientTagData(m_FullTagPath & ".HighAlarmAcknowledged", m_AlarmAcknowledged, m_CommonTime, True, 192)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmAcknowledged") Then UpdateClientTagData(m_FullTagPath & ".LowAlarmAcknowledged", m_AlarmAcknowledged, m_CommonTime, True, 192)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmAcknowledged") Then UpdateClientTagData(m_FullTagPath & ".LowLowAlarmAcknowledged", m_AlarmAcknowledged, m_CommonTime, True, 192)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmAcknowledged") Then UpdateClientTagData(m_FullTagPath & ".DigitalAlarmAcknowledged", m_AlarmAcknowledged, m_CommonTime, True, 192)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmAcknowledged") Then UpdateClientTagData(m_FullTagPath & ".ROCAlarmAcknowledged", m_AlarmAcknowledged, m_CommonTime, True, 192)
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameter: UpdateAcknowledgedValue: Main Exception: Tag: " & m_FullTagPathWithParameter & " Exception: " & ex.Message)
        End Try
    End Sub

    Friend Sub UpdateTimeDelayRemaining(ByVal UseTimeRemainingFromAlarm As Boolean, ByVal TimeRemainingFromAlarm As Double)
        Try
            ' Both values are stored before the post below, where AlarmDelayTimeRemaining is
            ' called with no arguments.
            m_UseTimeRemainingFromAlarm = UseTimeRemainingFromAlarm
            m_TimeRemainingFromAlarm = TimeRemainingFromAlarm
            ' There is no ROC branch here, so a ROC parameter stores the two fields but posts
            ' nothing. The timestamp is m_CommonTime as last set by UpdateActiveValue or
            ' UpdateAcknowledgedValue.
            If isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmTimeDelayRemaining") Then UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeDelayRemaining", AlarmDelayTimeRemaining(), m_CommonTime, True, 192)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmTimeDelayRemaining") Then UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeDelayRemaining", AlarmDelayTimeRemaining(), m_CommonTime, True, 192)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmTimeDelayRemaining") Then UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeDelayRemaining", AlarmDelayTimeRemaining(), m_CommonTime, True, 192)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmTimeDelayRemaining") Then UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeDelayRemaining", AlarmDelayTimeRemaining(), m_CommonTime, True, 192)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmTimeDelayRemaining") Then UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeDelayRemaining", AlarmDelayTimeRemaining(), m_CommonTime, True, 192)
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassParameter: UpdateTimeDelayRemaining: Main Exception: Tag: " & m_FullTagPathWithParameter & " Exception: " & ex.Message)
        End Try
    End Sub

    Private Sub UpdatePolledTime(ByVal CurrentTimeValue As DateTime)
        ' Records the poll time and posts it through localTimeStampPolledClientUpdate; value and
        ' quality are left alone.
        m_LastTimeStampPolled = CurrentTimeValue
        localTimeStampPolledClientUpdate()
    End Sub

    Private Sub UpdateValueDriverDisabled(ByVal Value As Object, ByVal CurrentTimeValue As DateTime, Quality As Boolean)
        ' Passes the caller's quality through as given, with the same fixed FromOther arguments
        ' the bad-value routines use, so the value is posted without quality being forced to
        ' False.
        UpdateValue(Value, CurrentTimeValue, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
    End Sub

#End Region

End Class
