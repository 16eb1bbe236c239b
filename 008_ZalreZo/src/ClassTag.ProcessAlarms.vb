' Checks a tag's value against up to six optional limits and turns state changes into
' ClassAlarmToProcess records on the shared FENREVELAlarms.AlarmsToProcessQueue. Tag fields keep
' each level's state between calls: alarm and event flags, the text captured at activation, and a
' one-shot latch-reset flag set from ResetName. Each pass decides whether anything needs
' evaluating, then walks the levels in a fixed order, Hi, HiHi, Lo, LoLo, digital, ROC, so a HiHi
' or LoLo activation can retract a Hi or Lo alarm raised just before. Time-on counters follow each
' change and get a one-time sync.
Partial Friend Class ClassTag
    Implements System.Runtime.Serialization.ISerializable

#Region "Process Alarms"
    ''' <summary>
    ''' Evaluates every configured limit of this tag for one pass and queues each state change.
    ''' localDateTime stamps every queued record and every UpdateActiveValue call. The wall clock is
    ''' read only for the enable checks. ResetName requests a latch reset for one level on this
    ''' pass.
    ''' </summary>
    Friend Sub ProcessAlarms(ByVal localDateTime As DateTime, Optional ByVal ResetName As String = "", Optional ByVal FromRemoteService As Boolean = False)  'reset name is used when latching is configured
        'This processes the Alarm information. It determines if a alarm should be logged or deactivated.
        'container for the alarms to be processed,

        TestInstrumentation.IncrementAlarmEval(m_Name)

        ' Unknown reset names set no flag. They are still passed to AddAlarmIDToLatchReset below
        ' unless FromRemoteService is True.
        If ResetName <> "" Then
            ' Each recognised name sets exactly one level's flag, so one call can request a reset
            ' for one level only. The flag is read in two places. In the keep-going checks below,
            ' a pending reset keeps the pass alive for a level that is not being processed. In
            ' that level's clear tests, it lets a latched alarm or event clear on this pass once
            ' its value, digital state or ROC condition allows.
            Select Case ResetName
                Case "HighHighAlarmLatchReset"
                    m_HiHiLatchReset = True
                Case "HighAlarmLatchReset"
                    m_HiLatchReset = True
                Case "LowAlarmLatchReset"
                    m_LoLatchReset = True
                Case "LowLowAlarmLatchReset"
                    m_LoLoLatchReset = True
                Case "DigitalAlarmLatchReset"
                    m_DigLatchReset = True
                Case "ROCAlarmLatchReset"
                    m_ROCLatchReset = True
            End Select
            ' Full tag name: ReferencePath "Area1" and Name "Tank" give "Area1.Tank". With an
            ' empty path it is just the name.
            Dim tagName As String = m_Name
            If m_ReferencePath <> "" Then
                tagName = m_ReferencePath & "." & m_Name
            End If
            'need to generate an alarm cleared event
            If FromRemoteService = False Then
                ' The reset is passed on with the full tag name before the processing gate is
                ' checked, so it is handed over even on a call whose evaluation is then skipped.
                ' With FromRemoteService True only the local flag above is set and nothing is
                ' passed on.
                FENREVELAlarms.AddAlarmIDToLatchReset(tagName, ResetName)
            End If
        End If

        'check to see if we should exit right away
        If Not (m_WaitOnProcessingAlarms Or Not ModuleCommon.OKToProcessAlarms) Then
        ' The If above lets evaluation run only when m_WaitOnProcessingAlarms is False and
        ' ModuleCommon.OKToProcessAlarms is True, and both are read once per call. When the gate
        ' is closed nothing below runs, including the final clearing of the six latch-reset flags.
        ' A reset set above therefore stays pending and is applied on the first later call that
        ' gets through. This outer Try catches whatever the inner blocks do not, and in either
        ' case control still reaches that final clearing.
        Try
            Dim localCurrentTime As DateTime
            ' Despite its name, localWasInAlarmState is the keep-going flag for this pass. It ends
            ' True when any limit is being processed, is latched or has a reset pending, when any
            ' level still holds an alarm or event, or when the tag has not finished a first pass.
            ' If it stays False the pass stops before any limit block runs.
            Dim localWasInAlarmState As Boolean = False

            ' A tag with no limits at all exits here. Pending latch resets are dropped so they
            ' cannot apply later, after a limit has been added. m_ProcessedAlarmsOnce stays False,
            ' so the first-pass counter sync below waits until a limit exists.
            If HighHighAlarmLimit Is Nothing And HighAlarmLimit Is Nothing And LowAlarmLimit Is Nothing And LowLowAlarmLimit Is Nothing And DigitalAlarmLimit Is Nothing And ROCAlarmLimit Is Nothing Then
                ' The flags are cleared here because this Exit Sub leaves before the end-of-pass
                ' clearing further down can run.
                m_HiHiLatchReset = False
                m_HiLatchReset = False
                m_LoLatchReset = False
                m_LoLoLatchReset = False
                m_DigLatchReset = False
                m_ROCLatchReset = False
                Exit Sub
            End If

            ' This time is used only to ask each limit and the tag whether alarming is enabled
            ' now. It follows the same UTC or local choice as the rest of the service.
            If ModuleCommon.TimeStampIsUTC Then
                localCurrentTime = Date.UtcNow
            Else
                localCurrentTime = Date.Now
            End If

            'process alarms
            Dim processingHiHi As Boolean = False
            Dim processingHi As Boolean = False
            Dim processingLo As Boolean = False
            Dim processingLoLo As Boolean = False
            Dim processingDig As Boolean = False
            Dim processingROC As Boolean = False
            ' Declared for the whole method. It stays False when the tag value cannot be read as a
            ' digital state, and the digital records then carry 0.
            Dim DigitalValue As Boolean

            ' A limit is processed only when both the tag and the limit are enabled. Disabling the
            ' tag sends every configured limit into its disabled-clear branch below.
            Dim TagAlarmIsEnabled As Boolean = Value.IsAlarmEnabled(localCurrentTime)

            ' A limit that is not processed still keeps the pass going when it is latched or has a
            ' reset pending, so its disabled branch can clear any state.
            If Not (HighHighAlarmLimit Is Nothing) Then
                ' And is not short-circuit, so the limit's IsAlarmEnabled is called even when the
                ' tag is disabled. Example: with the limit enabled and the tag disabled,
                ' processingHiHi stays False. If the limit has LatchEnable set, the ElseIf still
                ' keeps the pass going so the disabled branch can clear any HiHi state.
                If HighHighAlarmLimit.IsAlarmEnabled(localCurrentTime) And TagAlarmIsEnabled Then
                    processingHiHi = True
                    localWasInAlarmState = True
                ElseIf HighHighAlarmLimit.LatchEnable Or m_HiHiLatchReset Then
                    localWasInAlarmState = True
                End If
            End If
            ' The same three-way test repeats for the other five levels. A level with no limit
            ' configured changes neither its processing flag nor localWasInAlarmState.
            If Not (HighAlarmLimit Is Nothing) Then
                If HighAlarmLimit.IsAlarmEnabled(localCurrentTime) And TagAlarmIsEnabled Then
                    processingHi = True
                    localWasInAlarmState = True
                ElseIf HighAlarmLimit.LatchEnable Or m_HiLatchReset Then
                    localWasInAlarmState = True
                End If
            End If
            If Not (LowAlarmLimit Is Nothing) Then
                If LowAlarmLimit.IsAlarmEnabled(localCurrentTime) And TagAlarmIsEnabled Then
                    processingLo = True
                    localWasInAlarmState = True
                ElseIf LowAlarmLimit.LatchEnable Or m_LoLatchReset Then
                    localWasInAlarmState = True
                End If
            End If
            If Not (LowLowAlarmLimit Is Nothing) Then
                If LowLowAlarmLimit.IsAlarmEnabled(localCurrentTime) And TagAlarmIsEnabled Then
                    processingLoLo = True
                    localWasInAlarmState = True
                ElseIf LowLowAlarmLimit.LatchEnable Or m_LoLoLatchReset Then
                    localWasInAlarmState = True
                End If
            End If
            If Not (DigitalAlarmLimit Is Nothing) Then
                ' Digital enabling uses only the two enable checks. The tag's quality, and whether
                ' its value reads as a digital state, are tested later inside the digital block.
                If DigitalAlarmLimit.IsAlarmEnabled(localCurrentTime) And TagAlarmIsEnabled Then
                    processingDig = True
                    localWasInAlarmState = True
                ElseIf DigitalAlarmLimit.LatchEnable Or m_DigLatchReset Then
                    localWasInAlarmState = True
                End If
            End If
            If Not (ROCAlarmLimit Is Nothing) Then
                ' The ROC enable test is the same. Whether a rate-of-change condition is present
                ' is looked at only inside the ROC block.
                If ROCAlarmLimit.IsAlarmEnabled(localCurrentTime) And TagAlarmIsEnabled Then
                    processingROC = True
                    localWasInAlarmState = True
                ElseIf ROCAlarmLimit.LatchEnable Or m_ROCLatchReset Then
                    localWasInAlarmState = True
                End If
            End If

            'if was processing, make sure to continue processing even if now we are not processing (clearing alarms)
            If Not localWasInAlarmState Then
                ' Without this check, a level that was processed on an earlier pass but is now
                ' disabled, unlatched and without a reset would never reach its disabled branch.
                ' Its alarm or event would then stay active and no clear record would be queued.
                ' So any alarm or event flag still set on any level keeps the pass going, and so
                ' does a tag that has not yet finished a first pass.
                If m_HiHiEventActive Or
                        m_HiHiAlarmActive Or
                        m_HiEventActive Or
                        m_HiAlarmActive Or
                        m_LoEventActive Or
                        m_LoAlarmActive Or
                        m_LoLoEventActive Or
                        m_LoLoAlarmActive Or
                        m_DigEventActive Or
                        m_DigAlarmActive Or
                        m_ROCEventActive Or
                        m_ROCAlarmActive Or
                        m_ProcessedAlarmsOnce = False Then
                    localWasInAlarmState = True
                End If
            End If

            ' These run before the exit below, so they run on every pass that gets past the
            ' no-limits check, even when nothing else is processed.
            PerformCheckForOneOrMoreAlarmsDisabled(localCurrentTime)
            ' Both calls run after the keep-going decision and before the exit below. Each sees
            ' the alarm and event flags as they stand before any level block changes them on this
            ' pass.
            PerformCheckForOneOrMoreAlarmsPotentiallyDisabled()

            'check to see if should continue
            If Not localWasInAlarmState Then
                ' Reaching this exit means no configured limit is processed, latched or has a
                ' reset pending, no level holds an alarm or event, and the first pass is done. Any
                ' reset flags left have nothing to act on and are dropped.
                m_HiHiLatchReset = False
                m_HiLatchReset = False
                m_LoLatchReset = False
                m_LoLoLatchReset = False
                m_DigLatchReset = False
                m_ROCLatchReset = False
                Exit Sub
            End If

            ' alm is reused for every record in the blocks below. Each record is enqueued before
            ' alm is pointed at the next one.
            Dim alm As ClassAlarmToProcess
            ' This inner Try covers all six level blocks. An exception in any of them is logged
            ' with the tag name and ends limit evaluation for this pass, so later levels are not
            ' evaluated. The time-on sync and the latch-reset clearing after it still run. Flags
            ' already changed before the exception keep their new values.
            Try
                ' FuCodeEx is the prefix of every record ID, and each record adds a level suffix.
                ' Tag Tank under path Area1 yields "Area1.Tank_Hi" for the high alarm and
                ' "Area1.Tank_Hi_Event" for its event. With no path the ID is plain "Tank_Hi". It
                ' is built the same way as tagName above, which exists only inside the reset
                ' block.
                Dim FuCodeEx As String
                'alarms are going to be logged as EventID_Hi

                If m_ReferencePath = "" Then
                    FuCodeEx = m_Name
                Else
                    FuCodeEx = m_ReferencePath + "." + m_Name
                End If

                ' Hi is evaluated before HiHi. When a value crosses both limits in one pass, the
                ' Hi alarm is raised first. In alarm mode with ClearHiAndLoAlarms set, the HiHi
                ' block then retracts it a moment later. Reordering the blocks would change which
                ' records are queued.
                If Not (HighAlarmLimit Is Nothing) Then
                    Dim localDoubleHiLimit As Double
                    Try
                        ' The limit goes into each record as a Double. A limit that does not
                        ' convert is logged as Double.MinValue and does not stop the record.
                        localDoubleHiLimit = CType(HighAlarmLimit.Value, Double)
                    Catch ex As Exception
                        localDoubleHiLimit = Double.MinValue
                    End Try
                    ' This level has three outcomes per pass. If the activation test passes,
                    ' LogAsEvent chooses event or alarm mode. If the test fails, the Else branch
                    ' tries deadband clears. If processingHi is False, the disabled branch clears
                    ' outright. A bad-quality value fails the activation test, and every clear in
                    ' the Else branch also needs good quality, so the Hi state holds until quality
                    ' returns.
                    If processingHi Then
                        ' Activation needs all four conditions: value at or above the limit, value
                        ' below OutOfRange, and good quality on both the tag and the limit.
                        ' Example: with limit 80 and OutOfRange 1000, 85 activates and 1000 does
                        ' not. And evaluates every operand, so the CDbl conversions run even when
                        ' quality is bad. A value or limit that does not convert to Double throws
                        ' to the catch after the ROC block, and no limit after this one is
                        ' evaluated on this pass.
                        If (CDbl(Value.Value) >= CDbl(HighAlarmLimit.Value)) And
                               (CDbl(Value.Value) < HighAlarmLimit.OutOfRange) And
                               (Value.Quality = True) And
                               (HighAlarmLimit.Quality = True) Then
                            'alarm got activated and there is a high limit alaram configured
                            'and there is no high limit that is already active
                            'set the high alarm event
                            If HighAlarmLimit.LogAsEvent Then
                                'was not in alarm for high, so first clear the alarm
                                If m_HiAlarmActive Then
                                    ' In event mode the level holds only an event. An alarm left
                                    ' over from a pass when LogAsEvent was False is therefore
                                    ' cleared, and its record queued, before the event is raised.
                                    ' This forced clear passes True in the flag after
                                    ' AlarmDelayTime, as the other mode-switch clears do.
                                    m_HiAlarmActive = False
                                    'add generation of alarm to process!
                                    HighAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    ' The limit's active value and the time-on counter are
                                    ' switched together on every Hi change. The counter is touched
                                    ' only when the limit's TimeOnAndCountEnable is set.
                                    If HighAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmHighTimeOnAndCount.SetValue(False)
                                    End If
                                    ' Double.MinValue stands in for a value that does not convert,
                                    ' so the clear record is still queued.
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    ' Every record in this method takes its arguments in this
                                    ' order: ID, type label, group, priority, text, units, active
                                    ' state, logged value, time stamp, delay, two Boolean flags,
                                    ' the eight additional integers, tag name, reference path,
                                    ' level code, time-stamp offset, limit as Double, and the
                                    ' limit's Document. Here the active state is m_HiAlarmActive,
                                    ' already False, and the text is m_HiPrevAlarmText.
                                    alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_Hi", "High", HighAlarmLimit.AlarmGroup,
                                                                    HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText,
                                                                    HighAlarmLimit.Units, m_HiAlarmActive,
                                                                    localDoubleCurrentValue, localDateTime,
                                                                    HighAlarmLimit.AlarmDelayTime, True, False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                                    m_ReferencePath, "Hi", HighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighAlarmLimit.Document)
                                    ' The queue is shared. Every enqueue in this method locks the
                                    ' queue object itself, so other code that reads or writes it
                                    ' must lock the same object.
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.
                                            Enqueue(alm)
                                    End SyncLock
                                End If
                                ' The event is raised once per excursion. While m_HiEventActive
                                ' stays True, further passes past the limit queue nothing.
                                If Not m_HiEventActive Then
                                    'was not previously active, first set the active state
                                    'then flag if generating events or if waiting for delay time
                                    m_HiEventActive = True
                                    ' The limit's active value and time-on counter are set now
                                    ' only when the global no-delay option is on or AlarmDelayTime
                                    ' is below 1. With a delay of 1 or more only m_HiEventActive
                                    ' changes, and the queued record carries AlarmDelayTime.
                                    If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or HighAlarmLimit.AlarmDelayTime < 1 Then
                                        ' Example: AlarmDelayTime is 5 and the global option is
                                        ' off. m_HiEventActive becomes True and the event record
                                        ' is queued, but UpdateActiveValue(True) is not called
                                        ' here. This method does not call it on later passes
                                        ' either while the event stays active, because the If
                                        ' above skips them.
                                        HighAlarmLimit.UpdateActiveValue(True, localDateTime)
                                        If HighAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmHighTimeOnAndCount.SetValue(True)
                                        End If
                                    End If
                                    ' The text is captured at activation and reused by every later
                                    ' clear record for this level. A clear therefore shows the
                                    ' same text as its activation even if the limit's text changes
                                    ' in between.
                                    m_HiPrevAlarmText = HighAlarmLimit.GetAlarmTextToUse
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    ' Event records carry the "_Hi_Event" ID, the "Tag Event" type
                                    ' and level code "HiEvent", so the consumer can tell them
                                    ' apart from the "_Hi" alarm records of the same level. An
                                    ' activation passes False in the flag after AlarmDelayTime.
                                    alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_Hi_Event", "Tag Event", HighAlarmLimit.AlarmGroup,
                                                                    HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText,
                                                                    HighAlarmLimit.Units, m_HiEventActive, localDoubleCurrentValue,
                                                                    localDateTime, HighAlarmLimit.AlarmDelayTime, False, False,
                                                                    AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "HiEvent", HighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.
                                            Enqueue(alm)
                                    End SyncLock
                                End If
                            Else
                                'we should not be logging events
                                'first see if was in event state
                                If m_HiEventActive Then
                                    ' Alarm mode mirrors the event-mode step. An event left over
                                    ' from a pass when LogAsEvent was True is cleared, and its
                                    ' record queued, before the alarm test below.
                                    m_HiEventActive = False
                                    'add generation of alarm to process!
                                    HighAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If HighAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmHighTimeOnAndCount.SetValue(False)
                                    End If
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    ' This forced event clear passes True in the flag after
                                    ' AlarmDelayTime, like the forced alarm clear in event mode.
                                    alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_Hi_Event", "Tag Event", HighAlarmLimit.AlarmGroup,
                                                                    HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText,
                                                                    HighAlarmLimit.Units, m_HiEventActive, localDoubleCurrentValue,
                                                                    localDateTime, HighAlarmLimit.AlarmDelayTime, True, False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                                    m_ReferencePath, "HiEvent", HighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.
                                            Enqueue(alm)
                                    End SyncLock
                                End If

                                'if alarm was clear, and (clear all hi and low alarms not selected
                                'or the clear all hi and low alarms not selected then process the alarm in the system
                                If Not m_HiAlarmActive AndAlso ((ModuleCommon.ClearHiAndLoAlarms And Not m_HiHiAlarmActive) Or Not ModuleCommon.ClearHiAndLoAlarms) Then
                                    'set the alarm active
                                    'flag that previous value be deleted
                                    m_HiAlarmActive = True
                                    ' This runs when the Hi alarm is not yet active and either
                                    ' ClearHiAndLoAlarms is off or HiHi is not active. Example: Hi
                                    ' 80, HiHi 90 with deadband 3, option on, HiHi active, and the
                                    ' value falls to 85. This branch is skipped because HiHi is
                                    ' still active. The HiHi block later in this pass clears HiHi,
                                    ' since 85 is below 87. The next pass, with the value still at
                                    ' or above 80, raises Hi here.
                                    If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or HighAlarmLimit.AlarmDelayTime < 1 Then
                                        HighAlarmLimit.UpdateActiveValue(True, localDateTime)
                                        If HighAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmHighTimeOnAndCount.SetValue(True)
                                        End If
                                    End If
                                    m_HiPrevAlarmText = HighAlarmLimit.GetAlarmTextToUse
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    ' This is the activation record for alarm mode: active state
                                    ' True, the text just captured, and False in the flag after
                                    ' AlarmDelayTime.
                                    alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_Hi", "High", HighAlarmLimit.AlarmGroup,
                                                                    HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText,
                                                                    HighAlarmLimit.Units, m_HiAlarmActive, localDoubleCurrentValue,
                                                                    localDateTime, HighAlarmLimit.AlarmDelayTime, False, False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                                    m_ReferencePath, "Hi", HighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.
                                            Enqueue(alm)
                                    End SyncLock
                                End If
                            End If 'end if logging events or not
                        Else
                            'high limit isn't triggered, now see if there was a High alarm event that now needs to be 
                            'cleared
                            If m_HiEventActive Then
                                'event alarm was active, we need to verify that 
                                'limit isn't active
                                If (CDbl(Value.Value) < (CDbl(HighAlarmLimit.Value) - HighAlarmLimit.AlarmDeadband)) OrElse
                                           CDbl(Value.Value) >= HighAlarmLimit.OutOfRange Then
                                    'high limit is not triggered and the event alarm was active
                                    'now see if quality is good
                                    'and if the limit allows the alarms to be cleared
                                    If Value.Quality = True AndAlso HighAlarmLimit.Quality Then
                                        'only update the limit and the counters when the alarms is allowed to changed states
                                        If HighAlarmLimit.LatchEnable = False OrElse m_HiLatchReset = True OrElse HighAlarmLimit.TimeRemainingFromAlarm > 0 Then
                                            ' All of these must hold for the clear: the event is
                                            ' active, the value is below the limit minus
                                            ' AlarmDeadband or at or above OutOfRange, both
                                            ' qualities are good, and the latch allows it.
                                            ' Example: with limit 80 and deadband 2, 79 keeps the
                                            ' event and 77.9 clears it. With LatchEnable True the
                                            ' event stays active after the value returns. It
                                            ' clears only on a pass where this level's reset flag
                                            ' is set or TimeRemainingFromAlarm is above zero.
                                            m_HiEventActive = False
                                            HighAlarmLimit.UpdateActiveValue(False, localDateTime)
                                            If HighAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmHighTimeOnAndCount.SetValue(False)
                                            End If
                                            Dim localDoubleCurrentValue As Double
                                            Try
                                                localDoubleCurrentValue = CType(Value.Value, Double)
                                            Catch ex As Exception
                                                localDoubleCurrentValue = Double.MinValue
                                            End Try
                                            alm = _
                                                New ClassAlarmToProcess(FuCodeEx & "_Hi_Event", "Tag Event", HighAlarmLimit.AlarmGroup,
                                                                        HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText,
                                                                        HighAlarmLimit.Units, m_HiAlarmActive, localDoubleCurrentValue,
                                                                        localDateTime, HighAlarmLimit.AlarmDelayTime, False, False,
                                                                         AdditionalAlarmLogDataInteger01,
                                                                         AdditionalAlarmLogDataInteger02,
                                                                         AdditionalAlarmLogDataInteger03,
                                                                         AdditionalAlarmLogDataInteger04,
                                                                         AdditionalAlarmLogDataInteger05,
                                                                         AdditionalAlarmLogDataInteger06,
                                                                         AdditionalAlarmLogDataInteger07,
                                                                         AdditionalAlarmLogDataInteger08, m_Name,
                                                        m_ReferencePath, "HiEvent", HighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighAlarmLimit.Document)
                                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                            End SyncLock
                                        End If
                                    End If
                                End If
                            End If

                            ' Same deadband, quality and latch rules as the event clear above,
                            ' applied to the alarm. Both can be active only if the limit's
                            ' LogAsEvent setting changed while the value was past the limit.
                            If m_HiAlarmActive = True Then
                                If (CDbl(Value.Value) < (CDbl(HighAlarmLimit.Value) - HighAlarmLimit.AlarmDeadband)) OrElse
                                        CDbl(Value.Value) >= HighAlarmLimit.OutOfRange Then
                                    'was active, now clear
                                    If Value.Quality = True AndAlso HighAlarmLimit.Quality Then
                                        'condition was true, was active, so now need to deactivate it
                                        'but only if the alarm can transition state
                                        If HighAlarmLimit.LatchEnable = False OrElse m_HiLatchReset = True OrElse HighAlarmLimit.TimeRemainingFromAlarm > 0 Then
                                            ' This is the alarm counterpart of the event clear
                                            ' above. Example: limit 80, deadband 2, OutOfRange
                                            ' 1000. A value of 1200 clears the alarm because it is
                                            ' at or above OutOfRange, while 79 keeps it.
                                            m_HiAlarmActive = False
                                            'add generation of alarm to process!
                                            HighAlarmLimit.UpdateActiveValue(False, localDateTime)
                                            If HighAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmHighTimeOnAndCount.SetValue(False)
                                            End If
                                            Dim localDoubleCurrentValue As Double
                                            Try
                                                localDoubleCurrentValue = CType(Value.Value, Double)
                                            Catch ex As Exception
                                                localDoubleCurrentValue = Double.MinValue
                                            End Try
                                            ' Deadband clears pass False in the flag after
                                            ' AlarmDelayTime. The mode-switch clears pass True,
                                            ' and the disabled clears pass Not
                                            ' KeepAlarmsWhenDisabled.
                                            alm = _
                                                    New ClassAlarmToProcess(FuCodeEx & "_Hi", "High", HighAlarmLimit.AlarmGroup,
                                                                            HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText,
                                                                            HighAlarmLimit.Units, m_HiAlarmActive, localDoubleCurrentValue, localDateTime, HighAlarmLimit.AlarmDelayTime, False, False,
                                                                             AdditionalAlarmLogDataInteger01,
                                                                         AdditionalAlarmLogDataInteger02,
                                                                         AdditionalAlarmLogDataInteger03,
                                                                         AdditionalAlarmLogDataInteger04,
                                                                         AdditionalAlarmLogDataInteger05,
                                                                         AdditionalAlarmLogDataInteger06,
                                                                         AdditionalAlarmLogDataInteger07,
                                                                         AdditionalAlarmLogDataInteger08, m_Name,
                                                                            m_ReferencePath, "Hi", HighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighAlarmLimit.Document)
                                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                FENREVELAlarms.AlarmsToProcessQueue.
                                                    Enqueue(alm)
                                            End SyncLock
                                        End If
                                    End If
                                End If
                            End If
                        End If 'end if the hi limit is exceeded
                    Else
                        'the hi alarm is disabled
                        'if there were any events or alarms they should be cleared
                        If m_HiEventActive Then
                            ' No quality or latch test applies here, so a latched event or alarm
                            ' is cleared too. Each record logs the current value, or
                            ' Double.MinValue when the value does not convert.
                            m_HiEventActive = False
                            'add generation of alarm to process!
                            HighAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If HighAlarmLimit.TimeOnAndCountEnable Then
                                AlarmHighTimeOnAndCount.SetValue(False)
                            End If
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            ' With KeepAlarmsWhenDisabled on, the flag after AlarmDelayTime is
                            ' False, the same as a deadband clear. With it off the flag is True,
                            ' as for a mode-switch clear.
                            alm = _
                                  New ClassAlarmToProcess(FuCodeEx & "_Hi_Event", "Tag Event", HighAlarmLimit.AlarmGroup,
                                                          HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText,
                                                          HighAlarmLimit.Units, m_HiAlarmActive, localDoubleCurrentValue,
                                                          localDateTime, HighAlarmLimit.AlarmDelayTime, Not ModuleCommon.KeepAlarmsWhenDisabled, False,
                                                          AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                          m_ReferencePath, "HiEvent", HighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.
                                    Enqueue(alm)
                            End SyncLock
                        End If

                        ' Cleared whatever the value, with the same Not KeepAlarmsWhenDisabled
                        ' argument as the event above.
                        If m_HiAlarmActive = True Then
                            'there was an ALARM, now to clear it
                            m_HiAlarmActive = False
                            'add generation of alarm to process!
                            HighAlarmLimit.UpdateActiveValue(False, localDateTime)

                            If HighAlarmLimit.TimeOnAndCountEnable Then
                                AlarmHighTimeOnAndCount.SetValue(False)
                            End If
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            alm = _
                                  New ClassAlarmToProcess(FuCodeEx & "_Hi", "High", HighAlarmLimit.AlarmGroup,
                                                          HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText,
                                                          HighAlarmLimit.Units, m_HiAlarmActive, localDoubleCurrentValue, localDateTime, HighAlarmLimit.AlarmDelayTime, Not ModuleCommon.KeepAlarmsWhenDisabled, False,
                                                           AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                          m_ReferencePath, "Hi", HighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.
                                    Enqueue(alm)
                            End SyncLock
                        End If
                    End If 'end if alarm processing is enabled
                End If ' end if high alarm is configured
                'now repeat for the other alarm types
                If Not (HighHighAlarmLimit Is Nothing) Then
                    'determine if the value is exceeded if the alarm is enabled
                    Dim localDoubleHiLimit As Double
                    ' HiHi runs after Hi and can clear Hi's alarm, so the Hi flags seen here
                    ' already reflect this pass. Its limit is held in a variable named
                    ' localDoubleHiLimit. That variable is local to this block and separate from
                    ' the Hi block's variable of the same name.
                    Try
                        localDoubleHiLimit = CType(HighHighAlarmLimit.Value, Double)
                    Catch ex As Exception
                        localDoubleHiLimit = Double.MinValue
                    End Try
                    ' Same rules as Hi: at or above the limit, below OutOfRange, good quality on
                    ' both. No ClearHiAndLoAlarms gate applies, because HiHi is the top level.
                    If processingHiHi Then
                        If (CDbl(Value.Value) >= CDbl(HighHighAlarmLimit.Value)) And
                               (CDbl(Value.Value) < HighHighAlarmLimit.OutOfRange) And
                               (Value.Quality = True) And
                               (HighHighAlarmLimit.Quality = True) Then
                            'alarm got activated and there is a high limit alaram configured
                            'and there is no high limit that is already active
                            'set the high alarm event
                            If HighHighAlarmLimit.LogAsEvent = True Then
                                'was not in alarm for high, so first clear the alarm
                                If m_HiHiAlarmActive = True Then
                                    ' This is the same event-mode step as for Hi. A HiHi alarm
                                    ' left from alarm mode is cleared and queued before the event
                                    ' is raised.
                                    m_HiHiAlarmActive = False
                                    'add generation of alarm to process!
                                    HighHighAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If HighHighAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmHighHighTimeOnAndCount.SetValue(False)
                                    End If
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_HiHi", "High High",
                                                                    HighHighAlarmLimit.AlarmGroup,
                                                                    HighHighAlarmLimit.AlarmPriority, m_HiHiPrevAlarmText,
                                                                    HighHighAlarmLimit.Units, m_HiHiAlarmActive,
                                                                    localDoubleCurrentValue, localDateTime,
                                                                    HighHighAlarmLimit.AlarmDelayTime, True, False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                                    m_ReferencePath, "HiHi", HighHighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighHighAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.
                                            Enqueue(alm)
                                    End SyncLock
                                End If
                                ' The event is raised once per excursion. While m_HiHiEventActive
                                ' stays True, later passes with the value still at or above the
                                ' HiHi limit queue nothing. In event mode a HiHi activation does
                                ' not touch the Hi alarm.
                                If m_HiHiEventActive = False Then
                                    'was not previously active, first set the active state
                                    'then flag if generating events or if waiting for delay time
                                    m_HiHiEventActive = True
                                    ' Delay rule as for Hi: with AlarmDelayTime of 1 or more and
                                    ' the global option off, the limit's active value and counter
                                    ' are not set here.
                                    If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or HighHighAlarmLimit.AlarmDelayTime < 1 Then
                                        HighHighAlarmLimit.UpdateActiveValue(True, localDateTime)
                                        If HighHighAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmHighHighTimeOnAndCount.SetValue(True)
                                        End If
                                    End If
                                    ' The text captured at activation is used by every later HiHi
                                    ' event or alarm clear record until the next activation.
                                    m_HiHiPrevAlarmText = HighHighAlarmLimit.GetAlarmTextToUse
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_HiHi_Event", "Tag Event",
                                                                    HighHighAlarmLimit.AlarmGroup,
                                                                    HighHighAlarmLimit.AlarmPriority,
                                                                    m_HiHiPrevAlarmText, HighHighAlarmLimit.Units,
                                                                    m_HiHiEventActive, localDoubleCurrentValue, localDateTime,
                                                                    HighHighAlarmLimit.AlarmDelayTime, False, False,
                                                                    AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "HiHiEvent", HighHighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighHighAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                            Else
                                'we should not be logging events
                                'first see if was in event state
                                If m_HiHiEventActive = True Then
                                    ' In the alarm-mode step, a HiHi event left from event mode is
                                    ' cleared and queued before the HiHi alarm is considered.
                                    m_HiHiEventActive = False
                                    'add generation of alarm to process!
                                    HighHighAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If HighHighAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmHighHighTimeOnAndCount.SetValue(False)
                                    End If
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_HiHi_Event", "Tag Event",
                                                                    HighHighAlarmLimit.AlarmGroup,
                                                                    HighHighAlarmLimit.AlarmPriority,
                                                                    m_HiHiPrevAlarmText, HighHighAlarmLimit.Units,
                                                                    m_HiHiEventActive, localDoubleCurrentValue, localDateTime,
                                                                    HighHighAlarmLimit.AlarmDelayTime, True, False,
                                                                    AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "HiHiEvent", HighHighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighHighAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If

                                'if alarm was clear, and (clear all hi and low alarms not selected
                                'or the clear all hi and low alarms not selected then process the alarm in the system
                                If m_HiHiAlarmActive = False Then
                                    'set the alarm active
                                    m_HiHiAlarmActive = True
                                    ' Example: Hi 80, HiHi 90, OutOfRange above 95, good quality,
                                    ' ClearHiAndLoAlarms on, both levels in alarm mode, and the
                                    ' value jumps from 70 to 95 in one pass. The Hi block has
                                    ' already raised Hi, since HiHi was not yet active. This block
                                    ' raises HiHi, and the step below then clears Hi, queuing a Hi
                                    ' clear and a DELETEALARM record. On the next pass the Hi gate
                                    ' sees HiHi active and does not raise Hi again.
                                    If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or HighHighAlarmLimit.AlarmDelayTime < 1 Then
                                        HighHighAlarmLimit.UpdateActiveValue(True, localDateTime)
                                        If HighHighAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmHighHighTimeOnAndCount.SetValue(True)
                                        End If
                                    End If
                                    m_HiHiPrevAlarmText = HighHighAlarmLimit.GetAlarmTextToUse
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    ' The HiHi activation record is queued before any Hi records
                                    ' below. The queue therefore holds HiHi raised, then Hi
                                    ' cleared, then the DELETEALARM entry, in that order for this
                                    ' tag.
                                    alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_HiHi", "High High",
                                                                    HighHighAlarmLimit.AlarmGroup,
                                                                    HighHighAlarmLimit.AlarmPriority, m_HiHiPrevAlarmText,
                                                                    HighHighAlarmLimit.Units, m_HiHiAlarmActive,
                                                                    localDoubleCurrentValue, localDateTime,
                                                                    HighHighAlarmLimit.AlarmDelayTime, False, False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                                    m_ReferencePath, "HiHi", HighHighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighHighAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.
                                            Enqueue(alm)
                                    End SyncLock
                                    'since this is a HiHi activation, set the Hi to inactive, if configured
                                    If ModuleCommon.ClearHiAndLoAlarms = True AndAlso m_HiAlarmActive = True Then
                                        ' This retraction happens only in alarm mode; a HiHi event
                                        ' leaves the Hi alarm as it is. The Hi limit's active
                                        ' value and counter are switched off too, with the same
                                        ' time stamp as the HiHi record.
                                        m_HiAlarmActive = False
                                        'add generation of alarm to process!
                                        HighAlarmLimit.UpdateActiveValue(False, localDateTime)
                                        If HighAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmHighTimeOnAndCount.SetValue(False)
                                        End If
                                        ' localValue is the Hi limit as a Double and fills the
                                        ' limit field of both Hi records below. Their logged value
                                        ' reuses localDoubleCurrentValue, the tag value read just
                                        ' above for the HiHi record.
                                        Dim localValue As Double
                                        Try
                                            localValue = CType(HighAlarmLimit.Value, Double)
                                        Catch ex As Exception
                                            localValue = Double.MinValue
                                        End Try
                                        alm = New ClassAlarmToProcess(FuCodeEx & "_Hi", "High", HighAlarmLimit.AlarmGroup, HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText, HighAlarmLimit.Units, m_HiAlarmActive, localDoubleCurrentValue, localDateTime, HighAlarmLimit.AlarmDelayTime, True, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "Hi", HighAlarmLimit.TimeStampOffsetHours, localValue, HighAlarmLimit.Document)
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                        End SyncLock
                                        'this entry removes the Hi alarm from the current alarm window in the FENREVELMain between the transition from hi to hihi
                                        alm = New ClassAlarmToProcess(FuCodeEx & "_Hi", "High", HighAlarmLimit.AlarmGroup, HighAlarmLimit.AlarmPriority, "DELETEALARM", HighAlarmLimit.Units, False, localDoubleCurrentValue, localDateTime, HighAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "Hi", HighAlarmLimit.TimeStampOffsetHours, localValue, HighAlarmLimit.Document)
                                        ' The DELETEALARM record follows the clear directly. The
                                        ' clear carries True in the flag after AlarmDelayTime.
                                        ' This record carries False there, and its active state is
                                        ' the literal False.
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                        End SyncLock
                                    End If
                                End If
                            End If 'end if logging events or not
                        Else
                            'high limit isn't triggered, now see if there was a High alarm event that now needs to be 
                            'cleared
                            If m_HiHiEventActive Then
                                'event alarm was active, we need to verify that 
                                'limit isn't active
                                If (CDbl(Value.Value) < (CDbl(HighHighAlarmLimit.Value) - HighHighAlarmLimit.AlarmDeadband)) OrElse
                                           (CDbl(Value.Value) >= HighHighAlarmLimit.OutOfRange) Then
                                    'high limit is not triggered and the event alarm was active
                                    'now see if quality is good
                                    'and if the limit allows the alarms to be cleared
                                    If Value.Quality = True AndAlso HighHighAlarmLimit.Quality Then
                                        'only update the limit and the counters when the alarms is allowed to changed states
                                        If HighHighAlarmLimit.LatchEnable = False OrElse m_HiHiLatchReset = True OrElse HighHighAlarmLimit.TimeRemainingFromAlarm > 0 Then
                                            ' HiHi clears use the HiHi deadband and OutOfRange.
                                            ' Example: with HiHi 90 and deadband 3, the event
                                            ' clears at 86.9 but not at 87.5. Clearing HiHi never
                                            ' raises Hi on this pass, because the Hi block has
                                            ' already run. On the next pass, with the value still
                                            ' at or above the Hi limit, the Hi block can raise Hi.
                                            m_HiHiEventActive = False
                                            HighHighAlarmLimit.UpdateActiveValue(False, localDateTime)
                                            If HighHighAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmHighHighTimeOnAndCount.SetValue(False)
                                            End If
                                            Dim localDoubleCurrentValue As Double
                                            Try
                                                localDoubleCurrentValue = CType(Value.Value, Double)
                                            Catch ex As Exception
                                                localDoubleCurrentValue = Double.MinValue
                                            End Try
                                            alm = New ClassAlarmToProcess(FuCodeEx & "_HiHi_Event", "Tag Event", HighHighAlarmLimit.AlarmGroup, HighHighAlarmLimit.AlarmPriority, m_HiHiPrevAlarmText, HighHighAlarmLimit.Units, m_HiHiEventActive, localDoubleCurrentValue, localDateTime, HighHighAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "HiHiEvent", HighHighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighHighAlarmLimit.Document)
                                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                            End SyncLock
                                        End If
                                    End If
                                End If
                            End If

                            If m_HiHiAlarmActive Then
                                If (CDbl(Value.Value) < (CDbl(HighHighAlarmLimit.Value) - HighHighAlarmLimit.AlarmDeadband)) OrElse
                                        CDbl(Value.Value) >= HighHighAlarmLimit.OutOfRange Then
                                    'was active, now clear
                                    If Value.Quality = True AndAlso HighHighAlarmLimit.Quality Then
                                        'condition was true, was active, so now need to deactivate it
                                        'but only if the alarm can transition state
                                        If HighHighAlarmLimit.LatchEnable = False OrElse m_HiHiLatchReset = True OrElse HighHighAlarmLimit.TimeRemainingFromAlarm > 0 Then
                                            ' This applies the same deadband, quality and latch
                                            ' test as the HiHi event clear just above, this time
                                            ' to the alarm flag.
                                            m_HiHiAlarmActive = False
                                            'add generation of alarm to process!
                                            HighHighAlarmLimit.UpdateActiveValue(False, localDateTime)
                                            If HighHighAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmHighHighTimeOnAndCount.SetValue(False)
                                            End If
                                            Dim localDoubleCurrentValue As Double
                                            Try
                                                localDoubleCurrentValue = CType(Value.Value, Double)
                                            Catch ex As Exception
                                                localDoubleCurrentValue = Double.MinValue
                                            End Try
                                            alm = New ClassAlarmToProcess(FuCodeEx & "_HiHi", "High High", HighHighAlarmLimit.AlarmGroup, HighHighAlarmLimit.AlarmPriority, m_HiHiPrevAlarmText, HighHighAlarmLimit.Units, m_HiHiAlarmActive, localDoubleCurrentValue, localDateTime, HighHighAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "HiHi", HighHighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighHighAlarmLimit.Document)
                                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                FENREVELAlarms.AlarmsToProcessQueue.
                                                    Enqueue(alm)
                                            End SyncLock
                                        End If
                                    End If
                                End If
                            End If
                        End If 'end if the hi limit is exceeded
                    Else
                        'the hihi alarm is disabled
                        'if there were any events or alarms they should be cleared
                        If m_HiHiEventActive Then
                            ' When HiHi is disabled, both of its flags are cleared with no value,
                            ' quality or latch test. The Hi alarm is left alone, even when
                            ' ClearHiAndLoAlarms is on.
                            m_HiHiEventActive = False
                            'add generation of alarm to process!
                            HighHighAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If HighHighAlarmLimit.TimeOnAndCountEnable Then
                                AlarmHighHighTimeOnAndCount.SetValue(False)
                            End If
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            alm = New ClassAlarmToProcess(FuCodeEx & "_HiHi_Event", "Tag Event", HighHighAlarmLimit.AlarmGroup, HighHighAlarmLimit.AlarmPriority, m_HiHiPrevAlarmText, HighHighAlarmLimit.Units, m_HiHiEventActive, localDoubleCurrentValue, localDateTime, HighHighAlarmLimit.AlarmDelayTime, Not ModuleCommon.KeepAlarmsWhenDisabled, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "HiHiEvent", HighHighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighHighAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                        If m_HiHiAlarmActive Then
                            'there was an ALARM, now to clear it
                            m_HiHiAlarmActive = False
                            'add generation of alarm to process!
                            HighHighAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If HighHighAlarmLimit.TimeOnAndCountEnable Then
                                AlarmHighHighTimeOnAndCount.SetValue(False)
                            End If
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            alm = New ClassAlarmToProcess(FuCodeEx & "_HiHi", "High High", HighHighAlarmLimit.AlarmGroup, HighHighAlarmLimit.AlarmPriority, m_HiHiPrevAlarmText, HighHighAlarmLimit.Units, m_HiHiAlarmActive, localDoubleCurrentValue, localDateTime, HighHighAlarmLimit.AlarmDelayTime, Not ModuleCommon.KeepAlarmsWhenDisabled, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "HiHi", HighHighAlarmLimit.TimeStampOffsetHours, localDoubleHiLimit, HighHighAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                    End If 'end if alarm processing is enabled
                End If ' end if high high alarm 
                ' Low limits mirror the high ones with the comparisons reversed: OutOfRange is a
                ' lower bound here.
                If Not (LowAlarmLimit Is Nothing) Then   'the value field is empty if no alarming
                    'determine if the value is exceeded is the alarm is enabled
                    Dim localDoubleLoLimit As Double
                    ' As with the high pair, Lo is evaluated before LoLo, so the LoLo block can
                    ' retract a Lo alarm raised earlier in the same pass. A limit that does not
                    ' convert is logged as Double.MinValue, as for the high levels.
                    Try
                        localDoubleLoLimit = CType(LowAlarmLimit.Value, Double)
                    Catch ex As Exception
                        localDoubleLoLimit = Double.MinValue
                    End Try
                    If processingLo Then
                        ' Activation needs the value at or below the limit and above OutOfRange,
                        ' with good quality on both. Example: with limit 20 and OutOfRange -1000,
                        ' 15 activates and -1000 does not. And converts every operand, so a value
                        ' that cannot convert throws and skips every limit after this one.
                        If CDbl(Value.Value) <= CDbl(LowAlarmLimit.Value) And
                               (CDbl(Value.Value) > LowAlarmLimit.OutOfRange) And
                               (Value.Quality = True) And
                               (LowAlarmLimit.Quality = True) Then
                            'alarm got activated and there is a low limit alarm configured
                            'and there is no low limit that is already active
                            'set the low alarm event
                            If LowAlarmLimit.LogAsEvent = True Then
                                'was not in alarm for low, so first clear the alarm
                                If m_LoAlarmActive = True Then
                                    ' This is the same event-mode step as for Hi. A Lo alarm left
                                    ' from alarm mode is cleared and queued before the Lo event.
                                    m_LoAlarmActive = False
                                    'add generation of alarm to process!
                                    LowAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If LowAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmLowTimeOnAndCount.SetValue(False)
                                    End If
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_Lo", "Low", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoAlarmActive, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, True, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "Lo", LowAlarmLimit.TimeStampOffsetHours, localDoubleLoLimit, LowAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                                ' The event is raised once per excursion. While m_LoEventActive
                                ' stays True, later passes with the value still at or below the
                                ' limit queue nothing.
                                If m_LoEventActive = False Then
                                    'was not previously active, first set the active state
                                    'then flag if generating events or if waiting for delay time
                                    m_LoEventActive = True
                                    ' Delay rule as for the high levels.
                                    If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or LowAlarmLimit.AlarmDelayTime < 1 Then
                                        LowAlarmLimit.UpdateActiveValue(True, localDateTime)
                                        If LowAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmLowTimeOnAndCount.SetValue(True)
                                        End If
                                    End If
                                    m_LoPrevAlarmText = LowAlarmLimit.GetAlarmTextToUse
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_Lo_Event", "Tag Event", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoEventActive, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoEvent", LowAlarmLimit.TimeStampOffsetHours, localDoubleLoLimit, LowAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                            Else
                                'we should not be logging events
                                'first see if was in event state
                                If m_LoEventActive = True Then
                                    ' In the alarm-mode step, a Lo event left from event mode is
                                    ' cleared before the Lo alarm test.
                                    m_LoEventActive = False
                                    'add generation of alarm to process!
                                    LowAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If LowAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmLowTimeOnAndCount.SetValue(False)
                                    End If
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_Lo_Event", "Tag Event", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoEventActive, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, True, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoEvent", LowAlarmLimit.TimeStampOffsetHours, localDoubleLoLimit, LowAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If

                                'if alarm was clear, and (clear all hi and low alarms not selected
                                'or the clear all hi and low alarms not selected then process the alarm in the system
                                If m_LoAlarmActive = False AndAlso ((ModuleCommon.ClearHiAndLoAlarms And Not m_LoLoAlarmActive) Or Not ModuleCommon.ClearHiAndLoAlarms) Then
                                    'set the alarm active
                                    'flag that previous value be deleted
                                    m_LoAlarmActive = True
                                    ' This runs when the Lo alarm is not active and either
                                    ' ClearHiAndLoAlarms is off or LoLo is not active. Example: Lo
                                    ' 20, LoLo 10 with deadband 1, both in alarm mode, no latch,
                                    ' option on, LoLo active, and the value rises to 15. This
                                    ' branch is skipped because LoLo is still active. The LoLo
                                    ' block later in this pass then clears LoLo, since 15 is above
                                    ' 11. On the next pass, with the value still at or below 20,
                                    ' Lo is raised here.
                                    If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or LowAlarmLimit.AlarmDelayTime < 1 Then
                                        LowAlarmLimit.UpdateActiveValue(True, localDateTime)
                                        If LowAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmLowTimeOnAndCount.SetValue(True)
                                        End If
                                    End If
                                    m_LoPrevAlarmText = LowAlarmLimit.GetAlarmTextToUse
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    ' With ClearHiAndLoAlarms on, a LoLo activation later in this
                                    ' same pass can clear this Lo alarm again and queue a
                                    ' DELETEALARM record for it.
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_Lo", "Low", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoAlarmActive, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "Lo", LowAlarmLimit.TimeStampOffsetHours, localDoubleLoLimit, LowAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                            End If 'end if logging events or not
                        Else
                            'low limit isn't triggered, now see if there was a Low alarm event that now needs to be 
                            'cleared
                            If m_LoEventActive = True Then
                                'event alarm was active, we need to verify that 
                                'limit isn't active
                                If (CDbl(Value.Value) > (CDbl(LowAlarmLimit.Value) + LowAlarmLimit.AlarmDeadband)) OrElse
                                        (CDbl(Value.Value) <= LowAlarmLimit.OutOfRange) Then
                                    'low limit is not triggered and the event alarm was active
                                    'now see if quality is good
                                    'and if the limit allows the alarms to be cleared
                                    If Value.Quality = True AndAlso LowAlarmLimit.Quality Then
                                        'only update the limit and the counters when the alarms is allowed to changed states
                                        If LowAlarmLimit.LatchEnable = False OrElse m_LoLatchReset = True OrElse LowAlarmLimit.TimeRemainingFromAlarm > 0 Then
                                            ' Lo clears above the deadband. With Lo 20 and
                                            ' deadband 2, 21.5 keeps the event and 22.1 clears it.
                                            ' A value at or below OutOfRange also clears it, since
                                            ' OutOfRange is a lower bound for the low levels. With
                                            ' OutOfRange -1000, a reading of -1000 clears.
                                            m_LoEventActive = False
                                            LowAlarmLimit.UpdateActiveValue(False, localDateTime)
                                            If LowAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmLowTimeOnAndCount.SetValue(False)
                                            End If
                                            Dim localDoubleCurrentValue As Double
                                            Try
                                                localDoubleCurrentValue = CType(Value.Value, Double)
                                            Catch ex As Exception
                                                localDoubleCurrentValue = Double.MinValue
                                            End Try
                                            alm = New ClassAlarmToProcess(FuCodeEx & "_Lo_Event", "Tag Event", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoAlarmActive, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoEvent", LowAlarmLimit.TimeStampOffsetHours, localDoubleLoLimit, LowAlarmLimit.Document)
                                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                            End SyncLock
                                        End If
                                    End If
                                End If
                            End If

                            ' Alarm clear with the same deadband, quality and latch rules as the
                            ' event clear above.
                            If m_LoAlarmActive Then
                                If (CDbl(Value.Value) > (CDbl(LowAlarmLimit.Value) + LowAlarmLimit.AlarmDeadband)) OrElse
                                        CDbl(Value.Value) <= LowAlarmLimit.OutOfRange Then
                                    'was active, now clear
                                    If Value.Quality = True AndAlso LowAlarmLimit.Quality Then
                                        'condition was true, was active, so now need to deactivate it
                                        'but only if the alarm can transition state
                                        If LowAlarmLimit.LatchEnable = False OrElse m_LoLatchReset = True OrElse LowAlarmLimit.TimeRemainingFromAlarm > 0 Then
                                            ' This is the same test as the Lo event clear above,
                                            ' with the same latch rule, applied to the alarm flag.
                                            m_LoAlarmActive = False
                                            'add generation of alarm to process!
                                            LowAlarmLimit.UpdateActiveValue(False, localDateTime)
                                            If LowAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmLowTimeOnAndCount.SetValue(False)
                                            End If
                                            Dim localDoubleCurrentValue As Double
                                            Try
                                                localDoubleCurrentValue = CType(Value.Value, Double)
                                            Catch ex As Exception
                                                localDoubleCurrentValue = Double.MinValue
                                            End Try
                                            alm = New ClassAlarmToProcess(FuCodeEx & "_Lo", "Low", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoAlarmActive, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "Lo", LowAlarmLimit.TimeStampOffsetHours, localDoubleLoLimit, LowAlarmLimit.Document)
                                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                FENREVELAlarms.AlarmsToProcessQueue.
                                                    Enqueue(alm)
                                            End SyncLock
                                        End If
                                    End If
                                End If
                            End If
                        End If 'end if the lo limit is exceeded
                    Else
                        'the lo alarm is disabled
                        'if there were any events or alarms they should be cleared
                        If m_LoEventActive = True Then
                            ' When Lo is disabled, both flags are cleared with no value, quality
                            ' or latch test. The records carry Not KeepAlarmsWhenDisabled in the
                            ' flag after AlarmDelayTime.
                            m_LoEventActive = False
                            'add generation of alarm to process!
                            LowAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If LowAlarmLimit.TimeOnAndCountEnable Then
                                AlarmLowTimeOnAndCount.SetValue(False)
                            End If
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            alm = New ClassAlarmToProcess(FuCodeEx & "_Lo_Event", "Tag Event", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoAlarmActive, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, Not ModuleCommon.KeepAlarmsWhenDisabled, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoEvent", LowAlarmLimit.TimeStampOffsetHours, localDoubleLoLimit, LowAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                        If m_LoAlarmActive Then
                            'there was an ALARM, now to clear it
                            m_LoAlarmActive = False
                            'add generation of alarm to process!
                            LowAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If LowAlarmLimit.TimeOnAndCountEnable Then
                                AlarmLowTimeOnAndCount.SetValue(False)
                            End If
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            alm = New ClassAlarmToProcess(FuCodeEx & "_Lo", "Low", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoAlarmActive, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, Not ModuleCommon.KeepAlarmsWhenDisabled, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "Lo", LowAlarmLimit.TimeStampOffsetHours, localDoubleLoLimit, LowAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                    End If 'end if alarm processing is enabled
                End If ' end if lo alarm is configured
                ' LowLow follows the Lo rules, with its own limit, deadband and OutOfRange.
                If Not (LowLowAlarmLimit Is Nothing) Then   'the value field is empty if no alarming
                    'determine if the value is exceeded is the alarm is enabled
                    Dim localDoubleLoLoLimit As Double
                    ' LowLow keeps its own limit variable. A limit that does not convert is logged
                    ' as Double.MinValue and does not stop the records.
                    Try
                        localDoubleLoLoLimit = CType(LowLowAlarmLimit.Value, Double)
                    Catch ex As Exception
                        localDoubleLoLoLimit = Double.MinValue
                    End Try
                    If processingLoLo Then
                        ' At or below the LowLow limit and above OutOfRange, with good quality on
                        ' both. A value that does not convert throws and skips the digital and ROC
                        ' limits on this pass.
                        If CDbl(Value.Value) <= CDbl(LowLowAlarmLimit.Value) And
                               (CDbl(Value.Value) > LowLowAlarmLimit.OutOfRange) And
                               (Value.Quality = True) And
                               (LowLowAlarmLimit.Quality = True) Then
                            'alarm got activated and there is a low low limit alarm configured
                            'and there is no low low limit that is already active
                            'set the low low alarm event
                            If LowLowAlarmLimit.LogAsEvent = True Then
                                'was not in alarm for low low, so first clear the alarm
                                If m_LoLoAlarmActive = True Then
                                    ' In the event-mode step, a LoLo alarm left from alarm mode is
                                    ' cleared and queued before the LoLo event.
                                    m_LoLoAlarmActive = False
                                    'add generation of alarm to process!
                                    LowLowAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If LowLowAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmLowLowTimeOnAndCount.SetValue(False)
                                    End If
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_LoLo", "Low Low", LowLowAlarmLimit.AlarmGroup, LowLowAlarmLimit.AlarmPriority, m_LoLoPrevAlarmText, LowLowAlarmLimit.Units, m_LoLoAlarmActive, localDoubleCurrentValue, localDateTime, LowLowAlarmLimit.AlarmDelayTime, True, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoLo", LowLowAlarmLimit.TimeStampOffsetHours, localDoubleLoLoLimit, LowLowAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                                If m_LoLoEventActive = False Then
                                    'was not previously active, first set the active state
                                    'then flag if generating events or if waiting for delay time
                                    m_LoLoEventActive = True
                                    ' The delay rule is the same as for the other levels. With
                                    ' AlarmDelayTime of 1 or more and the global option off, only
                                    ' m_LoLoEventActive changes here.
                                    If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or LowLowAlarmLimit.AlarmDelayTime < 1 Then
                                        LowLowAlarmLimit.UpdateActiveValue(True, localDateTime)
                                        If LowLowAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmLowLowTimeOnAndCount.SetValue(True)
                                        End If
                                    End If
                                    m_LoLoPrevAlarmText = LowLowAlarmLimit.GetAlarmTextToUse
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_LoLo_Event", "Tag Event", LowLowAlarmLimit.AlarmGroup, LowLowAlarmLimit.AlarmPriority, m_LoLoPrevAlarmText, LowLowAlarmLimit.Units, m_LoLoEventActive, localDoubleCurrentValue, localDateTime, LowLowAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoLoEvent", LowLowAlarmLimit.TimeStampOffsetHours, localDoubleLoLoLimit, LowLowAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                            Else
                                'we should not be logging events
                                'first see if was in event state
                                If m_LoLoEventActive = True Then
                                    m_LoLoEventActive = False
                                    'add generation of alarm to process!
                                    LowLowAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If LowLowAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmLowLowTimeOnAndCount.SetValue(False)
                                    End If
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_LoLo_Event", "Tag Event", LowLowAlarmLimit.AlarmGroup, LowLowAlarmLimit.AlarmPriority, m_LoLoPrevAlarmText, LowLowAlarmLimit.Units, m_LoLoEventActive, localDoubleCurrentValue, localDateTime, LowLowAlarmLimit.AlarmDelayTime, True, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoLoEvent", LowLowAlarmLimit.TimeStampOffsetHours, localDoubleLoLoLimit, LowLowAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If

                                'if alarm was clear, and (clear all hi and low alarms not selected
                                'or the clear all hi and low alarms not selected then process the alarm in the system
                                If Not m_LoLoAlarmActive Then
                                    'set the alarm active
                                    'flag that previous value be deleted
                                    m_LoLoAlarmActive = True
                                    ' LoLo activation has no ClearHiAndLoAlarms gate, since
                                    ' nothing sits below it. The option only decides whether the
                                    ' Lo alarm is retracted after the LoLo record is queued.
                                    If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or LowLowAlarmLimit.AlarmDelayTime < 1 Then
                                        LowLowAlarmLimit.UpdateActiveValue(True, localDateTime)
                                        If LowLowAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmLowLowTimeOnAndCount.SetValue(True)
                                        End If
                                    End If
                                    m_LoLoPrevAlarmText = LowLowAlarmLimit.GetAlarmTextToUse
                                    Dim localDoubleCurrentValue As Double
                                    Try
                                        localDoubleCurrentValue = CType(Value.Value, Double)
                                    Catch ex As Exception
                                        localDoubleCurrentValue = Double.MinValue
                                    End Try
                                    ' The LoLo activation record is queued before the Lo clear and
                                    ' DELETEALARM records below, in the same order as for HiHi.
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_LoLo", "Low Low", LowLowAlarmLimit.AlarmGroup, LowLowAlarmLimit.AlarmPriority, m_LoLoPrevAlarmText, LowLowAlarmLimit.Units, m_LoLoAlarmActive, localDoubleCurrentValue, localDateTime, LowLowAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoLo", LowLowAlarmLimit.TimeStampOffsetHours, localDoubleLoLoLimit, LowLowAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                    'since this is a LoLo activation, set the Lo to inactive, if configured
                                    If ModuleCommon.ClearHiAndLoAlarms = True AndAlso m_LoAlarmActive = True Then
                                        'flag that previous value be deleted
                                        m_LoAlarmActive = False
                                        'add generation of alarm to process!
                                        LowAlarmLimit.UpdateActiveValue(False, localDateTime)
                                        ' This mirrors the HiHi step. It runs only in LoLo alarm
                                        ' mode, only with ClearHiAndLoAlarms on, and only when Lo
                                        ' is active. A LoLo event in event mode leaves the Lo
                                        ' alarm as it is.
                                        If LowAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmLowTimeOnAndCount.SetValue(False)
                                        End If
                                        ' localValue is the Lo limit as a Double and fills the
                                        ' limit field of both Lo records. Their logged value is
                                        ' the tag value read just above for the LoLo record.
                                        Dim localValue As Double
                                        Try
                                            localValue = CType(LowAlarmLimit.Value, Double)
                                        Catch ex As Exception
                                            localValue = Double.MinValue
                                        End Try
                                        ' Like the HiHi-to-Hi retraction, this clear carries True
                                        ' in the flag after AlarmDelayTime. The DELETEALARM record
                                        ' after it carries False.
                                        alm = New ClassAlarmToProcess(FuCodeEx & "_Lo", "Low", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoAlarmActive, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, True, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "Lo", LowAlarmLimit.TimeStampOffsetHours, localValue, LowAlarmLimit.Document)
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                        End SyncLock
                                        'this entry removes the Lo alarm from the current alarm window in the FENREVELMain between the transition from lo to lolo
                                        alm = New ClassAlarmToProcess(FuCodeEx & "_Lo", "Low", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, "DELETEALARM", LowAlarmLimit.Units, False, localDoubleCurrentValue, localDateTime, LowAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "Lo", LowAlarmLimit.TimeStampOffsetHours, localValue, LowAlarmLimit.Document)
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                        End SyncLock
                                    End If
                                End If
                            End If 'end if logging events or not
                        Else
                            'low low limit isn't triggered, now see if there was a Low Low alarm event that now needs to be 
                            'cleared
                            If m_LoLoEventActive Then
                                'event alarm was active, we need to verify that 
                                'limit isn't active
                                If (CDbl(Value.Value) > (CDbl(LowLowAlarmLimit.Value) + LowLowAlarmLimit.AlarmDeadband)) OrElse
                                                                       CDbl(Value.Value) <= LowLowAlarmLimit.OutOfRange Then
                                    'low low limit is not triggered and the event alarm was active
                                    'now see if quality is good
                                    'and if the limit allows the alarms to be cleared
                                    If Value.Quality = True AndAlso LowLowAlarmLimit.Quality Then
                                        'only update the limit and the counters when the alarms is allowed to changed states
                                        If LowLowAlarmLimit.LatchEnable = False OrElse m_LoLoLatchReset = True OrElse LowLowAlarmLimit.TimeRemainingFromAlarm > 0 Then
                                            ' LoLo clears above its own deadband. With LoLo 10 and
                                            ' deadband 1, 10.5 keeps the event and 11.2 clears it.
                                            ' The Lo block ran before this clear on the current
                                            ' pass. If the value then sits between 11 and the Lo
                                            ' limit, the Lo block on the next pass can raise Lo.
                                            m_LoLoEventActive = False
                                            LowLowAlarmLimit.UpdateActiveValue(False, localDateTime)
                                            If LowLowAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmLowLowTimeOnAndCount.SetValue(False)
                                            End If
                                            Dim localDoubleCurrentValue As Double
                                            Try
                                                localDoubleCurrentValue = CType(Value.Value, Double)
                                            Catch ex As Exception
                                                localDoubleCurrentValue = Double.MinValue
                                            End Try
                                            alm = New ClassAlarmToProcess(FuCodeEx & "_LoLo_Event", "Tag Event", LowLowAlarmLimit.AlarmGroup, LowLowAlarmLimit.AlarmPriority, m_LoLoPrevAlarmText, LowLowAlarmLimit.Units, m_LoLoEventActive, localDoubleCurrentValue, localDateTime, LowLowAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoLoEvent", LowLowAlarmLimit.TimeStampOffsetHours, localDoubleLoLoLimit, LowLowAlarmLimit.Document)
                                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                            End SyncLock
                                        End If
                                    End If
                                End If
                            End If

                            If m_LoLoAlarmActive Then
                                If (CDbl(Value.Value) > (CDbl(LowLowAlarmLimit.Value) + LowLowAlarmLimit.AlarmDeadband)) OrElse
                                       CDbl(Value.Value) <= LowLowAlarmLimit.OutOfRange Then
                                    'was active, now clear
                                    If Value.Quality = True AndAlso LowLowAlarmLimit.Quality Then
                                        'condition was true, was active, so now need to deactivate it
                                        'but only if the alarm can transition state
                                        If LowLowAlarmLimit.LatchEnable = False OrElse m_LoLoLatchReset = True OrElse LowLowAlarmLimit.TimeRemainingFromAlarm > 0 Then
                                            m_LoLoAlarmActive = False
                                            'add generation of alarm to process!
                                            LowLowAlarmLimit.UpdateActiveValue(False, localDateTime)
                                            If LowLowAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmLowLowTimeOnAndCount.SetValue(False)
                                            End If
                                            Dim localDoubleCurrentValue As Double
                                            Try
                                                localDoubleCurrentValue = CType(Value.Value, Double)
                                            Catch ex As Exception
                                                localDoubleCurrentValue = Double.MinValue
                                            End Try
                                            alm = New ClassAlarmToProcess(FuCodeEx & "_LoLo", "Low Low", LowLowAlarmLimit.AlarmGroup, LowLowAlarmLimit.AlarmPriority, m_LoLoPrevAlarmText, LowLowAlarmLimit.Units, m_LoLoAlarmActive, localDoubleCurrentValue, localDateTime, LowLowAlarmLimit.AlarmDelayTime, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoLo", LowLowAlarmLimit.TimeStampOffsetHours, localDoubleLoLoLimit, LowLowAlarmLimit.Document)
                                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                FENREVELAlarms.AlarmsToProcessQueue.
                                                    Enqueue(alm)
                                            End SyncLock
                                        End If
                                    End If
                                End If
                            End If
                        End If 'end if the lolo limit is exceeded
                    Else
                        'the lolo alarm is disabled
                        'if there were any events or alarms they should be cleared
                        If m_LoLoEventActive Then
                            ' When LoLo is disabled, both flags are cleared unconditionally. The
                            ' Lo alarm is left alone, even when ClearHiAndLoAlarms is on.
                            m_LoLoEventActive = False
                            'add generation of alarm to process!
                            LowLowAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If LowLowAlarmLimit.TimeOnAndCountEnable Then
                                AlarmLowLowTimeOnAndCount.SetValue(False)
                            End If
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            alm = New ClassAlarmToProcess(FuCodeEx & "_LoLo_Event", "Tag Event", LowLowAlarmLimit.AlarmGroup, LowLowAlarmLimit.AlarmPriority, m_LoLoPrevAlarmText, LowLowAlarmLimit.Units, m_LoLoEventActive, localDoubleCurrentValue, localDateTime, LowLowAlarmLimit.AlarmDelayTime, Not ModuleCommon.KeepAlarmsWhenDisabled, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoLoEvent", LowLowAlarmLimit.TimeStampOffsetHours, localDoubleLoLoLimit, LowLowAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                        If m_LoLoAlarmActive Then
                            'there was an ALARM, now to clear it
                            m_LoLoAlarmActive = False
                            'add generation of alarm to process!
                            LowLowAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If LowLowAlarmLimit.TimeOnAndCountEnable Then
                                AlarmLowLowTimeOnAndCount.SetValue(False)
                            End If
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            alm = New ClassAlarmToProcess(FuCodeEx & "_LoLo", "Low Low", LowLowAlarmLimit.AlarmGroup, LowLowAlarmLimit.AlarmPriority, m_LoLoPrevAlarmText, LowLowAlarmLimit.Units, m_LoLoAlarmActive, localDoubleCurrentValue, localDateTime, LowLowAlarmLimit.AlarmDelayTime, Not ModuleCommon.KeepAlarmsWhenDisabled, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "LoLo", LowLowAlarmLimit.TimeStampOffsetHours, localDoubleLoLoLimit, LowLowAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                    End If 'end if alarm processing is enabled
                End If ' end if lolo alarm is configured
                If Not (DigitalAlarmLimit Is Nothing) Then   'the value field is empty if no alarming
                    'determine if the value is exceeded is the alarm is enabled
                    'make sure that digital values are converted to 0 or one
                    Dim localFloatOneOrZero As Double
                    ' The digital limit is logged as 1 or 0. A limit that does not convert to
                    ' Boolean is logged as Double.MinValue.
                    Try
                        ' CType to Boolean gives True for a Boolean True or any nonzero number. A
                        ' value that does not convert lands in the catch. The result is only
                        ' logged; the activation test below converts the limit again on its own.
                        If CType(DigitalAlarmLimit.Value, Boolean) = True Then
                            localFloatOneOrZero = 1
                        Else
                            localFloatOneOrZero = 0
                        End If
                    Catch ex As Exception
                        localFloatOneOrZero = Double.MinValue
                    End Try

                    ' The tag value is read as a digital state only when its quality is good. A
                    ' Boolean is taken as it is, and any nonzero number reads as True.
                    Dim localCurrentValueKnownTrueOrFalse As Boolean = False
                    If Value.Quality Then
                        Try
                            ' A Boolean value is used as it is, so a tag that already holds True
                            ' or False never goes through the numeric test below.
                            If Value.Value.GetType Is GetType(Boolean) Then
                                DigitalValue = CType(Value.Value, Boolean)
                                localCurrentValueKnownTrueOrFalse = True
                            Else
                                ' Example: 0.5 and -3 give True, 0 gives False. NaN fails both
                                ' comparisons and gives False. A value that does not convert to
                                ' Double, or a null value, throws and is swallowed, leaving the
                                ' state unknown.
                                If (CType(Value.Value, Double) > 0) OrElse (CType(Value.Value, Double) < 0) Then
                                    DigitalValue = True
                                Else
                                    DigitalValue = False
                                End If
                                localCurrentValueKnownTrueOrFalse = True
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                    ' The digital state above is worked out even when processingDig is False,
                    ' because the disabled branch logs it as 1 or 0 in its records.
                    If processingDig Then
                        ' With an unknown state, neither activation nor clearing runs, so the
                        ' digital alarm and event hold their state on this pass.
                        If localCurrentValueKnownTrueOrFalse = True Then
                            ' Activation needs the tag state to equal the limit state with good
                            ' quality on both. The limit is converted outside any Try, so a limit
                            ' that does not convert to Boolean throws and skips the ROC limit on
                            ' this pass.
                            If CType(DigitalValue, Boolean) = CType(DigitalAlarmLimit.Value, Boolean) And
                                Value.Quality And
                                    DigitalAlarmLimit.Quality Then
                                'the digital alarm should be set
                                If DigitalAlarmLimit.LogAsEvent Then
                                    'check the alarm is already set
                                    If m_DigAlarmActive Then
                                        ' In the event-mode step for digital, an alarm left from
                                        ' alarm mode is cleared first. Its record uses the
                                        ' AppendFalse text built below and True in the flag after
                                        ' AlarmDelayTime.
                                        m_DigAlarmActive = False
                                        DigitalAlarmLimit.UpdateActiveValue(False, localDateTime)

                                        If DigitalAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmDigitalTimeOnAndCount.SetValue(False)
                                        End If

                                        Dim localAlarmText As String

                                        ' Digital text is built on each record from the limit's
                                        ' current settings. Clears use
                                        ' DigitalAlarmTextAppendFalse, and activations use
                                        ' DigitalAlarmTextAppendTrue.
                                        If DigitalAlarmLimit.DigitalAlarmTextAppendFalse <> "" Then
                                            ' With SetAlarmText set to Append, the extra text goes
                                            ' before the alarm text. Otherwise it goes after.
                                            ' Example: extra "OFF" and text "Pump 1" give "OFF
                                            ' Pump 1" with Append, and "Pump 1 OFF" otherwise.
                                            If DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Then
                                                localAlarmText = DigitalAlarmLimit.DigitalAlarmTextAppendFalse & " " & DigitalAlarmLimit.GetAlarmTextToUse
                                                ' A transaction log entry is written only when
                                                ' FENREVELLogs.m_LogTransactionsAlarmLog is set.
                                                ' Entries come only from the non-empty AppendFalse
                                                ' branches, and each case label tells which branch
                                                ' built the text. Activation texts are not logged.
                                                If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                                    FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 02:" & vbCrLf & _
                                                    "localAlarmText: " & localAlarmText & vbCrLf & _
                                                    "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                                    "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                                End If
                                            Else
                                                localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse & " " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse
                                                If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                                    FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 03:" & vbCrLf & _
                                                    "localAlarmText: " & localAlarmText & vbCrLf & _
                                                    "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                                    "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                                End If
                                            End If
                                        Else
                                            ' An empty append text leaves the alarm text
                                            ' unchanged.
                                            localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse
                                        End If

                                        ' The logged value is the digital state as 1 or 0, not the
                                        ' raw tag value.
                                        Dim localCurrentValue As Double
                                        Try
                                            If DigitalValue = True Then
                                                localCurrentValue = 1
                                            Else
                                                localCurrentValue = 0
                                            End If
                                        Catch ex As Exception
                                            localCurrentValue = 0
                                        End Try
                                        alm =
                                            New ClassAlarmToProcess(FuCodeEx & "_Dig", "Digital",
                                                                    DigitalAlarmLimit.AlarmGroup,
                                                                    DigitalAlarmLimit.AlarmPriority, localAlarmText,
                                                                    DigitalAlarmLimit.Units, m_DigAlarmActive,
                                                                    localCurrentValue, localDateTime,
                                                                    DigitalAlarmLimit.AlarmDelayTime, True, False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                                    m_ReferencePath, "Dig", DigitalAlarmLimit.TimeStampOffsetHours, localFloatOneOrZero, DigitalAlarmLimit.Document)
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.
                                                Enqueue(alm)
                                        End SyncLock
                                    End If
                                    ' The event is raised once per excursion. While the tag state
                                    ' keeps matching the limit state, later passes queue nothing
                                    ' for the digital event.
                                    If m_DigEventActive = False Then
                                        'was not previously active, first set the active state
                                        'then flag if generating events or if waiting for delay time
                                        m_DigEventActive = True
                                        ' Delay rule as for the analog levels.
                                        If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or DigitalAlarmLimit.AlarmDelayTime < 1 Then
                                            DigitalAlarmLimit.UpdateActiveValue(True, localDateTime)
                                            If DigitalAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmDigitalTimeOnAndCount.SetValue(True)
                                            End If
                                        End If
                                        ' m_DigPrevAlarmText is stored, but the digital records
                                        ' use localAlarmText, rebuilt each time.
                                        m_DigPrevAlarmText = DigitalAlarmLimit.GetAlarmTextToUse()

                                        Dim localAlarmText As String
                                        ' Activation text uses DigitalAlarmTextAppendTrue, placed
                                        ' by the same Append rule.
                                        If DigitalAlarmLimit.DigitalAlarmTextAppendTrue <> "" Then
                                            ' Example: AppendTrue "ON" and text "Pump 1" give "ON
                                            ' Pump 1" with Append and "Pump 1 ON" otherwise. An
                                            ' empty AppendTrue leaves "Pump 1".
                                            If DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Then
                                                localAlarmText = DigitalAlarmLimit.DigitalAlarmTextAppendTrue & " " & DigitalAlarmLimit.GetAlarmTextToUse
                                            Else
                                                localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse & " " & DigitalAlarmLimit.DigitalAlarmTextAppendTrue
                                            End If
                                        Else
                                            localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse
                                        End If

                                        Dim localCurrentValue As Double
                                        Try
                                            If DigitalValue = True Then
                                                localCurrentValue = 1
                                            Else
                                                localCurrentValue = 0
                                            End If
                                        Catch ex As Exception
                                            localCurrentValue = 0
                                        End Try
                                        alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_Dig_Event", "Tag Event",
                                                                    DigitalAlarmLimit.AlarmGroup,
                                                                    DigitalAlarmLimit.AlarmPriority,
                                                                    localAlarmText,
                                                                    DigitalAlarmLimit.Units, m_DigEventActive,
                                                                    localCurrentValue, localDateTime,
                                                                    DigitalAlarmLimit.AlarmDelayTime, False, False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08,
                                                                    m_Name, m_ReferencePath, "DigEvent", DigitalAlarmLimit.TimeStampOffsetHours, localFloatOneOrZero, DigitalAlarmLimit.Document)
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.
                                                Enqueue(alm)
                                        End SyncLock
                                    End If
                                Else
                                    'we should not be logging events
                                    'first see if was in event state
                                    If m_DigEventActive Then
                                        ' In the alarm-mode step, a digital event left from event
                                        ' mode is cleared before the alarm test. Its record uses
                                        ' AppendFalse text and True in the flag after
                                        ' AlarmDelayTime.
                                        m_DigEventActive = False
                                        DigitalAlarmLimit.UpdateActiveValue(False, localDateTime)
                                        If DigitalAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmDigitalTimeOnAndCount.SetValue(False)
                                        End If

                                        Dim localAlarmText As String
                                        If DigitalAlarmLimit.DigitalAlarmTextAppendFalse <> "" Then
                                            If DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Then
                                                ' The AppendFalse placement is the same as in event
                                                ' mode; only the case label in the transaction log
                                                ' differs.
                                                localAlarmText = DigitalAlarmLimit.DigitalAlarmTextAppendFalse & " " & DigitalAlarmLimit.GetAlarmTextToUse
                                                If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                                    FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 06:" & vbCrLf & _
                                                    "localAlarmText: " & localAlarmText & vbCrLf & _
                                                    "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                                    "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                                End If
                                            Else
                                                localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse & " " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse
                                                If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                                    FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 07:" & vbCrLf & _
                                                    "localAlarmText: " & localAlarmText & vbCrLf & _
                                                    "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                                    "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                                End If
                                            End If
                                        Else
                                            localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse
                                        End If

                                        Dim localCurrentValue As Double

                                        Try
                                            If DigitalValue = True Then
                                                localCurrentValue = 1
                                            Else
                                                localCurrentValue = 0
                                            End If
                                        Catch ex As Exception
                                            localCurrentValue = 0
                                        End Try

                                        alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_Dig_Event", "Tag Event",
                                                                    DigitalAlarmLimit.AlarmGroup,
                                                                    DigitalAlarmLimit.AlarmPriority,
                                                                    localAlarmText,
                                                                    DigitalAlarmLimit.Units, m_DigEventActive,
                                                                    localCurrentValue,
                                                                    localDateTime, DigitalAlarmLimit.AlarmDelayTime, True, False,
                                                                    AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "DigEvent", DigitalAlarmLimit.TimeStampOffsetHours, localFloatOneOrZero, DigitalAlarmLimit.Document)

                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.
                                                Enqueue(alm)
                                        End SyncLock
                                    End If

                                    'if alarm was clear, and (clear all hi and low alarms not selected
                                    'or the clear all hi and low alarms not selected then process the alarm in the system
                                    If Not m_DigAlarmActive Then
                                        'set the alarm active
                                        'flag that previous value be deleted
                                        m_DigAlarmActive = True
                                        ' No ClearHiAndLoAlarms gate applies to digital. When the
                                        ' delay rule is not met, only m_DigAlarmActive and the
                                        ' queued record change here.
                                        If ModuleCommon.UpdateAlarmStatusWithoutAlarmTimeDelay Or
                                            DigitalAlarmLimit.AlarmDelayTime < 1 Then
                                            DigitalAlarmLimit.UpdateActiveValue(True, localDateTime)
                                            If DigitalAlarmLimit.TimeOnAndCountEnable Then
                                                AlarmDigitalTimeOnAndCount.SetValue(True)
                                            End If
                                        End If
                                        m_DigPrevAlarmText = DigitalAlarmLimit.GetAlarmTextToUse
                                        Dim localAlarmText As String
                                        If DigitalAlarmLimit.DigitalAlarmTextAppendTrue <> "" Then
                                            If DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Then
                                                localAlarmText = DigitalAlarmLimit.DigitalAlarmTextAppendTrue & " " & DigitalAlarmLimit.GetAlarmTextToUse
                                            Else
                                                localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse & " " & DigitalAlarmLimit.DigitalAlarmTextAppendTrue
                                            End If
                                        Else
                                            localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse
                                        End If

                                        Dim localCurrentValue As Double
                                        Try
                                            If DigitalValue = True Then
                                                localCurrentValue = 1
                                            Else
                                                localCurrentValue = 0
                                            End If
                                        Catch ex As Exception
                                            localCurrentValue = 0
                                        End Try

                                        alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_Dig", "Digital",
                                                                    DigitalAlarmLimit.AlarmGroup,
                                                                    DigitalAlarmLimit.AlarmPriority,
                                                                    localAlarmText,
                                                                    DigitalAlarmLimit.Units, m_DigAlarmActive,
                                                                    localCurrentValue,
                                                                    localDateTime, DigitalAlarmLimit.AlarmDelayTime, False,
                                                                    False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                                    m_ReferencePath, "Dig", DigitalAlarmLimit.TimeStampOffsetHours, localFloatOneOrZero, DigitalAlarmLimit.Document)
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.
                                                Enqueue(alm)
                                        End SyncLock
                                    End If
                                End If 'end if logging events or not
                            Else
                                'the digital alarm is not in the triggered state
                                If m_DigEventActive Then
                                    'there was a DIG EVENT, now to clear it
                                    'check to see if the alarm state can be changed
                                    If CStr(DigitalValue) <> CStr(DigitalAlarmLimit.Value) And
                                        Value.Quality And
                                        DigitalAlarmLimit.Quality And
                                        (DigitalAlarmLimit.LatchEnable = False OrElse m_DigLatchReset = True OrElse DigitalAlarmLimit.TimeRemainingFromAlarm > 0) Then
                                        ' The clear needs four things: the state differs from the
                                        ' limit, both qualities are good, and the latch allows it.
                                        ' There is no deadband. Both sides are compared as text,
                                        ' and CStr of the Boolean state is "True" or "False".
                                        ' Example: limit True, tag state False, good quality and
                                        ' LatchEnable False clear the event on this pass. And
                                        ' evaluates every part, so TimeRemainingFromAlarm is read
                                        ' even when an earlier part is False.
                                        m_DigEventActive = False
                                        DigitalAlarmLimit.UpdateActiveValue(False, localDateTime)
                                        If DigitalAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmDigitalTimeOnAndCount.SetValue(False)
                                        End If
                                        Dim localAlarmText As String
                                        If DigitalAlarmLimit.DigitalAlarmTextAppendFalse <> "" Then
                                            If DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Then
                                                localAlarmText = DigitalAlarmLimit.DigitalAlarmTextAppendFalse & " " & DigitalAlarmLimit.GetAlarmTextToUse
                                                If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                                    FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 10:" & vbCrLf & _
                                                    "localAlarmText: " & localAlarmText & vbCrLf & _
                                                    "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                                    "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                                End If
                                            Else
                                                localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse & " " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse
                                                If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                                    FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 11:" & vbCrLf & _
                                                    "localAlarmText: " & localAlarmText & vbCrLf & _
                                                    "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                                    "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                                End If
                                            End If
                                        Else
                                            localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse
                                        End If

                                        Dim localCurrentValue As Double
                                        Try
                                            If DigitalValue = True Then
                                                localCurrentValue = 1
                                            Else
                                                localCurrentValue = 0
                                            End If
                                        Catch ex As Exception
                                            localCurrentValue = 0
                                        End Try
                                        alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_Dig_Event", "Tag Event",
                                                                    DigitalAlarmLimit.AlarmGroup,
                                                                    DigitalAlarmLimit.AlarmPriority,
                                                                    localAlarmText,
                                                                    DigitalAlarmLimit.Units, m_DigEventActive,
                                                                    localCurrentValue, localDateTime,
                                                                    DigitalAlarmLimit.AlarmDelayTime, False, False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                 AdditionalAlarmLogDataInteger02,
                                                                 AdditionalAlarmLogDataInteger03,
                                                                 AdditionalAlarmLogDataInteger04,
                                                                 AdditionalAlarmLogDataInteger05,
                                                                 AdditionalAlarmLogDataInteger06,
                                                                 AdditionalAlarmLogDataInteger07,
                                                                 AdditionalAlarmLogDataInteger08, m_Name,
                                            m_ReferencePath, "DigEvent", DigitalAlarmLimit.TimeStampOffsetHours, localFloatOneOrZero, DigitalAlarmLimit.Document)
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.
                                                Enqueue(alm)
                                        End SyncLock
                                    End If
                                End If

                                ' Alarm clear with the same test as the event clear above.
                                If m_DigAlarmActive Then
                                    'there was an ALARM, now to clear it
                                    'check to see if the alarm state can be changed
                                    If CStr(DigitalValue) <> CStr(DigitalAlarmLimit.Value) And
                                        Value.Quality And
                                        DigitalAlarmLimit.Quality And
                                        (DigitalAlarmLimit.LatchEnable = False OrElse m_DigLatchReset = True OrElse DigitalAlarmLimit.TimeRemainingFromAlarm > 0) Then
                                        ' This uses the same four-part test as the event clear
                                        ' above. The two records differ only in ID, type label,
                                        ' active flag and level code.
                                        m_DigAlarmActive = False
                                        DigitalAlarmLimit.UpdateActiveValue(False, localDateTime)
                                        If DigitalAlarmLimit.TimeOnAndCountEnable Then
                                            AlarmDigitalTimeOnAndCount.SetValue(False)
                                        End If
                                        Dim localAlarmText As String
                                        If DigitalAlarmLimit.DigitalAlarmTextAppendFalse <> "" Then
                                            If DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Then
                                                localAlarmText = DigitalAlarmLimit.DigitalAlarmTextAppendFalse & " " & DigitalAlarmLimit.GetAlarmTextToUse
                                                If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                                    FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 12:" & vbCrLf & _
                                                    "localAlarmText: " & localAlarmText & vbCrLf & _
                                                    "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                                    "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                                End If
                                            Else
                                                localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse & " " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse
                                                If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                                    FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 13:" & vbCrLf & _
                                                    "localAlarmText: " & localAlarmText & vbCrLf & _
                                                    "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                                    "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                                End If
                                            End If

                                        Else
                                            localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse
                                        End If

                                        Dim localCurrentValue As Double
                                        Try
                                            If DigitalValue = True Then
                                                localCurrentValue = 1
                                            Else
                                                localCurrentValue = 0
                                            End If
                                        Catch ex As Exception
                                            localCurrentValue = 0
                                        End Try
                                        alm = _
                                            New ClassAlarmToProcess(FuCodeEx & "_Dig", "Digital",
                                                                    DigitalAlarmLimit.AlarmGroup,
                                                                    DigitalAlarmLimit.AlarmPriority,
                                                                    localAlarmText, DigitalAlarmLimit.Units, m_DigAlarmActive,
                                                                    localCurrentValue, localDateTime,
                                                                    DigitalAlarmLimit.AlarmDelayTime, False, False,
                                                                     AdditionalAlarmLogDataInteger01,
                                                                 AdditionalAlarmLogDataInteger02,
                                                                 AdditionalAlarmLogDataInteger03,
                                                                 AdditionalAlarmLogDataInteger04,
                                                                 AdditionalAlarmLogDataInteger05,
                                                                 AdditionalAlarmLogDataInteger06,
                                                                 AdditionalAlarmLogDataInteger07,
                                                                 AdditionalAlarmLogDataInteger08, m_Name,
                                            m_ReferencePath, "Dig", DigitalAlarmLimit.TimeStampOffsetHours, localFloatOneOrZero, DigitalAlarmLimit.Document)
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.
                                                Enqueue(alm)
                                        End SyncLock
                                    End If
                                End If
                            End If
                        End If
                    Else
                        'make sure alarms are turned off
                        'the digital alarm is disabled
                        'if there were any events or alarms they should be cleared
                        If m_DigEventActive Then
                            ' When digital is disabled, both flags are cleared with no state,
                            ' quality or latch test, so this runs even when the state is unknown.
                            ' The text still follows the AppendFalse rule.
                            m_DigEventActive = False
                            'add generation of alarm to process!
                            DigitalAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If DigitalAlarmLimit.TimeOnAndCountEnable Then
                                AlarmDigitalTimeOnAndCount.SetValue(False)
                            End If

                            Dim localAlarmText As String
                            If DigitalAlarmLimit.DigitalAlarmTextAppendFalse <> "" Then
                                If DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Then
                                    localAlarmText = DigitalAlarmLimit.DigitalAlarmTextAppendFalse & " " & DigitalAlarmLimit.GetAlarmTextToUse
                                    If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                        FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 14:" & vbCrLf & _
                                        "localAlarmText: " & localAlarmText & vbCrLf & _
                                        "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                        "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                    End If
                                Else
                                    localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse & " " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse
                                    If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                        FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 15:" & vbCrLf & _
                                        "localAlarmText: " & localAlarmText & vbCrLf & _
                                        "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                        "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                    End If
                                End If
                            Else
                                localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse
                            End If

                            Dim localCurrentValue As Double
                            Try
                                If DigitalValue = True Then
                                    localCurrentValue = 1
                                Else
                                    localCurrentValue = 0
                                End If
                            Catch ex As Exception
                                localCurrentValue = 0
                            End Try
                            alm = _
                                New ClassAlarmToProcess(FuCodeEx & "_Dig_Event", "Tag Event",
                                                        DigitalAlarmLimit.AlarmGroup, DigitalAlarmLimit.AlarmPriority,
                                                        localAlarmText,
                                                        DigitalAlarmLimit.Units, m_DigEventActive, localCurrentValue,
                                                        localDateTime, DigitalAlarmLimit.AlarmDelayTime,
                                                        Not ModuleCommon.KeepAlarmsWhenDisabled, False,
                                                         AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                        m_ReferencePath, "DigEvent", DigitalAlarmLimit.TimeStampOffsetHours, localFloatOneOrZero, DigitalAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                        If m_DigAlarmActive Then
                            'there was an ALARM, now to clear it
                            m_DigAlarmActive = False
                            'add generation of alarm to process!
                            DigitalAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If DigitalAlarmLimit.TimeOnAndCountEnable Then
                                AlarmDigitalTimeOnAndCount.SetValue(False)
                            End If

                            Dim localAlarmText As String
                            If DigitalAlarmLimit.DigitalAlarmTextAppendFalse <> "" Then
                                If DigitalAlarmLimit.SetAlarmText = ClassParameter.SetAlarmTextTypes.Append Then
                                    localAlarmText = DigitalAlarmLimit.DigitalAlarmTextAppendFalse & " " & DigitalAlarmLimit.GetAlarmTextToUse
                                    If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                        FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 16:" & vbCrLf & _
                                        "localAlarmText: " & localAlarmText & vbCrLf & _
                                        "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                        "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                    End If
                                Else
                                    localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse & " " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse
                                    If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                        FENREVELLogs.LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 17:" & vbCrLf & _
                                        "localAlarmText: " & localAlarmText & vbCrLf & _
                                        "DigitalAlarmLimit.DigitalAlarmTextAppendFalse: " & DigitalAlarmLimit.DigitalAlarmTextAppendFalse & vbCrLf & _
                                        "DigitalAlarmLimit.GetAlarmTextToUse: " & DigitalAlarmLimit.GetAlarmTextToUse())
                                    End If
                                End If
                            Else
                                localAlarmText = DigitalAlarmLimit.GetAlarmTextToUse
                            End If

                            Dim localCurrentValue As Double
                            Try
                                If DigitalValue = True Then
                                    localCurrentValue = 1
                                Else
                                    localCurrentValue = 0
                                End If
                            Catch ex As Exception
                                localCurrentValue = 0
                            End Try
                            alm = _
                                New ClassAlarmToProcess(FuCodeEx & "_Dig", "Digital", DigitalAlarmLimit.AlarmGroup,
                                                        DigitalAlarmLimit.AlarmPriority,
                                                        localAlarmText, DigitalAlarmLimit.Units, m_DigAlarmActive,
                                                        localCurrentValue, localDateTime,
                                                        DigitalAlarmLimit.AlarmDelayTime, Not ModuleCommon.KeepAlarmsWhenDisabled, False,
                                                         AdditionalAlarmLogDataInteger01,
                                                                     AdditionalAlarmLogDataInteger02,
                                                                     AdditionalAlarmLogDataInteger03,
                                                                     AdditionalAlarmLogDataInteger04,
                                                                     AdditionalAlarmLogDataInteger05,
                                                                     AdditionalAlarmLogDataInteger06,
                                                                     AdditionalAlarmLogDataInteger07,
                                                                     AdditionalAlarmLogDataInteger08, m_Name,
                                                        m_ReferencePath, "Dig", DigitalAlarmLimit.TimeStampOffsetHours, localFloatOneOrZero, DigitalAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                    End If 'end if alarm processing is enabled
                End If ' end if digital alarm is configured

                ' ROC is driven only by m_InROCAlarm. Neither the tag value nor its quality is
                ' tested in this block.
                If Not (ROCAlarmLimit Is Nothing) Then   'the value field is empty if no alarming
                    'determine if the value is exceeded is the alarm is enabled
                    Dim localDoubleROCLimit As Double
                    ' localDoubleROCLimit only fills the limit field of the ROC records; nothing
                    ' in this block compares a value against it.
                    Try
                        localDoubleROCLimit = CType(ROCAlarmLimit.Value, Double)
                    Catch ex As Exception
                        localDoubleROCLimit = Double.MinValue
                    End Try
                    If processingROC Then
                        ' m_InROCAlarm True is the whole activation condition here. This method
                        ' reads m_InROCAlarm and m_ROCPreviousValue but sets neither of them.
                        If m_InROCAlarm = True Then
                            'alarm got activated and there is a ROC limit alarm configured
                            'and there is no ROC limit that is already active
                            'set the ROC alarm event
                            If ROCAlarmLimit.LogAsEvent = True Then
                                'was not in alarm for ROC, so first clear the alarm
                                If m_ROCAlarmActive = True Then
                                    ' This is the same event-mode step as for the other levels. A
                                    ' ROC alarm left from alarm mode is cleared with True in the
                                    ' flag after the delay argument.
                                    m_ROCAlarmActive = False
                                    'add generation of alarm to process!
                                    ROCAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If ROCAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmROCTimeOnAndCount.SetValue(False)
                                    End If
                                    ' ROC records pass 0 as the delay and log m_ROCPreviousValue
                                    ' as the value, not the current tag value.
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_ROC", "ROC", ROCAlarmLimit.AlarmGroup, ROCAlarmLimit.AlarmPriority, m_ROCPrevAlarmText, ROCAlarmLimit.Units, m_ROCAlarmActive, m_ROCPreviousValue, localDateTime, 0, True, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "ROC", ROCAlarmLimit.TimeStampOffsetHours, localDoubleROCLimit, ROCAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                                ' Event mode for ROC: an active ROC alarm is cleared and queued
                                ' before the event is raised.
                                If m_ROCEventActive = False Then
                                    'was not previously active, first set the active state
                                    'then flag if generating events or if waiting for delay time
                                    m_ROCEventActive = True
                                    ' ROC ignores AlarmDelayTime and the global delay option. The
                                    ' limit's active value and counter are set at once on every
                                    ' activation.
                                    ROCAlarmLimit.UpdateActiveValue(True, localDateTime)
                                    If ROCAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmROCTimeOnAndCount.SetValue(True)
                                    End If
                                    ' The text captured at activation is used by the later ROC
                                    ' clear records until the next activation.
                                    m_ROCPrevAlarmText = ROCAlarmLimit.GetAlarmTextToUse
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_ROC_Event", "Tag Event", ROCAlarmLimit.AlarmGroup, ROCAlarmLimit.AlarmPriority, m_ROCPrevAlarmText, ROCAlarmLimit.Units, m_ROCEventActive, m_ROCPreviousValue, localDateTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "ROCEvent", ROCAlarmLimit.TimeStampOffsetHours, localDoubleROCLimit, ROCAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                            Else
                                'we should not be logging events
                                'first see if was in event state
                                If m_ROCEventActive Then
                                    ' In the alarm-mode step, a ROC event left from event mode is
                                    ' cleared and queued before the ROC alarm is raised.
                                    m_ROCEventActive = False
                                    'add generation of alarm to process!
                                    ROCAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If ROCAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmROCTimeOnAndCount.SetValue(False)
                                    End If
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_ROC_Event", "Tag Event", ROCAlarmLimit.AlarmGroup, ROCAlarmLimit.AlarmPriority, m_ROCPrevAlarmText, ROCAlarmLimit.Units, m_ROCEventActive, m_ROCPreviousValue, localDateTime, 0, True, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "ROCEvent", ROCAlarmLimit.TimeStampOffsetHours, localDoubleROCLimit, ROCAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                                'if alarm was clear, set the alarm active
                                If m_ROCAlarmActive = False Then
                                    'set the alarm active
                                    m_ROCAlarmActive = True
                                    ' As in event mode, the limit's active value and counter are
                                    ' set at once, with no delay check.
                                    ROCAlarmLimit.UpdateActiveValue(True, localDateTime)
                                    If ROCAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmROCTimeOnAndCount.SetValue(True)
                                    End If
                                    m_ROCPrevAlarmText = ROCAlarmLimit.GetAlarmTextToUse
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_ROC", "ROC", ROCAlarmLimit.AlarmGroup, ROCAlarmLimit.AlarmPriority, m_ROCPrevAlarmText, ROCAlarmLimit.Units, m_ROCAlarmActive, m_ROCPreviousValue, localDateTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "ROC", ROCAlarmLimit.TimeStampOffsetHours, localDoubleROCLimit, ROCAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                            End If 'end of logging events or not
                        Else
                            'ROC limit isn't triggered, now see if there was a ROC alarm event that now needs to be 
                            'cleared
                            If m_ROCEventActive Then
                                'event alarm was active, we need to verify that 
                                'limit isn't active
                                If m_InROCAlarm = False And (ROCAlarmLimit.LatchEnable = False OrElse m_ROCLatchReset = True OrElse ROCAlarmLimit.TimeRemainingFromAlarm > 0) Then   'ROC limit is not triggered and the event alarm was active
                                    ' Clearing needs only m_InROCAlarm False and the latch to
                                    ' allow it. There is no deadband or quality test, so one pass
                                    ' with m_InROCAlarm False is enough to clear an unlatched ROC
                                    ' event. A latched event stays active until a pass with this
                                    ' level's reset flag set or TimeRemainingFromAlarm above zero.
                                    m_ROCEventActive = False
                                    'add generation of alarm to process!
                                    ROCAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If ROCAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmROCTimeOnAndCount.SetValue(False)
                                    End If
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_ROC_Event", "Tag Event", ROCAlarmLimit.AlarmGroup, ROCAlarmLimit.AlarmPriority, m_ROCPrevAlarmText, ROCAlarmLimit.Units, m_ROCAlarmActive, m_ROCPreviousValue, localDateTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "ROCEvent", ROCAlarmLimit.TimeStampOffsetHours, localDoubleROCLimit, ROCAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                            End If

                            ' The latch test comes first here, but the result is the same as for
                            ' the event: both m_InROCAlarm False and the latch allowing it.
                            If m_ROCAlarmActive And (ROCAlarmLimit.LatchEnable = False OrElse m_ROCLatchReset = True OrElse ROCAlarmLimit.TimeRemainingFromAlarm > 0) Then  'ROC limit isn't triggered, now see if there was a ROC alarm that now needs to be cleared
                                If Not m_InROCAlarm Then
                                    'was active, now clear
                                    m_ROCAlarmActive = False
                                    'add generation of alarm to process!
                                    ROCAlarmLimit.UpdateActiveValue(False, localDateTime)
                                    If ROCAlarmLimit.TimeOnAndCountEnable Then
                                        AlarmROCTimeOnAndCount.SetValue(False)
                                    End If
                                    alm = New ClassAlarmToProcess(FuCodeEx & "_ROC", "ROC", ROCAlarmLimit.AlarmGroup, ROCAlarmLimit.AlarmPriority, m_ROCPrevAlarmText, ROCAlarmLimit.Units, m_ROCAlarmActive, m_ROCPreviousValue, localDateTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "ROC", ROCAlarmLimit.TimeStampOffsetHours, localDoubleROCLimit, ROCAlarmLimit.Document)
                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                                    End SyncLock
                                End If
                            End If
                        End If 'end if the ROC limit is exceeded
                    Else
                        'the ROC alarm is disabled
                        'if there were any events or alarms they should be cleared
                        If m_ROCEventActive Then
                            ' When ROC is disabled, both flags are cleared without reading
                            ' m_InROCAlarm or the latch. The records carry Not
                            ' KeepAlarmsWhenDisabled in the flag after the delay argument.
                            m_ROCEventActive = False
                            'add generation of alarm to process!
                            ROCAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If ROCAlarmLimit.TimeOnAndCountEnable Then
                                AlarmROCTimeOnAndCount.SetValue(False)
                            End If
                            ' The disabled-branch records log the current tag value, or
                            ' Double.MinValue if it does not convert, unlike the other ROC records
                            ' above.
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            alm = New ClassAlarmToProcess(FuCodeEx & "_ROC_Event", "Tag Event", ROCAlarmLimit.AlarmGroup, ROCAlarmLimit.AlarmPriority, m_ROCPrevAlarmText, ROCAlarmLimit.Units, m_ROCAlarmActive, localDoubleCurrentValue, localDateTime, 0, Not ModuleCommon.KeepAlarmsWhenDisabled, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "ROCEvent", ROCAlarmLimit.TimeStampOffsetHours, localDoubleROCLimit, ROCAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                        If m_ROCAlarmActive Then
                            'there was an ALARM, now to clear it
                            m_ROCAlarmActive = False
                            'add generation of alarm to process!
                            ROCAlarmLimit.UpdateActiveValue(False, localDateTime)
                            If ROCAlarmLimit.TimeOnAndCountEnable Then
                                AlarmROCTimeOnAndCount.SetValue(False)
                            End If
                            Dim localDoubleCurrentValue As Double
                            Try
                                localDoubleCurrentValue = CType(Value.Value, Double)
                            Catch ex As Exception
                                localDoubleCurrentValue = Double.MinValue
                            End Try
                            alm = New ClassAlarmToProcess(FuCodeEx & "_ROC", "ROC", ROCAlarmLimit.AlarmGroup, ROCAlarmLimit.AlarmPriority, m_ROCPrevAlarmText, ROCAlarmLimit.Units, m_ROCAlarmActive, localDoubleCurrentValue, localDateTime, 0, Not ModuleCommon.KeepAlarmsWhenDisabled, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, AdditionalAlarmLogDataInteger08, m_Name, m_ReferencePath, "ROC", ROCAlarmLimit.TimeStampOffsetHours, localDoubleROCLimit, ROCAlarmLimit.Document)
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alm)
                            End SyncLock
                        End If
                    End If  'end if the alarm processing is enabled
                End If ' end if ROC alarm is configured
            Catch ex As Exception
                ' Logging depends on FENREVELLogs.m_LogErrors; with it off the exception is
                ' dropped. Either way the pass goes on to the counter sync and the latch-reset
                ' clearing.
                If FENREVELLogs.m_LogErrors Then
                    If m_ReferencePath <> "" Then
                        FENREVELLogs.LogError("ClassTag: ProcessAlarms: TagName: " & m_ReferencePath & "." & m_Name & " Exception: " & ex.Message)
                    Else
                        FENREVELLogs.LogError("ClassTag: ProcessAlarms: TagName: " & m_Name & " Exception: " & ex.Message)
                    End If
                End If
            End Try

            ' The time-on counters are synced once, after the first full pass, with the combined
            ' alarm-or-event state of each level. This covers state the flags held before any
            ' change was queued. This block has its own Try, so it runs even if the limit
            ' evaluation above failed.
            Try
                ' m_ProcessedAlarmsOnce is set True before any counter is touched, so a failing
                ' SetValue below does not make the sync retry on the next pass. From then on an
                ' idle tag can take the early exit above.
                If m_ProcessedAlarmsOnce = False Then
                    m_ProcessedAlarmsOnce = True
                    ' CBool lets TimeOnAndCountEnable be any value that converts to Boolean.
                    If Not (HighHighAlarmLimit Is Nothing) AndAlso CBool(HighHighAlarmLimit.TimeOnAndCountEnable) Then
                        ' Example: m_HiHiAlarmActive False and m_HiHiEventActive True give
                        ' SetValue(True). Only both False give SetValue(False).
                        AlarmHighHighTimeOnAndCount.SetValue(m_HiHiAlarmActive Or m_HiHiEventActive)
                    End If
                    If Not (HighAlarmLimit Is Nothing) AndAlso CBool(HighAlarmLimit.TimeOnAndCountEnable) Then
                        AlarmHighTimeOnAndCount.SetValue(m_HiAlarmActive Or m_HiEventActive)
                    End If
                    If Not (LowAlarmLimit Is Nothing) AndAlso CBool(LowAlarmLimit.TimeOnAndCountEnable) Then
                        AlarmLowTimeOnAndCount.SetValue(m_LoAlarmActive Or m_LoEventActive)
                    End If
                    If Not (LowLowAlarmLimit Is Nothing) AndAlso CBool(LowLowAlarmLimit.TimeOnAndCountEnable) Then
                        AlarmLowLowTimeOnAndCount.SetValue(m_LoLoAlarmActive Or m_LoLoEventActive)
                    End If
                    If Not (DigitalAlarmLimit Is Nothing) AndAlso CBool(DigitalAlarmLimit.TimeOnAndCountEnable) Then
                        AlarmDigitalTimeOnAndCount.SetValue(m_DigAlarmActive Or m_DigEventActive)
                    End If
                    If Not (ROCAlarmLimit Is Nothing) AndAlso CBool(ROCAlarmLimit.TimeOnAndCountEnable) Then
                        AlarmROCTimeOnAndCount.SetValue(m_ROCAlarmActive Or m_ROCEventActive)
                    End If
                End If
            Catch ex As Exception
                ' An exception here skips the sync for the remaining levels, and the flag set
                ' above prevents a retry.
                If FENREVELLogs.m_LogErrors Then
                    If m_ReferencePath <> "" Then
                        FENREVELLogs.LogError("ClassTag: ProcessAlarms: Setting TimeOnAndCount: TagName: " & m_ReferencePath & "." & m_Name & " Exception: " & ex.Message)
                    Else
                        FENREVELLogs.LogError("ClassTag: ProcessAlarms: Setting TimeOnAndCount: TagName: " & m_Name & " Exception: " & ex.Message)
                    End If
                End If
            End Try

        Catch ex As Exception
            ' This catches failures outside the inner Try blocks: the no-limits test, the clock
            ' read, the enable checks and the two PerformCheck calls. Its message carries no tag
            ' name, unlike the inner catches.
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassTag: ProcessAlarms: Main Exception: " & ex.Message)
            End If
        End Try

            ' These six latch-reset flags are one-shot. They are cleared at the end of every pass
            ' that got through the gate, whether or not any alarm was actually cleared. A reset
            ' that arrives while the value is still past its limit, or while quality is bad, is
            ' used up here, and the latched alarm stays active until another reset comes in.
            m_HiHiLatchReset = False
            m_HiLatchReset = False
            m_LoLatchReset = False
            m_LoLoLatchReset = False
            m_DigLatchReset = False
            m_ROCLatchReset = False
        End If
    End Sub
#End Region 'Process Alarms


End Class
