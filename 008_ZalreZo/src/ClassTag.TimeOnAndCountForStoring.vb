' Saves and restores the time-on and count statistics kept for a tag's value and for each of its
' alarm limits, and builds a summary of them. GetTimeOnAndCountForStoring copies each enabled
' tracker into a ClassTimeOnAndCountForStoring snapshot and labels it with the tracker's
' ParameterType string. SetTimeOnAndCountForStoring takes one such snapshot, uses that string to
' pick the tracker, copies the fields back and then calls FirstLoad. The round trip works only
' while each tracker's m_ParameterType equals one of the Case labels, and both directions skip a
' limit that does not exist or whose TimeOnAndCountEnable is False. GetTimeOnAndCountInfo looks
' only at which tracker objects exist and merges their text and counts into one three-slot result.
Partial Class ClassTag

    'Individiual parameters
    'basic mandatory parameter
    'Limit parameters
    'TimeOnAndCount

    'TimeOnAndCount
    Friend Sub SetTimeOnAndCountForStoring(localTimeOnAndCountForStoring As ClassTimeOnAndCountForStoring)
        'This routine is used to set the TimeOnAndCount for the parameter.
        'We know what parameter to set by looking at the ParameterType.
        'This ParameterType is a string that we use to identify the object.
        Try
            ' A Nothing snapshot is ignored without a log entry, so a caller can pass each element
            ' of a returned array without testing it first.
            If localTimeOnAndCountForStoring Is Nothing Then Exit Sub
            ' Failures during selection and copying are logged here as "Exception", apart from the
            ' outer "Main Exception", and in both cases they are logged rather than passed to the
            ' caller.
            Try
                ' Stays Nothing unless a Case finds its parameter both present and enabled; the
                ' test after the Select relies on this to skip the copy.
                Dim localTimeOnAndCountParameter As ClassTimeOnAndCountParameter = Nothing
                ' The string must equal the m_ParameterType that GetTimeOnAndCountForStoring wrote
                ' for the same tracker, or Case Else drops the snapshot with no log entry.
                ' Example: a snapshot labelled "HighAlarmLimit" reaches AlarmHighTimeOnAndCount
                ' only if HighAlarmLimit is set and its TimeOnAndCountEnable is True.
                Select Case localTimeOnAndCountForStoring.ParameterType
                    Case "Value"
                        ' Value is read directly, as in GetTimeOnAndCountForStoring, whereas each
                        ' alarm limit below is first tested for Nothing.
                        If Value.TimeOnAndCountEnable = True Then localTimeOnAndCountParameter = ValueTimeOnAndCount
                    Case "HighHighAlarmLimit"
                        ' A limit that no longer exists on this tag ends the routine at once, so
                        ' stored data for that alarm is discarded rather than applied.
                        If HighHighAlarmLimit Is Nothing Then Exit Sub
                        If HighHighAlarmLimit.TimeOnAndCountEnable = True Then localTimeOnAndCountParameter = AlarmHighHighTimeOnAndCount
                    Case "HighAlarmLimit"
                        If HighAlarmLimit Is Nothing Then Exit Sub
                        If HighAlarmLimit.TimeOnAndCountEnable = True Then localTimeOnAndCountParameter = AlarmHighTimeOnAndCount
                    Case "LowAlarmLimit"
                        If LowAlarmLimit Is Nothing Then Exit Sub
                        If LowAlarmLimit.TimeOnAndCountEnable = True Then localTimeOnAndCountParameter = AlarmLowTimeOnAndCount
                    Case "LowLowAlarmLimit"
                        If LowLowAlarmLimit Is Nothing Then Exit Sub
                        If LowLowAlarmLimit.TimeOnAndCountEnable = True Then localTimeOnAndCountParameter = AlarmLowLowTimeOnAndCount
                    Case "DigitalAlarmLimit"
                        If DigitalAlarmLimit Is Nothing Then Exit Sub
                        If DigitalAlarmLimit.TimeOnAndCountEnable = True Then localTimeOnAndCountParameter = AlarmDigitalTimeOnAndCount
                    Case "ROCAlarmLimit"
                        If ROCAlarmLimit Is Nothing Then Exit Sub
                        If ROCAlarmLimit.TimeOnAndCountEnable = True Then localTimeOnAndCountParameter = AlarmROCTimeOnAndCount
                    Case Else
                        Exit Sub
                End Select
                ' Reached with Nothing when the parameter's TimeOnAndCountEnable is False or when
                ' the matching tracker field is Nothing; in both cases nothing is copied and
                ' FirstLoad does not run.
                If localTimeOnAndCountParameter Is Nothing Then Exit Sub
                ' Every restored field is written directly to the tracker's m_ members, and
                ' FirstLoad runs only after the last of them. Moving FirstLoad earlier would let
                ' it act on a mix of old and restored values.
                With localTimeOnAndCountParameter
                    'basic
                    .m_CountCurrentDay = localTimeOnAndCountForStoring.CountCurrentDay
                    ' The counts are taken exactly as stored; nothing here checks them against
                    ' each other or against the time fields.
                    .m_CountPeriod1 = localTimeOnAndCountForStoring.CountPeriod1
                    .m_CountPeriod2 = localTimeOnAndCountForStoring.CountPeriod2
                    .m_CountTotal = localTimeOnAndCountForStoring.CountTotal
                    .m_PreviousValue = localTimeOnAndCountForStoring.PreviousValue
                    .m_TimeStarted = localTimeOnAndCountForStoring.TimeStarted
                    .m_CurrentDayTimeStarted = localTimeOnAndCountForStoring.CurrentDayTimeStarted
                    .m_LastCurrentDayResetDay = localTimeOnAndCountForStoring.LastCurrentDayResetDay
                    'CurrentDay
                    .m_CurrentDayTimeOnArray = New List(Of Object)(localTimeOnAndCountForStoring.CurrentDayTimeOnArray)
                    ' Each time-on list, this one and the two Period lists below, is rebuilt with
                    ' New List(Of Object)(...). That copies the snapshot's items into a list the
                    ' tracker owns, so later adds or removes on either side do not reach the
                    ' other, while the items themselves stay shared. If a snapshot list is
                    ' Nothing, that constructor throws ArgumentNullException and the inner Catch
                    ' logs it. The fields assigned before it keep their restored values, and
                    ' FirstLoad is skipped.
                    .m_CurrentDayTimeOnTotal = localTimeOnAndCountForStoring.CurrentDayTimeOnTotal
                    'Period1
                    .m_Period1TimeOnArray = New List(Of Object)(localTimeOnAndCountForStoring.Period1TimeOnArray)
                    .m_Period1TimeOnTotal = localTimeOnAndCountForStoring.Period1TimeOnTotal
                    ' Period1 is restored as list, total and both first-in-queue times together.
                    ' Restoring only some of them would leave the tracker holding parts from
                    ' different moments.
                    .m_Period1TimeOnFirstStartTimeInQueue = localTimeOnAndCountForStoring.Period1TimeOnFirstStartTimeInQueue
                    .m_Period1TimeOnFirstEndTimeInQueue = localTimeOnAndCountForStoring.Period1TimeOnFirstEndTimeInQueue
                    'Period2
                    .m_Period2TimeOnArray = New List(Of Object)(localTimeOnAndCountForStoring.Period2TimeOnArray)
                    .m_Period2TimeOnTotal = localTimeOnAndCountForStoring.Period2TimeOnTotal
                    ' Period2 mirrors Period1 field for field. A field added to either period must
                    ' also be added here, in every block of GetTimeOnAndCountForStoring and in
                    ' ClassTimeOnAndCountForStoring, or it will not survive a save and restore.
                    .m_Period2TimeOnFirstStartTimeInQueue = localTimeOnAndCountForStoring.Period2TimeOnFirstStartTimeInQueue
                    .m_Period2TimeOnFirstEndTimeInQueue = localTimeOnAndCountForStoring.Period2TimeOnFirstEndTimeInQueue
                    'Total
                    .m_TotalTimeOnTotal = localTimeOnAndCountForStoring.TotalTimeOnTotal
                    '
                    .FirstLoad()
                    '
                End With
            Catch ex As Exception
                ' The message is written only when m_LogErrors is True; otherwise the failure
                ' passes unnoticed and the tracker may be left partly restored.
                If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassTag: SetTimeOnAndCountForStoring: Exception: " & ex.Message)
            End Try
        Catch ex As Exception
            ' Logged under its own "Main Exception" label so it can be told apart from failures
            ' inside the inner Try.
            If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassTag: SetTimeOnAndCountForStoring: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one snapshot per enabled parameter in two passes. The first counts them to size the
    ''' array exactly, and the second fills it in the fixed order Value, HighHigh, High, Low,
    ''' LowLow, Digital, ROC. Returns Nothing, not an empty array, both when none is enabled and on
    ''' any exception, so callers must test for Nothing before looping.
    ''' </summary>
    Friend Function GetTimeOnAndCountForStoring() As ClassTimeOnAndCountForStoring()
        'This routine is used to get the TimeOnAndCounrt for all parameters.
        'We return an array of ClassTimeOnAndCountForStoring, each element contains the TimeOnAndCount for a parameter.
        'We know what parameter the data is from by looking at the ParameterType.
        'This ParameterType is a string that we use to identify the object.
        Try
            'Check number of TimeOnAndCount
            Dim localCount As Integer = 0
            'Basic Values
            If Value.TimeOnAndCountEnable = True Then localCount += 1
            ' An alarm limit counts only if it exists and is enabled. These conditions must match
            ' the filling pass exactly, because the array is sized from this count: an extra entry
            ' in the second pass would index past the end and make the whole method return
            ' Nothing.
            If HighHighAlarmLimit IsNot Nothing Then
                If HighHighAlarmLimit.TimeOnAndCountEnable = True Then localCount += 1
            End If
            If HighAlarmLimit IsNot Nothing Then
                If HighAlarmLimit.TimeOnAndCountEnable = True Then localCount += 1
            End If
            If LowAlarmLimit IsNot Nothing Then
                If LowAlarmLimit.TimeOnAndCountEnable = True Then localCount += 1
            End If
            If LowLowAlarmLimit IsNot Nothing Then
                If LowLowAlarmLimit.TimeOnAndCountEnable = True Then localCount += 1
            End If
            If DigitalAlarmLimit IsNot Nothing Then
                If DigitalAlarmLimit.TimeOnAndCountEnable = True Then localCount += 1
            End If
            If ROCAlarmLimit IsNot Nothing Then
                If ROCAlarmLimit.TimeOnAndCountEnable = True Then localCount += 1
            End If

            'Check array
            If localCount < 1 Then Return Nothing
            'Declare return array
            Dim localClassArray(localCount - 1) As ClassTimeOnAndCountForStoring
            ' Reset so the same variable now serves as the next free index. Example: with Value
            ' and LowAlarmLimit enabled, the first pass gives 2 and the array has indices 0 and 1.
            ' Value goes to 0 and the Low snapshot to 1, which leaves localCount at 2 again at the
            ' end.
            localCount = 0
            'Add each TimeOnAndCount
            Dim localClassTimeOnAndCountForStoring As ClassTimeOnAndCountForStoring
            'Basic
            If Value.TimeOnAndCountEnable = True Then
                ' A new snapshot object is created for each parameter, so no two array elements
                ' share an instance.
                localClassTimeOnAndCountForStoring = New ClassTimeOnAndCountForStoring
                ' The With reads ValueTimeOnAndCount whenever Value is enabled. If that tracker is
                ' Nothing, the member access throws and the Catch below returns Nothing for every
                ' parameter, not just this one.
                With ValueTimeOnAndCount
                    localClassTimeOnAndCountForStoring.FullTagPath = .FullTagPath
                    ' ParameterType comes from the tracker rather than a literal here.
                    ' SetTimeOnAndCountForStoring later matches this string against its Case
                    ' labels to choose the tracker to restore into.
                    localClassTimeOnAndCountForStoring.ParameterType = .m_ParameterType
                    localClassTimeOnAndCountForStoring.CountCurrentDay = .m_CountCurrentDay
                    localClassTimeOnAndCountForStoring.CountPeriod1 = .m_CountPeriod1
                    localClassTimeOnAndCountForStoring.CountPeriod2 = .m_CountPeriod2
                    localClassTimeOnAndCountForStoring.CountTotal = .m_CountTotal
                    localClassTimeOnAndCountForStoring.PreviousValue = .m_PreviousValue
                    localClassTimeOnAndCountForStoring.TimeStarted = .m_TimeStarted
                    localClassTimeOnAndCountForStoring.CurrentDayTimeStarted = .m_CurrentDayTimeStarted
                    localClassTimeOnAndCountForStoring.LastCurrentDayResetDay = .m_LastCurrentDayResetDay
                    'CurrentDay
                    localClassTimeOnAndCountForStoring.CurrentDayTimeOnArray = New List(Of Object)(.m_CurrentDayTimeOnArray)
                    ' Each time-on list in the snapshot is a new list holding the tracker's
                    ' current items, so the snapshot does not follow later changes to the live
                    ' list. The items themselves are not cloned, and a Nothing tracker list makes
                    ' the constructor throw, so the method returns Nothing.
                    localClassTimeOnAndCountForStoring.CurrentDayTimeOnTotal = .m_CurrentDayTimeOnTotal
                    'Period1
                    localClassTimeOnAndCountForStoring.Period1TimeOnArray = New List(Of Object)(.m_Period1TimeOnArray)
                    localClassTimeOnAndCountForStoring.Period1TimeOnTotal = .m_Period1TimeOnTotal
                    localClassTimeOnAndCountForStoring.Period1TimeOnFirstStartTimeInQueue = .m_Period1TimeOnFirstStartTimeInQueue
                    localClassTimeOnAndCountForStoring.Period1TimeOnFirstEndTimeInQueue = .m_Period1TimeOnFirstEndTimeInQueue
                    'Period2
                    localClassTimeOnAndCountForStoring.Period2TimeOnArray = New List(Of Object)(.m_Period2TimeOnArray)
                    localClassTimeOnAndCountForStoring.Period2TimeOnTotal = .m_Period2TimeOnTotal
                    localClassTimeOnAndCountForStoring.Period2TimeOnFirstStartTimeInQueue = .m_Period2TimeOnFirstStartTimeInQueue
                    localClassTimeOnAndCountForStoring.Period2TimeOnFirstEndTimeInQueue = .m_Period2TimeOnFirstEndTimeInQueue
                    'Total
                    localClassTimeOnAndCountForStoring.TotalTimeOnTotal = .m_TotalTimeOnTotal
                    'add
                    localClassArray(localCount) = localClassTimeOnAndCountForStoring
                    ' Advancing after each store keeps the entries packed from index 0, in the
                    ' order of the blocks.
                    localCount += 1
                End With
            End If
            ' The six alarm blocks repeat the Value block and differ only in the limit tested and
            ' the tracker read. A change to the copied fields has to be made in all seven blocks,
            ' and in the matching assignments of SetTimeOnAndCountForStoring.
            If HighHighAlarmLimit IsNot Nothing Then
                If HighHighAlarmLimit.TimeOnAndCountEnable = True Then
                    localClassTimeOnAndCountForStoring = New ClassTimeOnAndCountForStoring
                    ' HighHigh data comes from AlarmHighHighTimeOnAndCount, the same tracker the
                    ' "HighAlarmLimit"-style Case for HighHighAlarmLimit restores into.
                    With AlarmHighHighTimeOnAndCount
                        localClassTimeOnAndCountForStoring.FullTagPath = .FullTagPath
                        localClassTimeOnAndCountForStoring.ParameterType = .m_ParameterType
                        localClassTimeOnAndCountForStoring.CountCurrentDay = .m_CountCurrentDay
                        localClassTimeOnAndCountForStoring.CountPeriod1 = .m_CountPeriod1
                        localClassTimeOnAndCountForStoring.CountPeriod2 = .m_CountPeriod2
                        localClassTimeOnAndCountForStoring.CountTotal = .m_CountTotal
                        localClassTimeOnAndCountForStoring.PreviousValue = .m_PreviousValue
                        localClassTimeOnAndCountForStoring.TimeStarted = .m_TimeStarted
                        localClassTimeOnAndCountForStoring.CurrentDayTimeStarted = .m_CurrentDayTimeStarted
                        localClassTimeOnAndCountForStoring.LastCurrentDayResetDay = .m_LastCurrentDayResetDay
                        'CurrentDay
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnArray = New List(Of Object)(.m_CurrentDayTimeOnArray)
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnTotal = .m_CurrentDayTimeOnTotal
                        'Period1
                        localClassTimeOnAndCountForStoring.Period1TimeOnArray = New List(Of Object)(.m_Period1TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period1TimeOnTotal = .m_Period1TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstStartTimeInQueue = .m_Period1TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstEndTimeInQueue = .m_Period1TimeOnFirstEndTimeInQueue
                        'Period2
                        localClassTimeOnAndCountForStoring.Period2TimeOnArray = New List(Of Object)(.m_Period2TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period2TimeOnTotal = .m_Period2TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstStartTimeInQueue = .m_Period2TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstEndTimeInQueue = .m_Period2TimeOnFirstEndTimeInQueue
                        'Total
                        localClassTimeOnAndCountForStoring.TotalTimeOnTotal = .m_TotalTimeOnTotal
                        'add
                        localClassArray(localCount) = localClassTimeOnAndCountForStoring
                        localCount += 1
                    End With
                End If
            End If
            If HighAlarmLimit IsNot Nothing Then
                If HighAlarmLimit.TimeOnAndCountEnable = True Then
                    localClassTimeOnAndCountForStoring = New ClassTimeOnAndCountForStoring
                    With AlarmHighTimeOnAndCount
                        localClassTimeOnAndCountForStoring.FullTagPath = .FullTagPath
                        localClassTimeOnAndCountForStoring.ParameterType = .m_ParameterType
                        localClassTimeOnAndCountForStoring.CountCurrentDay = .m_CountCurrentDay
                        localClassTimeOnAndCountForStoring.CountPeriod1 = .m_CountPeriod1
                        localClassTimeOnAndCountForStoring.CountPeriod2 = .m_CountPeriod2
                        localClassTimeOnAndCountForStoring.CountTotal = .m_CountTotal
                        localClassTimeOnAndCountForStoring.PreviousValue = .m_PreviousValue
                        localClassTimeOnAndCountForStoring.TimeStarted = .m_TimeStarted
                        localClassTimeOnAndCountForStoring.CurrentDayTimeStarted = .m_CurrentDayTimeStarted
                        localClassTimeOnAndCountForStoring.LastCurrentDayResetDay = .m_LastCurrentDayResetDay
                        'CurrentDay
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnArray = New List(Of Object)(.m_CurrentDayTimeOnArray)
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnTotal = .m_CurrentDayTimeOnTotal
                        'Period1
                        localClassTimeOnAndCountForStoring.Period1TimeOnArray = New List(Of Object)(.m_Period1TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period1TimeOnTotal = .m_Period1TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstStartTimeInQueue = .m_Period1TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstEndTimeInQueue = .m_Period1TimeOnFirstEndTimeInQueue
                        'Period2
                        localClassTimeOnAndCountForStoring.Period2TimeOnArray = New List(Of Object)(.m_Period2TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period2TimeOnTotal = .m_Period2TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstStartTimeInQueue = .m_Period2TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstEndTimeInQueue = .m_Period2TimeOnFirstEndTimeInQueue
                        'Total
                        localClassTimeOnAndCountForStoring.TotalTimeOnTotal = .m_TotalTimeOnTotal
                        'add
                        localClassArray(localCount) = localClassTimeOnAndCountForStoring
                        localCount += 1
                    End With
                End If
            End If
            If LowAlarmLimit IsNot Nothing Then
                If LowAlarmLimit.TimeOnAndCountEnable = True Then
                    localClassTimeOnAndCountForStoring = New ClassTimeOnAndCountForStoring
                    With AlarmLowTimeOnAndCount
                        localClassTimeOnAndCountForStoring.FullTagPath = .FullTagPath
                        localClassTimeOnAndCountForStoring.ParameterType = .m_ParameterType
                        localClassTimeOnAndCountForStoring.CountCurrentDay = .m_CountCurrentDay
                        localClassTimeOnAndCountForStoring.CountPeriod1 = .m_CountPeriod1
                        localClassTimeOnAndCountForStoring.CountPeriod2 = .m_CountPeriod2
                        localClassTimeOnAndCountForStoring.CountTotal = .m_CountTotal
                        localClassTimeOnAndCountForStoring.PreviousValue = .m_PreviousValue
                        localClassTimeOnAndCountForStoring.TimeStarted = .m_TimeStarted
                        localClassTimeOnAndCountForStoring.CurrentDayTimeStarted = .m_CurrentDayTimeStarted
                        localClassTimeOnAndCountForStoring.LastCurrentDayResetDay = .m_LastCurrentDayResetDay
                        'CurrentDay
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnArray = New List(Of Object)(.m_CurrentDayTimeOnArray)
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnTotal = .m_CurrentDayTimeOnTotal
                        'Period1
                        localClassTimeOnAndCountForStoring.Period1TimeOnArray = New List(Of Object)(.m_Period1TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period1TimeOnTotal = .m_Period1TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstStartTimeInQueue = .m_Period1TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstEndTimeInQueue = .m_Period1TimeOnFirstEndTimeInQueue
                        'Period2
                        localClassTimeOnAndCountForStoring.Period2TimeOnArray = New List(Of Object)(.m_Period2TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period2TimeOnTotal = .m_Period2TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstStartTimeInQueue = .m_Period2TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstEndTimeInQueue = .m_Period2TimeOnFirstEndTimeInQueue
                        'Total
                        localClassTimeOnAndCountForStoring.TotalTimeOnTotal = .m_TotalTimeOnTotal
                        'add
                        localClassArray(localCount) = localClassTimeOnAndCountForStoring
                        localCount += 1
                    End With
                End If
            End If
            If LowLowAlarmLimit IsNot Nothing Then
                If LowLowAlarmLimit.TimeOnAndCountEnable = True Then
                    localClassTimeOnAndCountForStoring = New ClassTimeOnAndCountForStoring
                    With AlarmLowLowTimeOnAndCount
                        localClassTimeOnAndCountForStoring.FullTagPath = .FullTagPath
                        localClassTimeOnAndCountForStoring.ParameterType = .m_ParameterType
                        localClassTimeOnAndCountForStoring.CountCurrentDay = .m_CountCurrentDay
                        localClassTimeOnAndCountForStoring.CountPeriod1 = .m_CountPeriod1
                        localClassTimeOnAndCountForStoring.CountPeriod2 = .m_CountPeriod2
                        localClassTimeOnAndCountForStoring.CountTotal = .m_CountTotal
                        localClassTimeOnAndCountForStoring.PreviousValue = .m_PreviousValue
                        localClassTimeOnAndCountForStoring.TimeStarted = .m_TimeStarted
                        localClassTimeOnAndCountForStoring.CurrentDayTimeStarted = .m_CurrentDayTimeStarted
                        localClassTimeOnAndCountForStoring.LastCurrentDayResetDay = .m_LastCurrentDayResetDay
                        'CurrentDay
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnArray = New List(Of Object)(.m_CurrentDayTimeOnArray)
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnTotal = .m_CurrentDayTimeOnTotal
                        'Period1
                        localClassTimeOnAndCountForStoring.Period1TimeOnArray = New List(Of Object)(.m_Period1TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period1TimeOnTotal = .m_Period1TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstStartTimeInQueue = .m_Period1TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstEndTimeInQueue = .m_Period1TimeOnFirstEndTimeInQueue
                        'Period2
                        localClassTimeOnAndCountForStoring.Period2TimeOnArray = New List(Of Object)(.m_Period2TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period2TimeOnTotal = .m_Period2TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstStartTimeInQueue = .m_Period2TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstEndTimeInQueue = .m_Period2TimeOnFirstEndTimeInQueue
                        'Total
                        localClassTimeOnAndCountForStoring.TotalTimeOnTotal = .m_TotalTimeOnTotal
                        'add
                        localClassArray(localCount) = localClassTimeOnAndCountForStoring
                        localCount += 1
                    End With
                End If
            End If
            If DigitalAlarmLimit IsNot Nothing Then
                If DigitalAlarmLimit.TimeOnAndCountEnable = True Then
                    localClassTimeOnAndCountForStoring = New ClassTimeOnAndCountForStoring
                    With AlarmDigitalTimeOnAndCount
                        localClassTimeOnAndCountForStoring.FullTagPath = .FullTagPath
                        localClassTimeOnAndCountForStoring.ParameterType = .m_ParameterType
                        localClassTimeOnAndCountForStoring.CountCurrentDay = .m_CountCurrentDay
                        localClassTimeOnAndCountForStoring.CountPeriod1 = .m_CountPeriod1
                        localClassTimeOnAndCountForStoring.CountPeriod2 = .m_CountPeriod2
                        localClassTimeOnAndCountForStoring.CountTotal = .m_CountTotal
                        localClassTimeOnAndCountForStoring.PreviousValue = .m_PreviousValue
                        localClassTimeOnAndCountForStoring.TimeStarted = .m_TimeStarted
                        localClassTimeOnAndCountForStoring.CurrentDayTimeStarted = .m_CurrentDayTimeStarted
                        localClassTimeOnAndCountForStoring.LastCurrentDayResetDay = .m_LastCurrentDayResetDay
                        'CurrentDay
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnArray = New List(Of Object)(.m_CurrentDayTimeOnArray)
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnTotal = .m_CurrentDayTimeOnTotal
                        'Period1
                        localClassTimeOnAndCountForStoring.Period1TimeOnArray = New List(Of Object)(.m_Period1TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period1TimeOnTotal = .m_Period1TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstStartTimeInQueue = .m_Period1TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstEndTimeInQueue = .m_Period1TimeOnFirstEndTimeInQueue
                        'Period2
                        localClassTimeOnAndCountForStoring.Period2TimeOnArray = New List(Of Object)(.m_Period2TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period2TimeOnTotal = .m_Period2TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstStartTimeInQueue = .m_Period2TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstEndTimeInQueue = .m_Period2TimeOnFirstEndTimeInQueue
                        'Total
                        localClassTimeOnAndCountForStoring.TotalTimeOnTotal = .m_TotalTimeOnTotal
                        'add
                        localClassArray(localCount) = localClassTimeOnAndCountForStoring
                        localCount += 1
                    End With
                End If
            End If
            ' Last block in the fill order. When both passes agreed, localCount equals the array
            ' length once it finishes.
            If ROCAlarmLimit IsNot Nothing Then
                If ROCAlarmLimit.TimeOnAndCountEnable = True Then
                    localClassTimeOnAndCountForStoring = New ClassTimeOnAndCountForStoring
                    With AlarmROCTimeOnAndCount
                        localClassTimeOnAndCountForStoring.FullTagPath = .FullTagPath
                        localClassTimeOnAndCountForStoring.ParameterType = .m_ParameterType
                        localClassTimeOnAndCountForStoring.CountCurrentDay = .m_CountCurrentDay
                        localClassTimeOnAndCountForStoring.CountPeriod1 = .m_CountPeriod1
                        localClassTimeOnAndCountForStoring.CountPeriod2 = .m_CountPeriod2
                        localClassTimeOnAndCountForStoring.CountTotal = .m_CountTotal
                        localClassTimeOnAndCountForStoring.PreviousValue = .m_PreviousValue
                        localClassTimeOnAndCountForStoring.TimeStarted = .m_TimeStarted
                        localClassTimeOnAndCountForStoring.CurrentDayTimeStarted = .m_CurrentDayTimeStarted
                        localClassTimeOnAndCountForStoring.LastCurrentDayResetDay = .m_LastCurrentDayResetDay
                        'CurrentDay
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnArray = New List(Of Object)(.m_CurrentDayTimeOnArray)
                        localClassTimeOnAndCountForStoring.CurrentDayTimeOnTotal = .m_CurrentDayTimeOnTotal
                        'Period1
                        localClassTimeOnAndCountForStoring.Period1TimeOnArray = New List(Of Object)(.m_Period1TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period1TimeOnTotal = .m_Period1TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstStartTimeInQueue = .m_Period1TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period1TimeOnFirstEndTimeInQueue = .m_Period1TimeOnFirstEndTimeInQueue
                        'Period2
                        localClassTimeOnAndCountForStoring.Period2TimeOnArray = New List(Of Object)(.m_Period2TimeOnArray)
                        localClassTimeOnAndCountForStoring.Period2TimeOnTotal = .m_Period2TimeOnTotal
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstStartTimeInQueue = .m_Period2TimeOnFirstStartTimeInQueue
                        localClassTimeOnAndCountForStoring.Period2TimeOnFirstEndTimeInQueue = .m_Period2TimeOnFirstEndTimeInQueue
                        'Total
                        localClassTimeOnAndCountForStoring.TotalTimeOnTotal = .m_TotalTimeOnTotal
                        'add
                        localClassArray(localCount) = localClassTimeOnAndCountForStoring
                        localCount += 1
                    End With
                End If
            End If
            'Return 
            Return localClassArray
            '
        Catch ex As Exception
            ' Any failure, including an index past the end or a Nothing tracker or list, discards
            ' every snapshot built so far. The caller then gets the same Nothing as when no
            ' parameter is enabled.
            If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassTag: GetTimeOnAndCountForStoring: Main Exception: " & ex.Message)
            ' Callers cannot tell a failure from the case where no parameter is enabled, except
            ' through the error log.
            Return Nothing
        End Try
        '
    End Function

    ''' <summary>
    ''' Returns a three-slot Object array: slot 0 a Boolean saying whether any tracker exists, slot
    ''' 1 the joined String and slot 2 the Integer total. Unlike the storing routines it tests the
    ''' tracker objects rather than TimeOnAndCountEnable, and it has no Try, so an exception from a
    ''' tracker's method reaches the caller.
    ''' </summary>
    Friend Function GetTimeOnAndCountInfo() As Object()
        ' Declared with upper bound 2, so the array has three slots; callers read them by index
        ' and cast each one themselves.
        Dim localObjectArray(2) As Object
        ' True only when all seven trackers are Nothing. The non-short-circuit And evaluates every
        ' test, which cannot fail here since each is only a Nothing comparison.
        If ValueTimeOnAndCount Is Nothing And AlarmHighHighTimeOnAndCount Is Nothing And AlarmHighTimeOnAndCount Is Nothing And AlarmLowTimeOnAndCount Is Nothing And AlarmLowLowTimeOnAndCount Is Nothing And AlarmDigitalTimeOnAndCount Is Nothing And AlarmROCTimeOnAndCount Is Nothing Then
            'Not enabled
            localObjectArray(0) = False
            ' In this case slots 1 and 2 are left Nothing, so a caller must check slot 0 before
            ' reading them.
            Return localObjectArray
        End If
        'TimeOn String
        Dim localTimeOnString As String = ""
        ' Example: if only ValueTimeOnAndCount and AlarmLowTimeOnAndCount exist and report counts
        ' 3 and 2, the total is 5. The string is then Value's text directly followed by Low's
        ' text.
        Dim localTotalCount As Integer = 0
        '
        If ValueTimeOnAndCount IsNot Nothing Then
            ' Text is appended with no separator added here, so any spacing or line breaks must
            ' come from GetNumberOfTimesString. The order follows the blocks: Value, then
            ' HighHigh, High, Low, LowLow, Digital and ROC.
            localTimeOnString &= ValueTimeOnAndCount.GetNumberOfTimesString
            ' A tracker that exists contributes its count even if it is zero, and a disabled
            ' parameter's tracker is still included when the object exists.
            localTotalCount += ValueTimeOnAndCount.GetNumberOfTimesCount
        End If
        If AlarmHighHighTimeOnAndCount IsNot Nothing Then
            localTimeOnString &= AlarmHighHighTimeOnAndCount.GetNumberOfTimesString
            localTotalCount += AlarmHighHighTimeOnAndCount.GetNumberOfTimesCount
        End If
        If AlarmHighTimeOnAndCount IsNot Nothing Then
            localTimeOnString &= AlarmHighTimeOnAndCount.GetNumberOfTimesString
            localTotalCount += AlarmHighTimeOnAndCount.GetNumberOfTimesCount
        End If
        If AlarmLowTimeOnAndCount IsNot Nothing Then
            localTimeOnString &= AlarmLowTimeOnAndCount.GetNumberOfTimesString
            localTotalCount += AlarmLowTimeOnAndCount.GetNumberOfTimesCount
        End If
        If AlarmLowLowTimeOnAndCount IsNot Nothing Then
            localTimeOnString &= AlarmLowLowTimeOnAndCount.GetNumberOfTimesString
            localTotalCount += AlarmLowLowTimeOnAndCount.GetNumberOfTimesCount
        End If
        If AlarmDigitalTimeOnAndCount IsNot Nothing Then
            localTimeOnString &= AlarmDigitalTimeOnAndCount.GetNumberOfTimesString
            localTotalCount += AlarmDigitalTimeOnAndCount.GetNumberOfTimesCount
        End If
        If AlarmROCTimeOnAndCount IsNot Nothing Then
            localTimeOnString &= AlarmROCTimeOnAndCount.GetNumberOfTimesString
            localTotalCount += AlarmROCTimeOnAndCount.GetNumberOfTimesCount
        End If
        'Return string, enabled, Total time on
        localObjectArray(0) = True
        ' Set to True whenever at least one tracker exists, even if every tracker reports a count
        ' of zero.
        localObjectArray(1) = localTimeOnString
        ' The Integer total is stored boxed in the Object slot, so the caller has to convert it
        ' back before using it as a number.
        localObjectArray(2) = localTotalCount
        Return localObjectArray
    End Function

End Class
