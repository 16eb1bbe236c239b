' Runs one polling pass of a recipe's execution state machine, and is called once per recipe on
' each ClassRecipes.ProcessValues pass. While the recipe and the runtime are both active, it pulls
' in new raw data and decides whether a timed or continuous run is due, then calls StartExecute.
' The flags m_Executing and m_WaitingForCompletion carry state between passes. The first makes the
' pass wait for the recipe database connection and then call ReadValues; the second makes it watch
' for the timeout. On timeout it clears the waiting flags, raises alarms and system errors, and
' works out why by checking unreported tags, OEM target arrays and database field values.
Imports System.Text
Imports MongoDB.Bson
Imports MongoDB.Bson.IO
Imports MongoDB.Bson.Serialization
Imports Newtonsoft

Partial Public Class ClassRecipe
    Implements System.Runtime.Serialization.ISerializable 'Required to serialize


    ''' <summary>
    ''' Takes no arguments and returns nothing; all inputs and outputs are the recipe's m_ fields.
    ''' Failures are reported through LogSystemError or LogSystemErrorWithStack with codes 20 to 49,
    ''' through LogCustom when m_LogRecipes is set, and through alarms queued on
    ''' AlarmsToProcessQueue. For codes 20, 21 and 49 the matching m_SystemErrorNN flag lets a later
    ''' pass log one clearing entry once the condition has ended.
    ''' </summary>
    Friend Sub ProcessValuesMaster()
        ' Set only by the timeout scan when a tag in m_colTags has not matched; as a non-Static
        ' local it starts False on every call.
        Dim ErrorsFound As Boolean
        Dim ColTagEnumerator As Dictionary(Of String, Object).Enumerator
        Dim TagItem As ClassSimpleTagWithFieldIndex
        ' Set by the first failed database-field comparison. It stops both the tag loop and the
        ' outer field loop; if it is still False at the end, the timeout is reported as one where
        ' all values were good.
        Dim ValueCompareError As Boolean
        Dim DBFieldItem As ClassDBField
        Dim dbtag As String

        Try
            ' Uses And, so both flags are evaluated. When either is False nothing new is started,
            ' but the m_Executing and m_WaitingForCompletion blocks further down still run, so a
            ' run already in flight is still tracked and can still time out after the recipe is
            ' stopped.
            If m_RecipeActive = True And m_OPCSystemsRuntimeActive = True Then
                'OK we can run.  Make sure we are processing any new incoming data
                CheckForNewRawData()

                ' A specific-time recipe runs at most once per calendar day. m_LastDayExecuted
                ' holds only the day of the month, so the test is whether today's day number
                ' differs from the one recorded at the last run, read in UTC or local time
                ' according to TimeStampIsUTC.
                If m_ExecutionType = ExecutionTypes.SpecificTimeOfDay Then
                    'First check to see if this is the day to run.
                    Dim RunToday As Boolean = False
                    If TimeStampIsUTC = True Then
                        If m_LastDayExecuted <> DateTime.UtcNow.Day Then
                            'We have not run today
                            RunToday = True
                        End If
                    Else
                        If m_LastDayExecuted <> DateTime.Now.Day Then
                            'We have not run today
                            RunToday = True
                        End If
                    End If
                    If RunToday Then
                        Dim Timevalue As TimeSpan
                        If TimeStampIsUTC = True Then
                            Timevalue = DateTime.UtcNow.TimeOfDay
                        Else
                            Timevalue = DateTime.Now.TimeOfDay
                        End If
                        ' CompareTo gives 1 and -1 here, so the run fires only strictly inside the
                        ' minute after m_TimeOfDayToExecute. Example: a target of 08:00:00 fires
                        ' at 08:00:00.5 or 08:00:59, but not at exactly 08:00:00 or at 08:01:00;
                        ' if no pass happens inside that minute, the day is skipped.
                        If (Timevalue.CompareTo(m_TimeOfDayToExecute) = 1 And Timevalue.CompareTo(m_TimeOfDayToExecute.Add(TimeSpan.FromMinutes(1))) = -1) Then
                            ' The day is recorded before StartExecute, so later passes within the
                            ' same minute see RunToday as False and do not start the recipe a
                            ' second time.
                            If TimeStampIsUTC = True Then
                                m_LastDayExecuted = DateTime.UtcNow.Day
                            Else
                                m_LastDayExecuted = DateTime.Now.Day
                            End If
                            StartExecute()
                        End If
                    End If
                End If

                'Take care of the special case where a recipe was setup to run continuously, but something it was waiting for never occurred, so it ended up way in the past
                If m_FirstExecuteTime > DateTime.UtcNow Then
                    ' Clamping to one execution period ago makes the continuous check below due on
                    ' this pass or the next. Example: m_ExecutionRate 10 sets it to now minus 10
                    ' s, and adding 10 000 ms back lands at about now. It is compared with UtcNow,
                    ' so the field is treated as UTC whatever TimeStampIsUTC holds.
                    m_FirstExecuteTime = DateTime.UtcNow.AddSeconds(-m_ExecutionRate)
                End If

                'If this is self initiated then we will want to check it here.
                If m_ExecutionType = ExecutionTypes.Continuous AndAlso
                     (m_FirstExecuteTime.AddMilliseconds(m_ExecutionRate * 1000) < DateTime.UtcNow) Then
                    'We have to check to make sure that this recipe is not waiting for completion.
                    'If it is waiting for completion, then skip it until it has completed.
                    If m_WaitingForCompletion = False Then
                        ' A continuous recipe is due once m_FirstExecuteTime plus m_ExecutionRate
                        ' seconds, converted to milliseconds, has passed. Example: rate 5 and a
                        ' first execute time of 12:00:00 UTC make it due on the first pass after
                        ' 12:00:05. This method does not start a new run while the previous one is
                        ' still awaited.
                        StartExecute()
                    End If
                End If
            Else

                'The Recipe has been stopped, just clear the Data Queue if there is any data
                SyncLock DataChangeRawValues
                    ' Raw values gathered while the recipe is inactive are discarded under the
                    ' queue's own lock, so a later restart does not begin with data collected
                    ' while stopped.
                    DataChangeRawValues.Clear()
                End SyncLock
            End If

            ' m_Executing marks a run that has been started but whose database connection has not
            ' yet been seen open. It is tested on every pass until the state is Open (start
            ' reading values), Pending (test again next pass) or anything else (fail the run).
            If m_Executing Then
                'We just finished a recipe, so now we wait for the database connection to be open
                If RecipeConn_ConnectionState = ConnectionStateTypes.Open Then
                    ' Cleared before ReadValues so the read is started only once; later passes
                    ' skip this whole block.
                    m_Executing = False
                    If m_LogRecipes Then
                        LogCustom("Recipe-" & m_Name, "ProcessValuesMaster: Database Connection Opened Successfully")
                    End If
                    'OK, we have opened the database connection sucessfully, and all the tags that we should need to read should be in place.  Lets read the values.  Some tags may already be read, so that is ok.

                    ReadValues()
                    'The Subroutine "ProcValuesMaster happens every few seconds"
                    'OK, so we started reading the tag values, lets get out and wait for all tags to report it.
                    'However lets just clear the System Error on DB Connection Open

                    If m_SystemError20 Then
                        ' The error is logged again with its error flag False, which records code
                        ' 20 as cleared; the m_SystemError20 test makes this happen only once
                        ' after each failure.
                        m_SystemError20 = False
                        LogSystemError(0, False, "Recipe", m_Name, "Process Values", 20, "Database Connection " & RecipeConn_ConnectionState.ToString, False, False, "")
                    End If
                ElseIf RecipeConn_ConnectionState = ConnectionStateTypes.Pending Then
                    'The connection is still pending.  Clear any error if it did happen, but exit and try again next time.

                    If m_SystemError20 Then
                        ' A pending connection is not a failure. m_Executing stays True, so the
                        ' next pass tests the connection state again.
                        m_SystemError20 = False
                        LogSystemError(0, False, "Recipe", m_Name, "Process Values", 20, "Database Connection " & RecipeConn_ConnectionState.ToString, False, False, "")
                    End If
                Else
                    If m_LogRecipes Then
                        LogCustom("Recipe-" & m_Name, "ProcessValuesMaster: Database Connection Failure, Not Opened.  RecipeConn_ConnectionState: " & RecipeConn_ConnectionState.ToString)
                    End If

                    ' Any state other than Open or Pending fails the run on this first look; there
                    ' is no retry for it within this run.
                    m_SystemError20 = True
                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 20, "Database Connection Failure, Not Opened. RecipeConn_ConnectionState: " & RecipeConn_ConnectionState.ToString, False, False, "", New StackFrame(0, True))

                    ' Clearing m_Executing and m_WaitingForCompletion ends this run completely, so
                    ' the timeout block below is skipped on this pass and a continuous recipe can
                    ' start again once its period has passed.
                    m_AllValuesWritten = False
                    m_Executing = False
                    m_WaitingForCompletion = False

                    ' The error tag is written only when m_UseTagValueForErrors is set and a tag
                    ' name is given. Names beginning with two backslashes are written at once
                    ' through RecipeClientTags.WriteValues with single-element arrays; other names
                    ' go through AddWriteValue.
                    If m_UseTagValueForErrors And m_TagForErrors <> "" Then
                        'Write the new value to the tag
                        If m_TagForErrors.StartsWith("\\") Then
                            Dim WriteTagname(0) As String
                            Dim WriteTagvalue(0) As Object
                            WriteTagname(0) = m_TagForErrors
                            WriteTagvalue(0) = 2
                            RecipeClientTags.WriteValues(WriteTagname, WriteTagvalue)
                        Else
                            AddWriteValue(m_TagForErrors, 2) 'Recipe Failure
                        End If
                    End If

                    m_StoppedOnFailure = True

                    'Set all waiting recipes to run the next time
                    RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)

                    'Tell the system to re-resolve the Recipe Continuous Tags because Recipes complete when they finish.  They should be "submitted until they succeed".
                    m_NeedsContinuousTagsSet = True

                End If
            End If

            ' m_WaitingForCompletion marks a run whose results are still awaited. The deadline is
            ' measured from m_FirstExecuteTime, so anything that moves that field, such as the
            ' clamp above, also moves the deadline.
            If m_WaitingForCompletion Then
                'OK we are still working on the Recipe.   Lets make sure we aren't past the execution time

                'Check for tagoutputs timeout
                'The recipe no longer give a bad value when a timeout occurs.
                Dim LocalTimeout As Integer = CType(m_Timeout, Integer)
                If LocalTimeout < m_CommandTimeout Then
                    LocalTimeout = m_CommandTimeout
                End If

                'UGGGG, FirstExecuteTime may have moved by a whole bunch.  BAD Design decision
                If DateTime.UtcNow > m_FirstExecuteTime.AddSeconds(LocalTimeout) Then
                    'OK we past the timeout period

                    LogAllValuesRead()

                    If m_LogRecipes Then
                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster: Recipe did not complete within Timeout period.")
                    End If

                    m_SystemError21 = True
                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 21, "Recipe did not complete within Timeout period.", False, False, "", New StackFrame(0, True))

                    ' All the waiting flags are cleared together, so the next pass neither
                    ' re-enters this timeout block nor keeps waiting on any of the value stages;
                    ' no path in this block calls StartExecute.
                    m_WaitingForCompletion = False
                    m_Executing = False
                    m_WaitingForValues = False
                    m_WaitingForSPValues = False
                    m_WaitingForFinalValues = False
                    m_CompareFinalValues = False

                    ' Every alarm raised in this method is named after the recipe with a fixed
                    ' suffix and stamped with the current time in UTC or local time according to
                    ' TimeStampIsUTC. Each alarm is enqueued while holding a SyncLock on
                    ' AlarmsToProcessQueue.
                    Dim Alarmtoprocess As ClassAlarmToProcess
                    If TimeStampIsUTC = True Then
                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_Timeout", "System", "System", 0, m_Name & " Recipe did not complete within Timeout", True, 0, DateTime.UtcNow, 0, False, False)
                    Else
                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_Timeout", "System", "System", 0, m_Name & " Recipe did not complete within Timeout", True, 0, DateTime.Now, 0, False, False)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                    End SyncLock

                    ' Same error-tag write as on the connection-failure path, but with the value 3
                    ' instead of 2.
                    If m_UseTagValueForErrors And m_TagForErrors <> "" Then
                        'Write the new value to the tag
                        If m_TagForErrors.StartsWith("\\") Then
                            Dim WriteTagname(0) As String
                            Dim WriteTagvalue(0) As Object
                            WriteTagname(0) = m_TagForErrors
                            WriteTagvalue(0) = 3
                            RecipeClientTags.WriteValues(WriteTagname, WriteTagvalue)
                        Else
                            AddWriteValue(m_TagForErrors, 3) 'Recipe Timeout
                        End If
                    End If

                    m_StoppedOnFailure = True

                    'Set all waiting recipes to run the next time
                    RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)

                    'Tell the system to re-resolve the Recipe Continuous Tags because Recipes complete when they finish.  They should be "submitted until they succeed".
                    m_NeedsContinuousTagsSet = True

                    'Check for a tag that wasn't reported as successful yet.
                    SyncLock m_colTags
                        ' Finds the tag that held the run up. The first entry whose ValueMatched
                        ' is False is reported as code 22 with an alarm, and the scan stops there,
                        ' so only one missing tag is named per timeout even when several are
                        ' outstanding. Entries that are Nothing are passed over.
                        If m_colTags.Count > 0 Then
                            ColTagEnumerator = m_colTags.GetEnumerator()

                            Do While ColTagEnumerator.MoveNext
                                Dim kvp As KeyValuePair(Of String, Object) = ColTagEnumerator.Current
                                TagItem = kvp.Value
                                If TagItem IsNot Nothing Then
                                    If TagItem.ValueMatched = False Then
                                        ErrorsFound = True
                                        If m_LogRecipes Then
                                            LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: The Tag " & TagItem.TagName & " did not report in.")
                                        End If

                                        m_SystemError22 = True
                                        LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 22, "Timeout: The Tag " & TagItem.TagName & " did not report in.", False, False, "", New StackFrame(0, True))

                                        If TimeStampIsUTC = True Then
                                            Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_TimeoutTag", "System", "System", 0, m_Name & " Recipe The Tag " & TagItem.TagName & " did not report in.", True, 0, DateTime.UtcNow, 0, False, False)
                                        Else
                                            Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_TimeoutTag", "System", "System", 0, m_Name & " Recipe The Tag " & TagItem.TagName & " did not report in.", True, 0, DateTime.Now, 0, False, False)
                                        End If
                                        SyncLock AlarmsToProcessQueue
                                            AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                                        End SyncLock
                                        Exit Do
                                    End If
                                End If
                            Loop
                        Else
                            ' An empty m_colTags is reported as code 23. ErrorsFound stays False
                            ' in that case, so the method still goes on to the value checks below.
                            If m_LogRecipes Then
                                LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: There were no tags to write.")
                            End If

                            m_SystemError23 = True
                            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 23, "Timeout: There were no tags to write.", False, False, "", New StackFrame(0, True))

                            If TimeStampIsUTC = True Then
                                Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_NoTagsToWrite", "System", "System", 0, m_Name & " There were no tags to write.", True, 0, DateTime.UtcNow, 0, False, False)
                            Else
                                Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_NoTagsToWrite", "System", "System", 0, m_Name & " There were no tags to write.", True, 0, DateTime.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                            End SyncLock
                        End If
                    End SyncLock

                    ' ErrorsFound means at least one tag never reported in, and then no values are
                    ' compared. Only when every tag has reported does the Else branch check
                    ' whether the values that arrived equal their targets.
                    If ErrorsFound = True Then
                        If m_LogRecipes Then
                            LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: One or more of the values did not report in.")
                        End If

                        m_SystemError24 = True
                        LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 24, "Timeout: One or more of the values did not report in.", False, False, "", New StackFrame(0, True))
                        If TimeStampIsUTC = True Then
                            Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotIn", "System", "System", 0, m_Name & " One or more of the values did not report in.", True, 0, DateTime.UtcNow, 0, False, False)
                        Else
                            Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotIn", "System", "System", 0, m_Name & " One or more of the values did not report in.", True, 0, DateTime.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                        End SyncLock
                    Else
                        'the values did report in.  Lets verify that they are the correct values
                        If m_RecipeType = RecipeTypes.OEM Then
                            ' For OEM recipes, m_OEMCode picks which fixed-size Single array tag
                            ' is compared, element by element, with the targets held in
                            ' m_VisionaryDataArrays. Each failed check logs and leaves the method
                            ' at once, which also skips the database-field comparison below and
                            ' the code-49 clear at the end.
                            If m_OEMCode = "VisionaryMasterControlParameters" Then


                                ' Created on demand so the index loops never touch Nothing. A new
                                ' ClassRecipeVisionary has every target element at 0, so its
                                ' comparisons pass only for tag values within m_FloatDeadband of
                                ' zero.
                                If m_VisionaryDataArrays Is Nothing Then
                                    m_VisionaryDataArrays = New ClassRecipeVisionary
                                End If

                                TagItem = Nothing
                                ' ContainsKey before Item avoids the KeyNotFoundException that the
                                ' Dictionary indexer throws for a missing key; a missing tag is
                                ' then reported the same way as a Nothing entry.
                                If m_colTags.ContainsKey("MasterControl.Array.Value") = True Then
                                    TagItem = m_colTags.Item("MasterControl.Array.Value")
                                End If
                                If TagItem Is Nothing Then
                                    If m_LogRecipes Then
                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: The MasterControl Array tag was not setup correctly from the OPTO OPC Server.")
                                    End If

                                    m_SystemError25 = True
                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 25, "Timeout: The MasterControl Array tag was not setup correctly from the OPTO OPC Server.", False, False, "", New StackFrame(0, True))

                                    Exit Sub
                                End If

                                Dim TempMasterControlArrayValues() As Single
                                ' CType to Single() gives Nothing for a Nothing value, which is
                                ' handled next. It throws when the tag holds anything other than a
                                ' Single array; that exception reaches only the outer handler and
                                ' is logged as code 49.
                                TempMasterControlArrayValues = CType(TagItem.TagValue, Single())

                                If TempMasterControlArrayValues Is Nothing Then
                                    If m_LogRecipes Then
                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempMasterControlArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
                                    End If

                                    m_SystemError26 = True
                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 26, "Timeout: TempMasterControlArrayValues Array tag was not setup correctly from the OPTO OPC Server.", False, False, "", New StackFrame(0, True))

                                    Exit Sub
                                Else
                                    ' Exactly 400 elements are required, matching
                                    ' m_VisionaryMasterControlParametersArray(399), so indexes 0
                                    ' to 399 are valid in both arrays.
                                    If TempMasterControlArrayValues.GetLength(0) <> 400 Then
                                        If m_LogRecipes Then
                                            LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempMasterControlArrayValues Array <> 400.")
                                        End If

                                        m_SystemError27 = True
                                        LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 27, "Timeout: TempMasterControlArrayValues Array <> 400.", False, False, "", New StackFrame(0, True))

                                        Exit Sub
                                    Else
                                        ' Quality is checked only after the length check has
                                        ' passed, so an array of the wrong length with bad quality
                                        ' is reported as a length error, code 27.
                                        If TagItem.TagQuality = False Then
                                            If m_LogRecipes Then
                                                LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempMasterControlArrayValues Quality is bad.")
                                            End If

                                            m_SystemError28 = True
                                            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 28, "Timeout: TempMasterControlArrayValues Quality is bad.", False, False, "", New StackFrame(0, True))

                                            Exit Sub
                                        Else
                                            Dim index As Integer
                                            For index = 0 To 399
                                                ' An element fails when it lies outside target ±
                                                ' m_FloatDeadband. Example: target 10.0 with
                                                ' deadband 0.5 accepts 10.4 and 9.6 but rejects
                                                ' 10.6; with deadband 0 only an exact match passes.
                                                ' Only the first failing index is reported.
                                                If TempMasterControlArrayValues(index) > m_VisionaryDataArrays.m_VisionaryMasterControlParametersArray(index) + m_FloatDeadband Or TempMasterControlArrayValues(index) < m_VisionaryDataArrays.m_VisionaryMasterControlParametersArray(index) - m_FloatDeadband Then
                                                    If m_LogRecipes Then
                                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempMasterControlArrayValues Index " & index.ToString & " did not equal the target within the deadband.")
                                                    End If

                                                    m_SystemError29 = True
                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 29, "Timeout: TempMasterControlArrayValues Index " & index.ToString & " did not equal the target within the deadband.", False, False, "", New StackFrame(0, True))

                                                    Exit Sub
                                                End If
                                            Next

                                        End If
                                    End If

                                End If
                            End If

                            ' Not an ElseIf, but m_OEMCode can equal only one of the three
                            ' strings, so at most one OEM block runs, and each block returns from
                            ' the method on its first failure.
                            If m_OEMCode = "VisionaryPIDSettings" Then

                                If m_VisionaryDataArrays Is Nothing Then
                                    m_VisionaryDataArrays = New ClassRecipeVisionary
                                End If

                                TagItem = Nothing
                                If m_colTags.ContainsKey("PIDSettings.Array.Value") = True Then
                                    TagItem = m_colTags.Item("PIDSettings.Array.Value")
                                End If
                                If TagItem Is Nothing Then
                                    If m_LogRecipes Then
                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: The PIDSettings Array tag was not setup correctly from the OPTO OPC Server.")
                                    End If

                                    m_SystemError30 = True
                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 30, "Timeout: The PIDSettings Array tag was not setup correctly from the OPTO OPC Server.", False, False, "", New StackFrame(0, True))

                                    Exit Sub
                                End If

                                Dim TempPIDSettingsArrayValues() As Single
                                ' Same cast behaviour as the master-control array: a value that is
                                ' not a Single array throws to the outer handler.
                                TempPIDSettingsArrayValues = CType(TagItem.TagValue, Single())

                                If TempPIDSettingsArrayValues Is Nothing Then
                                    If m_LogRecipes Then
                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempPIDSettingsArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
                                    End If

                                    m_SystemError31 = True
                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 31, "Timeout: TempPIDSettingsArrayValues Array tag was not setup correctly from the OPTO OPC Server.", False, False, "", New StackFrame(0, True))

                                    Exit Sub
                                Else
                                    ' Exactly 900 elements are required, matching
                                    ' m_VisionaryPIDSettingsArray(899), so indexes 0 to 899 are
                                    ' valid in both arrays.
                                    If TempPIDSettingsArrayValues.GetLength(0) <> 900 Then
                                        If m_LogRecipes Then
                                            LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempPIDSettingsArrayValues Array <> 900.")
                                        End If

                                        m_SystemError32 = True
                                        LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 32, "Timeout: TempPIDSettingsArrayValues Array <> 900.", False, False, "", New StackFrame(0, True))

                                        Exit Sub
                                    Else
                                        If TagItem.TagQuality = False Then
                                            If m_LogRecipes Then
                                                LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempPIDSettingsArrayValues Quality is bad.")
                                            End If

                                            m_SystemError33 = True
                                            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 33, "Timeout: TempPIDSettingsArrayValues Quality is bad.", False, False, "", New StackFrame(0, True))

                                            Exit Sub
                                        Else
                                            Dim index As Integer
                                            For index = 0 To 899
                                                ' Same ± m_FloatDeadband band test as above, run
                                                ' over all 900 elements; the first index outside the
                                                ' band is logged as code 34 and ends the method.
                                                If TempPIDSettingsArrayValues(index) > m_VisionaryDataArrays.m_VisionaryPIDSettingsArray(index) + m_FloatDeadband Or TempPIDSettingsArrayValues(index) < m_VisionaryDataArrays.m_VisionaryPIDSettingsArray(index) - m_FloatDeadband Then
                                                    If m_LogRecipes Then
                                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempPIDSettingsArrayValues Index " & index.ToString & " did not equal the target within the deadband.")
                                                    End If

                                                    m_SystemError34 = True
                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 34, "Timeout: TempPIDSettingsArrayValues Index " & index.ToString & " did not equal the target within the deadband.", False, False, "", New StackFrame(0, True))

                                                    Exit Sub
                                                End If
                                            Next

                                        End If 'Quality

                                    End If 'Array length

                                End If 'Array nothing check

                            End If 'Numeric Array

                            ' The schedule recipe checks two arrays in order. FormulaDownload (167
                            ' elements, codes 35 to 39) comes first; FallPlateDownload (7
                            ' elements) is checked only if every formula element is in band.
                            If m_OEMCode = "VisionarySchedule" Then

                                If m_VisionaryDataArrays Is Nothing Then
                                    m_VisionaryDataArrays = New ClassRecipeVisionary
                                End If

                                TagItem = Nothing
                                If m_colTags.ContainsKey("FormulaDownload.Array.Value") = True Then
                                    TagItem = m_colTags.Item("FormulaDownload.Array.Value")
                                End If

                                If TagItem Is Nothing Then
                                    If m_LogRecipes Then
                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: The FormulaDownload Array tag was not setup correctly from the OPTO OPC Server.")
                                    End If

                                    m_SystemError35 = True
                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 35, "Timeout: The FormulaDownload Array tag was not setup correctly from the OPTO OPC Server.", False, False, "", New StackFrame(0, True))

                                    Exit Sub
                                End If

                                Dim TempFormulaDownloadArrayValues() As Single
                                TempFormulaDownloadArrayValues = CType(TagItem.TagValue, Single())

                                If TempFormulaDownloadArrayValues Is Nothing Then
                                    If m_LogRecipes Then
                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempFormulaDownloadArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
                                    End If

                                    m_SystemError36 = True
                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 36, "Timeout: TempFormulaDownloadArrayValues Array tag was not setup correctly from the OPTO OPC Server.", False, False, "", New StackFrame(0, True))

                                    Exit Sub
                                Else
                                    ' Exactly 167 elements are required, matching
                                    ' m_VisionaryFormulaDownloadArray(166).
                                    If TempFormulaDownloadArrayValues.GetLength(0) <> 167 Then
                                        If m_LogRecipes Then
                                            LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempFormulaDownloadArrayValues Array <> 167.")
                                        End If

                                        m_SystemError37 = True
                                        LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 37, "Timeout: TempFormulaDownloadArrayValues Array <> 167.", False, False, "", New StackFrame(0, True))

                                        Exit Sub
                                    Else
                                        If TagItem.TagQuality = False Then
                                            If m_LogRecipes Then
                                                LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempFormulaDownloadArrayValues has bad quality.")
                                            End If

                                            m_SystemError38 = True
                                            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 38, "Timeout: TempFormulaDownloadArrayValues has bad quality.", False, False, "", New StackFrame(0, True))

                                            Exit Sub
                                        Else
                                            Dim index As Integer

                                            For index = 0 To 166

                                                ' Example of the band test: target 2.0, deadband
                                                ' 0.01 and a tag value of 2.02 give 2.02 > 2.01, so
                                                ' that index fails and the method exits after the
                                                ' dump below.
                                                If TempFormulaDownloadArrayValues(index) > m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray(index) + m_FloatDeadband Or TempFormulaDownloadArrayValues(index) < m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray(index) - m_FloatDeadband Then

                                                    If m_LogRecipes Then
                                                        ' When recipe logging is on, a mismatch writes a
                                                        ' single entry holding a header and then a CSV dump
                                                        ' of both arrays side by side, one row per index, so
                                                        ' the failing element can be seen among its
                                                        ' neighbours.
                                                        Dim tempstring As New StringBuilder

                                                        tempstring.AppendLine("****  Error: Recipe: Name: " & m_Name & " ProcessValuesMaster Timeout: TempFormulaDownloadArrayValues Index " & index.ToString & " did not equal the target within the deadband.")

                                                        tempstring.AppendLine(" TempFormulaDownloadArrayValues Length: " & TempFormulaDownloadArrayValues.GetLength(0).ToString)
                                                        tempstring.AppendLine(" m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray Length: " & m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray.GetLength(0).ToString)
                                                        tempstring.AppendLine(" m_FloatDeadband: " & m_FloatDeadband.ToString)
                                                        tempstring.AppendLine("Index,TempFormulaDownloadArrayValues,m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray")

                                                        ' The dump covers the smallest of 100000, the tag
                                                        ' array length and the target array length, so
                                                        ' neither array is indexed past its end; here both
                                                        ' hold 167 elements, giving rows 0 to 166.
                                                        Dim ArrayMaxLen As Integer = 100000
                                                        If TempFormulaDownloadArrayValues.GetLength(0) < ArrayMaxLen Then
                                                            ArrayMaxLen = TempFormulaDownloadArrayValues.GetLength(0)
                                                        End If

                                                        If m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray.GetLength(0) < ArrayMaxLen Then
                                                            ArrayMaxLen = m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray.GetLength(0)
                                                        End If

                                                        For i As Integer = 0 To ArrayMaxLen - 1
                                                            tempstring.Append(i.ToString)
                                                            tempstring.Append(CSVDelimiter)
                                                            ' Each element is converted inside its own Try, so a
                                                            ' failed conversion writes placeholder text instead
                                                            ' of aborting the dump; each row ends with the
                                                            ' AppendLine after the target value.
                                                            Try
                                                                tempstring.Append(TempFormulaDownloadArrayValues(i).ToString)
                                                            Catch ex As Exception
                                                                tempstring.Append("Cannot convert to string")
                                                            End Try
                                                            tempstring.Append(ModuleCommon.CSVDelimiter)
                                                            Try
                                                                tempstring.AppendLine(m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray(i).ToString)
                                                            Catch ex As Exception
                                                                tempstring.AppendLine("Cannot convert to string")
                                                            End Try
                                                        Next

                                                        LogCustom("Recipe-" & m_Name, tempstring.ToString)
                                                    End If

                                                    m_SystemError39 = True
                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 39, "Timeout: TempFormulaDownloadArrayValues Index " & index.ToString & " did not equal the target within the deadband.", False, False, "", New StackFrame(0, True))

                                                    Exit Sub
                                                End If
                                            Next

                                            ' FallPlateDownload is looked up only after all 167
                                            ' formula elements are in band; a missing tag is code
                                            ' 40.
                                            TagItem = Nothing
                                            If m_colTags.ContainsKey("FallPlateDownload.Array.Value") = True Then
                                                TagItem = m_colTags.Item("FallPlateDownload.Array.Value")
                                            End If
                                            If TagItem Is Nothing Then
                                                If m_LogRecipes Then
                                                    LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: The FallPlateDownload Array tag was not setup correctly from the OPTO OPC Server.")
                                                End If

                                                m_SystemError40 = True
                                                LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 40, "Timeout: The FallPlateDownload Array tag was not setup correctly from the OPTO OPC Server.", False, False, "", New StackFrame(0, True))

                                                Exit Sub
                                            End If

                                            Dim TempFallPlateDownloadArrayValues() As Single

                                            ' Unlike the other arrays, a failed cast here is
                                            ' caught locally and reported as code 41 with the
                                            ' exception message, rather than falling through to
                                            ' the outer handler.
                                            Try
                                                TempFallPlateDownloadArrayValues = CType(TagItem.TagValue, Single())
                                            Catch ex As Exception
                                                If m_LogRecipes Then
                                                    LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: The FallPlateDownload Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message)
                                                End If

                                                m_SystemError41 = True
                                                LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 41, "Timeout: The FallPlateDownload Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message, False, False, "", New StackFrame(0, True))

                                                Exit Sub
                                            End Try

                                            ' From here on, FallPlate failures (a Nothing value, a
                                            ' length other than 7, bad quality, or an out-of-band
                                            ' element) are written with LogError when m_LogErrors
                                            ' is set, not through LogSystemErrorWithStack, so they
                                            ' set no m_SystemError flag and raise no system error
                                            ' code.
                                            If TempFallPlateDownloadArrayValues Is Nothing Then
                                                If m_LogRecipes Then
                                                    LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: The FallPlateDownload Array tag was not setup correctly from the OPTO OPC Server.")
                                                End If

                                                If m_LogErrors = True Then
                                                    LogError("****  Error: Recipe: Name: " & m_Name & " ProcessValuesMaster Timeout: The FallPlateDownload Array tag was not setup correctly from the OPTO OPC Server.")
                                                End If

                                                Exit Sub
                                            Else
                                                ' Exactly 7 elements are required, matching
                                                ' m_VisionaryFallPlateDownloadArray(6).
                                                If TempFallPlateDownloadArrayValues.GetLength(0) <> 7 Then
                                                    If m_LogRecipes Then
                                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: The TempFallPlateDownloadArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
                                                    End If

                                                    If m_LogErrors = True Then
                                                        LogError("****  Error: Recipe: Name: " & m_Name & " ProcessValuesMaster Timeout: The TempFallPlateDownloadArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
                                                    End If

                                                    Exit Sub
                                                Else
                                                    If TagItem.TagQuality = False Then
                                                        If m_LogRecipes Then
                                                            LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: The TempFallPlateDownloadArrayValues Array quality was bad.")
                                                        End If

                                                        If m_LogErrors = True Then
                                                            LogError("****  Error: Recipe: Name: " & m_Name & " ProcessValuesMaster Timeout: The TempFallPlateDownloadArrayValues Array quality was bad.")
                                                        End If

                                                        Exit Sub
                                                    Else
                                                        ' Reuses the index variable declared for the formula
                                                        ' loop, and runs the same ± m_FloatDeadband test
                                                        ' over indexes 0 to 6.
                                                        For index = 0 To 6
                                                            If TempFallPlateDownloadArrayValues(index) > m_VisionaryDataArrays.m_VisionaryFallPlateDownloadArray(index) + m_FloatDeadband Or TempFallPlateDownloadArrayValues(index) < m_VisionaryDataArrays.m_VisionaryFallPlateDownloadArray(index) - m_FloatDeadband Then

                                                                If m_LogRecipes Then
                                                                    LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: TempFallPlateDownloadArrayValues Index " & index.ToString & " did not equal the target within the deadband.")
                                                                End If

                                                                If m_LogErrors = True Then
                                                                    LogError("****  Error: Recipe: Name: " & m_Name & " ProcessValuesMaster Timeout: TempFallPlateDownloadArrayValues Index " & index.ToString & " did not equal the target within the deadband.")
                                                                End If

                                                                Exit Sub
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If 'Quality
                                    End If 'Array length
                                End If 'Array nothing check

                            End If 'VisionarySchedule

                        End If 'RecipeType OEM

                        ' Runs for every recipe type once all tags have reported in and any OEM
                        ' arrays have matched. Each field of m_WorkingDBFieldsArray is compared
                        ' with the values of its tags, and m_colTags is held locked for the whole
                        ' scan so every lookup and comparison sees the dictionary under one lock.
                        SyncLock m_colTags
                            For Each DBFieldItem In m_WorkingDBFieldsArray
                                ' The inner Exit For leaves only the tag loop; this check then
                                ' ends the field loop on its next iteration, so only the first
                                ' mismatch is reported.
                                If ValueCompareError = True Then
                                    Exit For
                                End If
                                If DBFieldItem IsNot Nothing Then
                                    If DBFieldItem.Tags IsNot Nothing Then
                                        If DBFieldItem.Tags.GetLength(0) > 0 Then
                                            ' Only fields whose read value has good quality and is
                                            ' not Nothing are compared; the Else branch below
                                            ' deals with the rest according to m_SkipNullDBValues.
                                            If DBFieldItem.ReadValueQuality = True And DBFieldItem.ReadValue IsNot Nothing Then
                                                ' Fields with ArrayIndex 0 or above are not compared
                                                ' at all. For the others, every tag listed in Tags
                                                ' is checked and empty names are skipped.
                                                If DBFieldItem.ArrayIndex <= -1 Then
                                                    For Each dbtag In DBFieldItem.Tags
                                                        If dbtag <> "" Then
                                                            TagItem = Nothing
                                                            If m_colTags.ContainsKey(dbtag) = True Then
                                                                TagItem = m_colTags.Item(dbtag)
                                                            End If
                                                            If TagItem IsNot Nothing Then
                                                                Try

                                                                    ' A tag with bad quality is skipped silently: it
                                                                    ' neither fails the comparison nor sets
                                                                    ' ValueCompareError.
                                                                    If TagItem.TagQuality = True Then 'Make sure the quality of the incoming tag is good.
                                                                        ' Numeric comparison applies only when
                                                                        ' m_FloatDeadband is above 0 and at least one side
                                                                        ' is a Double or Single; with a deadband of 0 or
                                                                        ' less, every value is compared as a string.
                                                                        If m_FloatDeadband > 0 Then 'compare to deadband if set
                                                                            ' Uses Or, so all four GetType calls run; a Nothing
                                                                            ' TagValue therefore throws here and lands in the
                                                                            ' Catch as code 45.
                                                                            If DBFieldItem.ReadValue.GetType Is GetType(Double) Or DBFieldItem.ReadValue.GetType Is GetType(Single) Or TagItem.TagValue.GetType Is GetType(Double) Or TagItem.TagValue.GetType Is GetType(Single) Then  'Convert to double and compare to deadband
                                                                                ' Both sides are converted to Double, and the read
                                                                                ' value must lie within the tag value ±
                                                                                ' m_FloatDeadband. Example: tag 50.0 with deadband
                                                                                ' 0.2 accepts a database value of 50.15 and rejects
                                                                                ' 50.3. A string that cannot be converted throws
                                                                                ' into the Catch below.
                                                                                If (CType(DBFieldItem.ReadValue, Double) > CType(TagItem.TagValue, Double) + m_FloatDeadband) Or (CType(DBFieldItem.ReadValue, Double) < CType(TagItem.TagValue, Double) - m_FloatDeadband) Then
                                                                                    If m_LogRecipes Then
                                                                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: Tag " & dbtag & " Value does not equal the target within the deadband.")
                                                                                    End If

                                                                                    m_SystemError42 = True
                                                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 42, "Timeout: Tag " & dbtag & " Value does not equal the target within the deadband", False, False, "", New StackFrame(0, True))

                                                                                    If TimeStampIsUTC = True Then
                                                                                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_TagValueNotEqual", "System", "System", 0, m_Name & " Tag " & dbtag & " Value does not equal the target within the deadband.", True, 0, DateTime.UtcNow, 0, False, False)
                                                                                    Else
                                                                                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_TagValueNotEqual", "System", "System", 0, m_Name & " Tag " & dbtag & " Value does not equal the target within the deadband.", True, 0, DateTime.Now, 0, False, False)
                                                                                    End If
                                                                                    SyncLock AlarmsToProcessQueue
                                                                                        AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                                                                                    End SyncLock
                                                                                    ValueCompareError = True
                                                                                    Exit For

                                                                                End If 'Value Compare
                                                                            Else
                                                                                ' A deadband is set but neither side is a floating
                                                                                ' type, so Integers, strings and the like are
                                                                                ' compared by their string forms: Integer 7 matches
                                                                                ' String "7", but not String "07".
                                                                                If CType(DBFieldItem.ReadValue, String) <> CType(TagItem.TagValue, String) Then
                                                                                    If m_LogRecipes Then
                                                                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: Tag " & dbtag & " Value does not equal the target.")
                                                                                    End If

                                                                                    m_SystemError43 = True
                                                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 43, "Timeout: Tag " & dbtag & " Value does not equal the target.", False, False, "", New StackFrame(0, True))

                                                                                    If TimeStampIsUTC = True Then
                                                                                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_TagValueNotEqual", "System", "System", 0, m_Name & " Tag " & dbtag & " Value does not equal the target.", True, 0, DateTime.UtcNow, 0, False, False)
                                                                                    Else
                                                                                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_TagValueNotEqual", "System", "System", 0, m_Name & " Tag " & dbtag & " Value does not equal the target.", True, 0, DateTime.Now, 0, False, False)
                                                                                    End If
                                                                                    SyncLock AlarmsToProcessQueue
                                                                                        AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                                                                                    End SyncLock
                                                                                    ValueCompareError = True
                                                                                    Exit For

                                                                                End If
                                                                            End If

                                                                        Else ' /* Not a Float, so do a straight string compare. */
                                                                            ' With no deadband, floating values are compared as
                                                                            ' strings too, so a Double 1.5 against a String
                                                                            ' "1.50" is a mismatch (code 44) even though the two
                                                                            ' are numerically equal.
                                                                            If CType(DBFieldItem.ReadValue, String) <> CType(TagItem.TagValue, String) Then
                                                                                If m_LogRecipes Then
                                                                                    LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: Tag " & dbtag & " Value does not equal the target.")
                                                                                End If

                                                                                m_SystemError44 = True
                                                                                LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 44, "Timeout: Tag " & dbtag & " Value does not equal the target.", False, False, "", New StackFrame(0, True))

                                                                                If TimeStampIsUTC = True Then
                                                                                    Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_TagValueNotEqual", "System", "System", 0, m_Name & " Tag " & dbtag & " Value does not equal the target.", True, 0, DateTime.UtcNow, 0, False, False)
                                                                                Else
                                                                                    Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_TagValueNotEqual", "System", "System", 0, m_Name & " Tag " & dbtag & " Value does not equal the target.", True, 0, DateTime.Now, 0, False, False)
                                                                                End If
                                                                                SyncLock AlarmsToProcessQueue
                                                                                    AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                                                                                End SyncLock
                                                                                ValueCompareError = True
                                                                                Exit For

                                                                            End If
                                                                        End If

                                                                    End If 'TagItem.TagQuality = True
                                                                Catch ex As Exception
                                                                    ' Any exception during the comparison, such as a
                                                                    ' value that cannot be converted to Double, is
                                                                    ' treated as a mismatch: code 45, an alarm, and
                                                                    ' ValueCompareError set so that both loops stop.
                                                                    If m_LogRecipes Then
                                                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: Comparing values Exception: " & ex.Message)
                                                                    End If

                                                                    m_SystemError45 = True
                                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 45, "Timeout: Comparing values Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                                                                    If TimeStampIsUTC = True Then
                                                                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_ValueCompareException", "System", "System", 0, m_Name & " Exception comaparing Values " & ex.Message, True, 0, DateTime.UtcNow, 0, False, False)
                                                                    Else
                                                                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_ValueCompareException", "System", "System", 0, m_Name & " Exception comaparing Values " & ex.Message, True, 0, DateTime.Now, 0, False, False)
                                                                    End If
                                                                    SyncLock AlarmsToProcessQueue
                                                                        AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                                                                    End SyncLock
                                                                    ValueCompareError = True
                                                                    Exit For
                                                                End Try

                                                            Else
                                                                ' A tag named by a database field but absent from
                                                                ' m_colTags, or Nothing there, is code 46 and ends
                                                                ' the method at once, skipping the code-48 report
                                                                ' below.
                                                                If m_LogRecipes Then
                                                                    LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: One or more of the Tags was not setup to write.")
                                                                End If

                                                                m_SystemError46 = True
                                                                LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 46, "Timeout: One or more of the Tags was not setup to write", False, False, "", New StackFrame(0, True))

                                                                If TimeStampIsUTC = True Then
                                                                    Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotSetupToWrite", "System", "System", 0, m_Name & " One or more of the Tags was not setup to write.", True, 0, DateTime.UtcNow, 0, False, False)
                                                                Else
                                                                    Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotSetupToWrite", "System", "System", 0, m_Name & " One or more of the Tags was not setup to write.", True, 0, DateTime.Now, 0, False, False)
                                                                End If
                                                                SyncLock AlarmsToProcessQueue
                                                                    AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                                                                End SyncLock

                                                                Exit Sub
                                                            End If

                                                        End If
                                                    Next
                                                End If '.ArrayIndex<=-1
                                            Else 'Bad ReadValueQuality or nothing
                                                ' With m_SkipNullDBValues True, a field with a bad
                                                ' or Nothing read value is skipped. Otherwise it is
                                                ' code 47 and the method exits, so later fields are
                                                ' not compared.
                                                If m_SkipNullDBValues = False Then
                                                    If m_LogRecipes Then
                                                        LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: DB Field " & DBFieldItem.DBFieldName & " Read Value is Bad.")
                                                    End If

                                                    m_SystemError47 = True
                                                    LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 47, "Timeout: DB Field " & DBFieldItem.DBFieldName & " Read Value is Bad.", False, False, "", New StackFrame(0, True))

                                                    If TimeStampIsUTC = True Then
                                                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_DBValueIsBad", "System", "System", 0, m_Name & " DB Field " & DBFieldItem.DBFieldName & " Read Value is Bad.", True, 0, DateTime.UtcNow, 0, False, False)
                                                    Else
                                                        Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_DBValueIsBad", "System", "System", 0, m_Name & " DB Field " & DBFieldItem.DBFieldName & " Read Value is Bad.", True, 0, DateTime.Now, 0, False, False)
                                                    End If
                                                    SyncLock AlarmsToProcessQueue
                                                        AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                                                    End SyncLock

                                                    Exit Sub
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End SyncLock

                        ' Reached with no mismatch found: every tag reported and every compared
                        ' value matched, so the timeout itself is the only fault and is reported
                        ' as code 48 with an alarm.
                        If ValueCompareError = False Then
                            If m_LogRecipes Then
                                LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster Timeout: All of the values worked out, but for some unknown reason there was a timeout.  Try increasing the Timeout parameter.")
                            End If

                            m_SystemError48 = True
                            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 48, "Timeout: All of the values worked out, but for some unknown reason there was a timeout.  Try increasing the Timeout parameter.", False, False, "", New StackFrame(0, True))

                            If TimeStampIsUTC = True Then
                                Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_AllValuesGoodWithTimeout", "System", "System", 0, m_Name & " All of the values worked out, but for some unknown reason there was a timeout.  Try increasing the Timeout parameter.", True, 0, DateTime.UtcNow, 0, False, False)
                            Else
                                Alarmtoprocess = New ClassAlarmToProcess(m_Name & "_Recipe_AllValuesGoodWithTimeout", "System", "System", 0, m_Name & " All of the values worked out, but for some unknown reason there was a timeout.  Try increasing the Timeout parameter.", True, 0, DateTime.Now, 0, False, False)
                            End If
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(Alarmtoprocess)
                            End SyncLock
                        End If
                    End If

                Else
                    ' No timeout yet; code 21 is logged as cleared once, on the first pass after a
                    ' timeout that finds a later run still in progress.
                    If m_SystemError21 = True Then
                        m_SystemError21 = False
                        LogSystemError(0, False, "Recipe", m_Name, "Process Values", 21, "Recipe in process.", False, False, "")
                    End If
                End If
            End If

            ' Reached only when the pass runs to the end. The early Exit Sub returns in the
            ' timeout diagnostics skip it, so a code-49 flag set earlier stays set until a later
            ' pass completes.
            If m_SystemError49 = True Then
                m_SystemError49 = False
                LogSystemError(0, False, "Recipe", m_Name, "Process Values", 49, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' Any unexpected exception, such as a failed Single() cast, ends the pass here and is
            ' reported as code 49; state changed before the throw is kept.
            m_SystemError49 = True
            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Process Values", 49, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

    End Sub


End Class
