' Property accessors that read and write a parameter's alarm settings, most of which live in an
' alarm object (m_ParameterAlarm) that is created only when a setter receives a non-default value.
' The alarm setters store the new value and then publish the stored value to a client tag, using
' OASClientTags.UpdateClientTagData and a name suffix chosen by the parameter's kind (HighHigh,
' High, Low, LowLow, Digital or ROC). CheckForNeedsPosting gates each of these posts. The enable,
' latch and limit-writes setters also write the value back through UpdateFileValueFromParameter
' when the parameter comes from a binary, text or XML file. When a stored alarm value really
' changes, the setter asks the parent tag to run ProcessAlarms again, and ROC changes first call
' ResetROCIfNotEnabled. Getters return False, 0, "" or NegativeAndPositive when no alarm object
' exists, so reading a setting never creates one.
Imports System.Runtime.Serialization

Partial Friend Class ClassParameter
    Implements ISerializable
#Region "Classwide Declarations"
#End Region

    ''' <summary>
    ''' Turns on or off an alarm of a parameter. Typically called from a PLC
    ''' </summary>
    Public Property AlarmEnable() As Boolean
        Get
            ' With no alarm object the alarm counts as disabled; the getter reports False without
            ' creating the object.
            If m_ParameterAlarm Is Nothing Then
                Return False
            Else
                Return m_ParameterAlarm.m_AlarmEnable
            End If
        End Get
        Set(value As Boolean)
            Try
                ' bAlarmChanged records whether the stored flag really moved. Only a real change
                ' re-runs alarm processing at the end, so repeated writes of the same value from a
                ' PLC only republish the tag.
                Dim bAlarmChanged As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    If m_ParameterAlarm.m_AlarmEnable <> value Then
                        bAlarmChanged = True
                    End If
                    ' The value is assigned even when it is unchanged, so the posting below always
                    ' sends the current stored value.
                    m_ParameterAlarm.m_AlarmEnable = value
                Else
                    ' Writing False when no alarm object exists creates nothing: the getter
                    ' already reports False, nothing is posted and ProcessAlarms is not called.
                    ' Only the file write-back further down still runs.
                    If value = True Then
                        ' The enable flag is the first constructor argument. The other setters in
                        ' this file put their value at position 2 (log as event), 3 (priority), 4
                        ' (group), 5 (delay), 6 (deadband), 21 (ROC type) or 26 (latch), and every
                        ' other argument starts at zero, empty, False or Date.MinValue.
                        m_ParameterAlarm = New ClassParameterAlarm(value, False, 0, "", 0, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, False)
                        bAlarmChanged = True
                    End If
                End If
                ' The If/ElseIf chain tests the kinds in a fixed order (HighHigh, High, Low,
                ' LowLow, Digital, ROC), so a parameter flagged as more than one kind posts only
                ' under the first match. For example, a High parameter whose m_FullTagPath is
                ' "Tank1" posts to "Tank1.HighAlarmEnable".
                If m_ParameterAlarm IsNot Nothing Then
                    If isHighHighParam Then
                        ' The attribute name passed to CheckForNeedsPosting is the same suffix
                        ' used in the tag path, and the post is skipped whenever the check returns
                        ' False.
                        If CheckForNeedsPosting("HighHighAlarmEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmEnable", m_ParameterAlarm.m_AlarmEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmEnable", m_ParameterAlarm.m_AlarmEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmEnable", m_ParameterAlarm.m_AlarmEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmEnable", m_ParameterAlarm.m_AlarmEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmEnable", m_ParameterAlarm.m_AlarmEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmEnable", m_ParameterAlarm.m_AlarmEnable, m_CommonTime, True, 192)
                        End If
                    End If
                End If
                ' For file-sourced parameters the raw incoming value is written back under the
                ' attribute name "AlarmEnable". This happens whether or not the value changed and
                ' whether or not an alarm object exists.
                If m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                    UpdateFileValueFromParameter(value, m_CommonTime, "AlarmEnable", True)
                End If
                ' bAlarmChanged is only set in branches where m_ParameterAlarm exists, so the
                ' object can be dereferenced here.
                If bAlarmChanged = True Then
                    ' When a ROC alarm is switched off, the parent resets its ROC state before
                    ' ProcessAlarms runs, so alarm evaluation sees the reset state.
                    If m_ParameterAlarm.m_AlarmEnable = False Then
                        If isROCParam Then
                            m_ParentTag.ResetROCIfNotEnabled(False)
                        End If
                    End If
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If

            Catch ex As Exception
                ' Any exception ends the setter with at most this log line. Steps already done,
                ' such as storing the value or posting it, are not undone.
                If m_LogErrors Then LogError("ClassParameter: AlarmEnable: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Turns on or off the alarm latch enable
    ''' </summary>
    Public Property LatchEnable() As Boolean
        Get
            If m_ParameterAlarm Is Nothing Then
                Return False
            Else
                Return m_ParameterAlarm.m_LatchEnable
            End If
        End Get
        Set(value As Boolean)
            Try
                ' The change tracking works as in AlarmEnable: an unchanged value is republished
                ' but does not trigger alarm processing.
                Dim bAlarmChanged As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    If m_ParameterAlarm.m_LatchEnable <> value Then
                        bAlarmChanged = True
                    End If
                    m_ParameterAlarm.m_LatchEnable = value
                Else
                    ' Writing False with no alarm object creates nothing, because the getter
                    ' already reports False for that case.
                    If value = True Then
                        ' The latch flag is the last constructor argument, and the enable flag
                        ' stays False. Creating the object just to latch therefore leaves the
                        ' alarm itself disabled.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, value)
                        bAlarmChanged = True
                    End If
                End If
                ' The tag suffix follows the pattern <Kind>AlarmLatchEnable, and posting happens
                ' only when an alarm object exists.
                If m_ParameterAlarm IsNot Nothing Then
                    If isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmLatchEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmLatchEnable", m_ParameterAlarm.m_LatchEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmLatchEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmLatchEnable", m_ParameterAlarm.m_LatchEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmLatchEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmLatchEnable", m_ParameterAlarm.m_LatchEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmLatchEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmLatchEnable", m_ParameterAlarm.m_LatchEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmLatchEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmLatchEnable", m_ParameterAlarm.m_LatchEnable, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmLatchEnable") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmLatchEnable", m_ParameterAlarm.m_LatchEnable, m_CommonTime, True, 192)
                        End If
                    End If
                End If
                ' File-sourced parameters persist the incoming value under "LatchEnable", whether
                ' or not it changed.
                If m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                    UpdateFileValueFromParameter(value, m_CommonTime, "LatchEnable", True)
                End If
                ' Unlike AlarmEnable, a latch change on a ROC parameter does not call
                ' ResetROCIfNotEnabled; it only re-runs alarm processing.
                If bAlarmChanged = True Then
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassParameter: LatchEnable: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Numeric values written to PLC will only be written for the first value when written. 
    ''' This will require the value to be cycled through zero to another number to issue another write
    ''' </summary>
    Public Property LimitWrites() As Boolean
        Get
            ' The flag is stored on the parameter itself, not in the alarm object, so it survives
            ' when no alarm object exists.
            Return m_LimitWrites
        End Get
        Set(value As Boolean)
            Try
                ' The value is stored before posting, so the stored flag is kept even if a post
                ' below throws.
                m_LimitWrites = value

                ' Although the flag does not live in the alarm object, it is only posted when an
                ' alarm object exists. A parameter with no alarm settings stores the flag
                ' silently.
                If m_ParameterAlarm IsNot Nothing Then
                    If isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmLimitWrites") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmLimitWrites", m_LimitWrites, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmLimitWrites") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmLimitWrites", m_LimitWrites, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmLimitWrites") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmLimitWrites", m_LimitWrites, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmLimitWrites") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmLimitWrites", m_LimitWrites, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmLimitWrites") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmLimitWrites", m_LimitWrites, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmLimitWrites") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmLimitWrites", m_LimitWrites, m_CommonTime, True, 192)
                        End If
                    End If
                End If
                ' This setter never calls ProcessAlarms; changing the flag alone does not
                ' re-evaluate alarms.
                If m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                    UpdateFileValueFromParameter(value, m_CommonTime, "LimitWrites", True)
                End If
            Catch ex As Exception
                If m_LogErrors Then LogError("ClassParameter: LimitWrites: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Turns on or off the log as event
    ''' </summary>
    Public Property LogAsEvent() As Boolean
        Get
            If m_ParameterAlarm Is Nothing Then
                Return False
            Else
                Return m_ParameterAlarm.m_LogAsEvent
            End If
        End Get
        Set(value As Boolean)
            Try
                ' Creating the alarm object in this setter does not set bAlarmChanged. So the
                ' first True written to a parameter with no alarm object posts the value but does
                ' not run ProcessAlarms, while later changes do.
                Dim bAlarmChanged As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    If m_ParameterAlarm.m_LogAsEvent <> value Then
                        bAlarmChanged = True
                    End If
                    m_ParameterAlarm.m_LogAsEvent = value
                Else
                    ' False with no alarm object creates nothing, because the getter's default is
                    ' already False.
                    If value = True Then
                        m_ParameterAlarm = New ClassParameterAlarm(False, value, 0, "", 0, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, False)
                    End If
                End If
                ' bLogAsEvent falls back to False when no alarm object exists, so this setter can
                ' post without the object.
                Dim bLogAsEvent As Boolean
                If m_ParameterAlarm Is Nothing Then
                    bLogAsEvent = False
                Else
                    bLogAsEvent = m_ParameterAlarm.m_LogAsEvent
                End If
                ' Unlike the other alarm setters, this posting is not guarded by an alarm-object
                ' check. A parameter without alarm settings still publishes False to its
                ' <Kind>AlarmLogAsEvent tag.
                If isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmLogAsEvent") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmLogAsEvent", bLogAsEvent, m_CommonTime, True, 192)
                    End If
                ElseIf isHighParam Then
                    If CheckForNeedsPosting("HighAlarmLogAsEvent") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmLogAsEvent", bLogAsEvent, m_CommonTime, True, 192)
                    End If
                ElseIf isLowParam Then
                    If CheckForNeedsPosting("LowAlarmLogAsEvent") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmLogAsEvent", bLogAsEvent, m_CommonTime, True, 192)
                    End If
                ElseIf isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmLogAsEvent") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmLogAsEvent", bLogAsEvent, m_CommonTime, True, 192)
                    End If
                ElseIf isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmLogAsEvent") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmLogAsEvent", bLogAsEvent, m_CommonTime, True, 192)
                    End If
                ElseIf isROCParam Then
                    If CheckForNeedsPosting("ROCAlarmLogAsEvent") Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmLogAsEvent", bLogAsEvent, m_CommonTime, True, 192)
                    End If
                End If
                ' No file write-back happens for this setting, unlike the enable, latch and
                ' limit-writes setters.
                If bAlarmChanged = True Then
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassParameter: LogAsEvent: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Sets or returns the priority of the given condition value
    ''' </summary>
    Public Property AlarmPriority() As Integer
        Get
            If m_ParameterAlarm Is Nothing Then
                Return 0
            Else
                Return m_ParameterAlarm.m_AlarmPriority
            End If
        End Get
        Set(value As Integer)
            Try
                ' Creating the object from a non-zero priority does not set bAlarmChanged; only a
                ' change to an existing object triggers ProcessAlarms.
                Dim bAlarmChanged As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    If m_ParameterAlarm.m_AlarmPriority <> value Then
                        bAlarmChanged = True
                    End If
                    m_ParameterAlarm.m_AlarmPriority = value
                Else
                    ' A priority of 0 with no alarm object creates nothing, because 0 is the
                    ' getter's default. Negative values are accepted and stored as given.
                    If value <> 0 Then
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, value, "", 0, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, False)
                    End If
                End If
                ' The stored priority, not the raw argument, is posted; the two are equal once the
                ' object exists.
                If m_ParameterAlarm IsNot Nothing Then
                    If isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmPriority") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmPriority", m_ParameterAlarm.m_AlarmPriority, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmPriority") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmPriority", m_ParameterAlarm.m_AlarmPriority, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmPriority") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmPriority", m_ParameterAlarm.m_AlarmPriority, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmPriority") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmPriority", m_ParameterAlarm.m_AlarmPriority, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmPriority") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmPriority", m_ParameterAlarm.m_AlarmPriority, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmPriority") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmPriority", m_ParameterAlarm.m_AlarmPriority, m_CommonTime, True, 192)
                        End If
                    End If
                End If
                ' Only a changed priority on an existing alarm object re-runs alarm processing.
                If bAlarmChanged = True Then
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassParameter: AlarmPriority: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Sets or returns the existing alarm group
    ''' </summary>
    Public Property AlarmGroup() As String
        Get
            If m_ParameterAlarm Is Nothing Then
                Return ""
            Else
                Return m_ParameterAlarm.m_AlarmGroup
            End If
        End Get
        Set(value As String)
            Try
                Dim bAlarmChanged As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' Visual Basic string comparison treats Nothing and "" as equal, so replacing
                    ' one with the other is not counted as a change.
                    If m_ParameterAlarm.m_AlarmGroup <> value Then
                        bAlarmChanged = True
                    End If
                    m_ParameterAlarm.m_AlarmGroup = value
                Else
                    ' An empty group with no alarm object creates nothing, because the getter
                    ' already returns "".
                    If value <> "" Then
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, value, 0, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, False)
                    End If
                End If
                ' The group name is posted to the <Kind>AlarmGroup tag for whichever kind matches
                ' first in the chain.
                If m_ParameterAlarm IsNot Nothing Then
                    If isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmGroup") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmGroup", m_ParameterAlarm.m_AlarmGroup, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmGroup") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmGroup", m_ParameterAlarm.m_AlarmGroup, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmGroup") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmGroup", m_ParameterAlarm.m_AlarmGroup, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmGroup") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmGroup", m_ParameterAlarm.m_AlarmGroup, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmGroup") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmGroup", m_ParameterAlarm.m_AlarmGroup, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmGroup") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmGroup", m_ParameterAlarm.m_AlarmGroup, m_CommonTime, True, 192)
                        End If
                    End If
                End If
                If bAlarmChanged = True Then
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If

                ' Any non-empty group is recorded in colAlarmGroups, keyed and valued by its name,
                ' even when it did not change. An empty value skips registration.
                If value <> "" Then
                    ' The lock makes the ContainsKey check and the Add one step, so two setters
                    ' registering the same new group cannot both try to add it.
                    SyncLock colAlarmGroups
                        ' The existence check stops a duplicate-key exception when many parameters
                        ' share a group. Nothing here removes a name, so a group that is no longer
                        ' used stays registered.
                        If colAlarmGroups.ContainsKey(value) = False Then
                            colAlarmGroups.Add(value, value)
                        End If
                    End SyncLock
                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassParameter: AlarmGroup: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Returns the time remaining for an alarm to clear based on the existing time of the existing alarm.
    ''' </summary>
    Friend Function AlarmDelayTimeRemaining() As Double
        ' When the parameter is using the remaining time from an existing alarm, that figure is
        ' returned. Otherwise the full configured delay is returned, widened to Double. For
        ' example, a delay of 10 with the flag off gives 10.0, and with no alarm object it gives
        ' 0.
        If m_UseTimeRemainingFromAlarm = True Then
            Return m_TimeRemainingFromAlarm
        Else
            Return AlarmDelayTime
        End If
    End Function
    ''' <summary>
    ''' Returns the time remaining from an existing alarm on the parameter. If not enabled or used return 0.
    ''' </summary>
    Friend Function TimeRemainingFromAlarm() As Double
        ' This gives the same figure as AlarmDelayTimeRemaining when the flag is set, but returns
        ' 0 instead of the full delay when it is not.
        If m_UseTimeRemainingFromAlarm = True Then
            Return m_TimeRemainingFromAlarm
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' The time in seconds for delays specific to the type of alarm. High, High/High, Low, Low/Low Alarms, and Digital. 
    ''' ROC delay time uses SampleRate for all functionality for ROC operations. 
    ''' </summary>
    Public Property AlarmDelayTime() As Integer
        Get
            If m_ParameterAlarm Is Nothing Then
                Return 0
            Else
                Return m_ParameterAlarm.m_AlarmDelayTime
            End If
        End Get
        Set(value As Integer)
            Try
                ' With no initializer, bAlarmChanged starts as False, as Visual Basic does for
                ' every Boolean.
                Dim bAlarmChanged As Boolean
                ' ROC parameters are clamped to a minimum of 1, so 0 or -5 becomes 1. As a result,
                ' a ROC parameter with no alarm object always creates one below, while other kinds
                ' skip creation on 0.
                If isROCParam Then
                    If value < 1 Then
                        value = 1
                    End If
                End If
                If m_ParameterAlarm IsNot Nothing Then
                    ' The comparison uses the clamped value, so writing 0 to a ROC parameter
                    ' already at 1 is not a change.
                    If value <> m_ParameterAlarm.m_AlarmDelayTime Then
                        bAlarmChanged = True
                    End If
                    m_ParameterAlarm.m_AlarmDelayTime = value
                Else
                    ' For non-ROC kinds a delay of 0 with no alarm object creates nothing.
                    ' Negative delays are not clamped for these kinds.
                    If value <> 0 Then
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", value, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, False)
                    End If
                End If
                If m_ParameterAlarm IsNot Nothing Then
                    If isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmTimeDelay") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeDelay", m_ParameterAlarm.m_AlarmDelayTime, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmTimeDelay") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeDelay", m_ParameterAlarm.m_AlarmDelayTime, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmTimeDelay") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeDelay", m_ParameterAlarm.m_AlarmDelayTime, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmTimeDelay") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeDelay", m_ParameterAlarm.m_AlarmDelayTime, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmTimeDelay") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeDelay", m_ParameterAlarm.m_AlarmDelayTime, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        ' For ROC parameters the delay is published under the ROCAlarmSampleRate
                        ' name rather than a TimeDelay name.
                        If CheckForNeedsPosting("ROCAlarmSampleRate") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmSampleRate", m_ParameterAlarm.m_AlarmDelayTime, m_CommonTime, True, 192)
                        End If
                    End If
                    ' The remaining time is republished for every kind except ROC. It comes from
                    ' AlarmDelayTimeRemaining, which yields the newly stored delay unless a
                    ' remaining time from an existing alarm is in use.
                    If isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmTimeDelayRemaining") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeDelayRemaining", AlarmDelayTimeRemaining, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmTimeDelayRemaining") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeDelayRemaining", AlarmDelayTimeRemaining, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmTimeDelayRemaining") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeDelayRemaining", AlarmDelayTimeRemaining, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmTimeDelayRemaining") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeDelayRemaining", AlarmDelayTimeRemaining, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmTimeDelayRemaining") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeDelayRemaining", AlarmDelayTimeRemaining, m_CommonTime, True, 192)
                        End If
                    End If
                End If
                ' Creating the object on a first non-zero delay does not set bAlarmChanged, so
                ' only an existing object's change reaches this block.
                If bAlarmChanged = True Then
                    ' A changed ROC sample rate makes the parent reset its ROC state, passing
                    ' True, before alarms are re-evaluated.
                    If isROCParam Then
                        m_ParentTag.ResetROCIfNotEnabled(True)
                    End If
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassParameter: AlarmDelayTime: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The amount the value must change in order to clear for alarm clearance.
    ''' </summary>
    Public Property AlarmDeadband() As Double
        Get
            ' The getter returns 0 when no alarm object exists, which is also the value that
            ' creates nothing in the setter.
            If m_ParameterAlarm Is Nothing Then
                Return 0
            Else
                Return m_ParameterAlarm.m_AlarmDeadband
            End If
        End Get
        Set(value As Double)
            Try
                Dim bAlarmChanged As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' Doubles are compared exactly, so even a tiny difference such as 1.0 versus
                    ' 1.0000001 counts as a change and triggers alarm processing.
                    If m_ParameterAlarm.m_AlarmDeadband <> value Then
                        bAlarmChanged = True
                    End If
                    m_ParameterAlarm.m_AlarmDeadband = value
                Else
                    ' A deadband of 0 with no alarm object creates nothing. Negative values are
                    ' accepted as given.
                    If value <> 0 Then
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, value, False, "", "", 0, False, 0, 0, 0, 0, False, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, False)
                    End If
                End If
                ' This chain has no Digital branch, so a digital parameter stores the deadband but
                ' publishes nothing.
                If m_ParameterAlarm IsNot Nothing Then
                    If isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmDeadband") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDeadband", m_ParameterAlarm.m_AlarmDeadband, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmDeadband") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDeadband", m_ParameterAlarm.m_AlarmDeadband, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmDeadband") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDeadband", m_ParameterAlarm.m_AlarmDeadband, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmDeadband") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDeadband", m_ParameterAlarm.m_AlarmDeadband, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmDeadband") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDeadband", m_ParameterAlarm.m_AlarmDeadband, m_CommonTime, True, 192)
                        End If
                    End If
                End If
                If bAlarmChanged = True Then
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassParameter: AlarmDeadband: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Returns a value of 0-2 for a rate of change alarm. 0 represents Negative and Positive changes, 1 
    ''' represents negative changes only. and 2 positive changes only.
    ''' </summary>
    Public Property ROCAlarmType() As ROCAlarmTypes
        Get
            ' With no alarm object the type reads as NegativeAndPositive.
            If m_ParameterAlarm Is Nothing Then
                Return ROCAlarmTypes.NegativeAndPositive
            Else
                ' Stored codes 0, 1 and 2 map to the three enum members. Any other stored value
                ' matches no Case, so the getter falls through and returns the enum's default
                ' value.
                Select Case m_ParameterAlarm.m_ROCAlarmType
                    Case 0
                        Return ROCAlarmTypes.NegativeAndPositive
                    Case 1
                        Return ROCAlarmTypes.NegativeOnly
                    Case 2
                        Return ROCAlarmTypes.PositiveOnly
                End Select
            End If
        End Get
        Set(value As ROCAlarmTypes)
            Try
                Dim bAlarmChanged As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' The stored code is compared with the enum value and then replaced. No range
                    ' check is made, so an out-of-range enum value is stored as it is.
                    If m_ParameterAlarm.m_ROCAlarmType <> value Then
                        bAlarmChanged = True
                    End If
                    m_ParameterAlarm.m_ROCAlarmType = value
                Else
                    ' With no alarm object only a non-zero type creates one, because 0 matches the
                    ' getter's NegativeAndPositive default.
                    If value <> 0 Then
                        ' The ROC type is the twenty-first constructor argument, and every other
                        ' setting starts at its default.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Date.MinValue, Date.MinValue, False, "", value, "", "", "", False, False)
                    End If
                End If
                ' The enum member's name, not its number, is posted. A stored code outside 0 to 2
                ' leaves sROCType as "", and that empty string is what gets posted.
                Dim sROCType As String = ""
                If m_ParameterAlarm Is Nothing Then
                    sROCType = ROCAlarmTypes.NegativeAndPositive.ToString
                Else
                    Select Case m_ParameterAlarm.m_ROCAlarmType
                        Case 0
                            sROCType = ROCAlarmTypes.NegativeAndPositive.ToString
                        Case 1
                            sROCType = ROCAlarmTypes.NegativeOnly.ToString
                        Case 2
                            sROCType = ROCAlarmTypes.PositiveOnly.ToString
                    End Select
                End If
                If m_ParameterAlarm IsNot Nothing Then
                    ' Only ROC parameters publish this setting, and the tag name has no kind
                    ' prefix beyond ROC.
                    If isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmType") Then
                            OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmType", sROCType, m_CommonTime, True, 192)
                        End If
                    End If
                End If
                ' A changed type re-runs alarm processing without the ROC reset that enable and
                ' sample-rate changes perform.
                If bAlarmChanged = True Then
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassParameter: ROCAlarmType: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' When used this will take any values after a null in the value. Social Security numbers are a typical case.
    ''' </summary>
    Public Property TrimAtFirstNull() As Boolean
        Get
            Return m_TrimAtFirstNull
        End Get
        Set(value As Boolean)
            ' This setter has no Try/Catch, so an exception thrown while posting reaches the
            ' caller, unlike the alarm setters. It does not write to a file or call ProcessAlarms.
            m_TrimAtFirstNull = value
            ' The flag is stored for every parameter but published only for value parameters.
            If isValueParam Then

                If CheckForNeedsPosting("TrimAtFirstNull") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TrimAtFirstNull", m_TrimAtFirstNull, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Resets the values back to its default value on startup when true.
    ''' </summary>
    Public Property ResetValue() As Boolean
        Get
            Return m_ResetValue
        End Get
        Set(value As Boolean)
            ' Like TrimAtFirstNull, the value is stored first and published only for value
            ' parameters. There is no error handling, file write-back or alarm processing.
            m_ResetValue = value
            If isValueParam Then

                If CheckForNeedsPosting("ResetValue") Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ResetValue", m_ResetValue, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

End Class
