' Keeps each tag parameter's time-on and count counter in step with that parameter's settings, and
' attaches client item IDs already recorded for the tag. SetupTimeOnAndCountParameters creates a
' ClassTimeOnAndCountParameter the first time a parameter is enabled and then calls
' CheckForTimeOnAndCountClients to attach matching IDs from ModuleCommon.AllPreviousClientTags.
' Later calls copy the settings onto the existing counter, and disabling only resets its values.
' SetupStatusTrendParmeters copies IsTrendPoint onto an existing counter and queues the tag in
' ModuleCommon.TagsToRefreshFromTrendHashTable, so it relies on the counter having been created
' first. In this file both shared tables are touched only inside a SyncLock on the table itself,
' and each Friend method catches and logs its own exceptions.
Imports System.Runtime.Serialization

Partial Friend Class ClassTag
    Implements ISerializable


    'Status Tag Trend Parameters
    Friend Sub SetupStatusTrendParmeters(ByVal ParameterName As String)
        ' Takes the name of a tag property ("Value" or one of the six names ending in AlarmLimit).
        ' When time-on and count is enabled for that property, it mirrors the property's
        ' IsTrendPoint onto the matching counter. The tag is then queued for a trend refresh
        ' whatever the name, including a name no Case lists. If the counter for an enabled
        ' property is still Nothing, the assignment throws, the Catch logs it, and the queueing
        ' below is skipped. For that reason SetupTimeOnAndCountParameters needs to have run for
        ' the same name first.
        Try
            Dim tagToRefresh As String

            Select Case ParameterName
                Case "Value"
                    ' Value is read without a Nothing check, while each alarm limit below is
                    ' checked first.
                    If Me.Value.TimeOnAndCountEnable = True Then
                        Me.ValueTimeOnAndCount.IsTrendPoint = Me.Value.IsTrendPoint
                    End If
                ' The case names use the form HighHighAlarmLimit, but the counter fields use the
                ' form AlarmHighHigh, so each case pairs them by hand.
                Case "HighHighAlarmLimit"
                    If Me.HighHighAlarmLimit IsNot Nothing Then
                        If Me.HighHighAlarmLimit.TimeOnAndCountEnable = True Then
                            Me.AlarmHighHighTimeOnAndCount.IsTrendPoint = Me.HighHighAlarmLimit.IsTrendPoint
                        End If
                    End If
                Case "HighAlarmLimit"
                    If Me.HighAlarmLimit IsNot Nothing Then
                        If Me.HighAlarmLimit.TimeOnAndCountEnable = True Then
                            Me.AlarmHighTimeOnAndCount.IsTrendPoint = Me.HighAlarmLimit.IsTrendPoint
                        End If
                    End If
                Case "LowAlarmLimit"
                    If Me.LowAlarmLimit IsNot Nothing Then
                        If Me.LowAlarmLimit.TimeOnAndCountEnable = True Then
                            Me.AlarmLowTimeOnAndCount.IsTrendPoint = Me.LowAlarmLimit.IsTrendPoint
                        End If
                    End If
                Case "LowLowAlarmLimit"
                    If Me.LowLowAlarmLimit IsNot Nothing Then
                        If Me.LowLowAlarmLimit.TimeOnAndCountEnable = True Then
                            Me.AlarmLowLowTimeOnAndCount.IsTrendPoint = Me.LowLowAlarmLimit.IsTrendPoint
                        End If
                    End If
                Case "DigitalAlarmLimit"
                    If Me.DigitalAlarmLimit IsNot Nothing Then
                        If Me.DigitalAlarmLimit.TimeOnAndCountEnable = True Then
                            Me.AlarmDigitalTimeOnAndCount.IsTrendPoint = Me.DigitalAlarmLimit.IsTrendPoint
                        End If
                    End If
                Case "ROCAlarmLimit"
                    If Me.ROCAlarmLimit IsNot Nothing Then
                        If Me.ROCAlarmLimit.TimeOnAndCountEnable = True Then
                            Me.AlarmROCTimeOnAndCount.IsTrendPoint = Me.ROCAlarmLimit.IsTrendPoint
                        End If
                    End If
            End Select
            ' Builds the same dotted key the other methods build. For example, reference path
            ' "Area1" and name "Pump" give "Area1.Pump", and an empty reference path gives just
            ' "Pump".
            If Me.m_ReferencePath <> "" Then
                tagToRefresh = Me.m_ReferencePath & "." & Me.m_Name
            Else
                tagToRefresh = Me.m_Name
            End If
            ' The table is shared module-wide, so the existence check and the Add sit under one
            ' lock. Without the lock, two threads could both find the key missing, and the second
            ' Add would throw on the duplicate key. A tag that is already queued keeps its stored
            ' Boolean; it is not set back to False.
            SyncLock (ModuleCommon.TagsToRefreshFromTrendHashTable)
                If ModuleCommon.TagsToRefreshFromTrendHashTable.ContainsKey(tagToRefresh) = False Then
                    ModuleCommon.TagsToRefreshFromTrendHashTable.Add(tagToRefresh, False)
                End If
            End SyncLock


        Catch ex As Exception
            ' The exception is swallowed after optional logging, so the caller cannot tell whether
            ' the tag was queued.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTag: SetupStatusTrendParmeters: Main Exception: " & ex.Message)
        End Try
    End Sub



    ''' <summary>
    ''' Finds the set of item IDs stored under this tag's full path in
    ''' ModuleCommon.AllPreviousClientTags. Each ID that ends with the given prefix followed by one
    ''' of nine time-on or count suffixes is passed to the matching counter's AddClientItems. The
    ''' prefix is the string given as the counter's second constructor argument, and that counter
    ''' must already exist. For example, with prefix "AlarmHigh", an ID ending in
    ''' "AlarmHighCountTotal" matches, but one ending in "AlarmHighHighCountTotal" does not. There
    ''' is no Try here, so errors reach the caller's handler.
    ''' </summary>
    Private Sub CheckForTimeOnAndCountClients(localParameterName As String)
        Dim FullTagPath As String

        If m_ReferencePath = "" Then
            FullTagPath = Me.m_Name
        Else
            FullTagPath = Me.m_ReferencePath & "." & Me.m_Name
        End If
        ' Only the reference to the set is read under the lock. The loop below walks the set after
        ' the lock has been released.
        Dim tAllPreviousClientSubscriptions As HashSet(Of String) = Nothing
        SyncLock ModuleCommon.AllPreviousClientTags
            If ModuleCommon.AllPreviousClientTags.ContainsKey(FullTagPath) Then
                tAllPreviousClientSubscriptions = ModuleCommon.AllPreviousClientTags.Item(FullTagPath)
            End If
        End SyncLock

        Dim PossibleClientItemID As String
        ' No entry for this path means there are no recorded IDs, and nothing is attached.
        If tAllPreviousClientSubscriptions IsNot Nothing Then
            For Each PossibleClientItemID In tAllPreviousClientSubscriptions
                ' Or evaluates all nine EndsWith tests. They have no side effects, so the outcome
                ' is the same as it would be with OrElse. Because the test is on the suffix, an ID
                ' with any leading text still matches.
                If PossibleClientItemID.EndsWith(localParameterName & "TimeOn") Or
                   PossibleClientItemID.EndsWith(localParameterName & "TimeOnCurrentDay") Or
                   PossibleClientItemID.EndsWith(localParameterName & "TimeOnPeriod1") Or
                   PossibleClientItemID.EndsWith(localParameterName & "TimeOnPeriod2") Or
                   PossibleClientItemID.EndsWith(localParameterName & "TimeOnTotal") Or
                   PossibleClientItemID.EndsWith(localParameterName & "CountCurrentDay") Or
                   PossibleClientItemID.EndsWith(localParameterName & "CountPeriod1") Or
                   PossibleClientItemID.EndsWith(localParameterName & "CountPeriod2") Or
                   PossibleClientItemID.EndsWith(localParameterName & "CountTotal") Then
                    ' A prefix that no Case lists can still match IDs, but nothing is attached for
                    ' it.
                    Select Case localParameterName
                        Case "Value"
                            Me.ValueTimeOnAndCount.AddClientItems(PossibleClientItemID)
                        Case "AlarmHighHigh"
                            Me.AlarmHighHighTimeOnAndCount.AddClientItems(PossibleClientItemID)
                        Case "AlarmHigh"
                            Me.AlarmHighTimeOnAndCount.AddClientItems(PossibleClientItemID)
                        Case "AlarmLow"
                            Me.AlarmLowTimeOnAndCount.AddClientItems(PossibleClientItemID)
                        Case "AlarmLowLow"
                            Me.AlarmLowLowTimeOnAndCount.AddClientItems(PossibleClientItemID)
                        Case "AlarmDigital"
                            Me.AlarmDigitalTimeOnAndCount.AddClientItems(PossibleClientItemID)
                        Case "AlarmROC"
                            Me.AlarmROCTimeOnAndCount.AddClientItems(PossibleClientItemID)
                    End Select
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Does the same path lookup as CheckForTimeOnAndCountClients, but matches IDs by how they
    ''' start and attaches them to the alarm limit object itself, not to a counter. The prefixes are
    ''' of the form "HighHighAlarm" and "HighAlarm", and none of them begins another, so "HighAlarm"
    ''' does not pick up IDs starting with "HighHighAlarm". The limit for the given name must not be
    ''' Nothing, because AddClientItems is called on it without a check.
    ''' </summary>
    Private Sub CheckForAlarmLimitClients(localParameterName As String)
        Dim FullTagPath As String

        If m_ReferencePath = "" Then
            FullTagPath = Me.m_Name
        Else
            FullTagPath = Me.m_ReferencePath & "." & Me.m_Name
        End If
        Dim tAllPreviousClientSubscriptions As HashSet(Of String) = Nothing
        SyncLock ModuleCommon.AllPreviousClientTags
            If ModuleCommon.AllPreviousClientTags.ContainsKey(FullTagPath) Then
                tAllPreviousClientSubscriptions = ModuleCommon.AllPreviousClientTags.Item(FullTagPath)
            End If
        End SyncLock

        Dim PossibleClientItemID As String
        If tAllPreviousClientSubscriptions IsNot Nothing Then
            For Each PossibleClientItemID In tAllPreviousClientSubscriptions
                ' An ID starting with "AlarmStatus" passes for every limit name, so each limit
                ' this runs for receives all of those IDs as well as its own.
                If PossibleClientItemID.StartsWith(localParameterName) Or PossibleClientItemID.StartsWith("AlarmStatus") Then
                    Select Case localParameterName
                        Case "HighHighAlarm"
                            Me.HighHighAlarmLimit.AddClientItems(PossibleClientItemID)
                        Case "HighAlarm"
                            Me.HighAlarmLimit.AddClientItems(PossibleClientItemID)
                        Case "LowAlarm"
                            Me.LowAlarmLimit.AddClientItems(PossibleClientItemID)
                        Case "LowLowAlarm"
                            Me.LowLowAlarmLimit.AddClientItems(PossibleClientItemID)
                        Case "DigitalAlarm"
                            Me.DigitalAlarmLimit.AddClientItems(PossibleClientItemID)
                        Case "ROCAlarm"
                            Me.ROCAlarmLimit.AddClientItems(PossibleClientItemID)
                    End Select
                End If
            Next
        End If
    End Sub

    'Setup all TimeOn and Count Parameters...
    Friend Sub SetupTimeOnAndCountParameters(ByVal ParameterName As String)
        ' Takes the name of a tag property ("Value" or one of the six names ending in AlarmLimit)
        ' and then creates, updates or resets that property's counter according to
        ' TimeOnAndCountEnable. A new counter receives the full path, a fixed prefix, the day
        ' reset hour and minute, both period lengths in minutes, IsTrendPoint and TimeOnUnits, and
        ' recorded client IDs are then attached to it. An existing counter gets the same settings
        ' copied one property at a time, with no client lookup. A name that no Case lists does
        ' nothing.
        Try
            Dim FullTagPath As String
            ' Same key rule as in the other methods: "Area1" and "Pump" give "Area1.Pump".
            If Me.m_ReferencePath = "" Then
                FullTagPath = Me.m_Name
            Else
                FullTagPath = Me.m_ReferencePath & "." & Me.m_Name
            End If

            ' Failures inside the Select are logged with the label "Exception". The outer handler
            ' only sees failures before the Select and logs them as "Main Exception", so the two
            ' can be told apart in the log.
            Try
                Select Case ParameterName
                    Case "Value"
                        ' Value is used without a Nothing check; the alarm limits below are
                        ' checked first.
                        If Me.Value.TimeOnAndCountEnable = True Then
                            If Me.ValueTimeOnAndCount Is Nothing Then
                                Me.ValueTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "Value", Me.Value.TimeOnAndCountCurrentDayResetHour, Me.Value.TimeOnAndCountCurrentDayResetMinute, Me.Value.TimeOnAndCountPeriod1Minutes, Me.Value.TimeOnAndCountPeriod2Minutes, Me.Value.IsTrendPoint, Me.Value.TimeOnUnits)
                                ' The prefix passed here must equal the constructor's second
                                ' argument, so that the suffix test finds this counter's IDs. The
                                ' lookup runs only on creation.
                                Me.CheckForTimeOnAndCountClients("Value")
                            Else
                                ' FullTagPath is reassigned on every update, so a changed name or
                                ' reference path reaches a counter that already exists.
                                Me.ValueTimeOnAndCount.FullTagPath = FullTagPath
                                Me.ValueTimeOnAndCount.DayResetHour = Me.Value.TimeOnAndCountCurrentDayResetHour
                                Me.ValueTimeOnAndCount.DayResetMinute = Me.Value.TimeOnAndCountCurrentDayResetMinute
                                Me.ValueTimeOnAndCount.Period1Minutes = Me.Value.TimeOnAndCountPeriod1Minutes
                                Me.ValueTimeOnAndCount.Period2Minutes = Me.Value.TimeOnAndCountPeriod2Minutes
                                Me.ValueTimeOnAndCount.IsTrendPoint = Me.Value.IsTrendPoint
                                Me.ValueTimeOnAndCount.TimeOnUnits = Me.Value.TimeOnUnits
                            End If
                        Else
                            ' Disabling keeps the counter object and only resets its values. A
                            ' later enable therefore takes the update branch above and does not
                            ' repeat the client lookup.
                            If Me.ValueTimeOnAndCount IsNot Nothing Then
                                Me.ValueTimeOnAndCount.ResetValues()
                            End If
                        End If

                    Case "HighHighAlarmLimit"
                        ' Is and = have equal precedence and group left to right, so this reads
                        ' (limit Is Nothing) = False, which is a not-Nothing test. A missing limit
                        ' leaves its counter untouched, even a counter created earlier.
                        If Me.HighHighAlarmLimit Is Nothing = False Then
                            If Me.HighHighAlarmLimit.TimeOnAndCountEnable = True Then
                                If Me.AlarmHighHighTimeOnAndCount Is Nothing Then
                                    ' The counter prefix here is "AlarmHighHigh", not the case
                                    ' name, and the next line must pass that same prefix.
                                    Me.AlarmHighHighTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmHighHigh", Me.HighHighAlarmLimit.TimeOnAndCountCurrentDayResetHour, Me.HighHighAlarmLimit.TimeOnAndCountCurrentDayResetMinute, Me.HighHighAlarmLimit.TimeOnAndCountPeriod1Minutes, Me.HighHighAlarmLimit.TimeOnAndCountPeriod2Minutes, Me.HighHighAlarmLimit.IsTrendPoint, Me.HighHighAlarmLimit.TimeOnUnits)
                                    Me.CheckForTimeOnAndCountClients("AlarmHighHigh")
                                Else
                                    Me.AlarmHighHighTimeOnAndCount.FullTagPath = FullTagPath
                                    Me.AlarmHighHighTimeOnAndCount.DayResetHour = Me.HighHighAlarmLimit.TimeOnAndCountCurrentDayResetHour
                                    Me.AlarmHighHighTimeOnAndCount.DayResetMinute = Me.HighHighAlarmLimit.TimeOnAndCountCurrentDayResetMinute
                                    Me.AlarmHighHighTimeOnAndCount.Period1Minutes = Me.HighHighAlarmLimit.TimeOnAndCountPeriod1Minutes
                                    Me.AlarmHighHighTimeOnAndCount.Period2Minutes = Me.HighHighAlarmLimit.TimeOnAndCountPeriod2Minutes
                                    Me.AlarmHighHighTimeOnAndCount.IsTrendPoint = Me.HighHighAlarmLimit.IsTrendPoint
                                    Me.AlarmHighHighTimeOnAndCount.TimeOnUnits = Me.HighHighAlarmLimit.TimeOnUnits
                                End If
                            Else
                                ' Resets the counter in place, as in the Value case, so
                                ' re-enabling later updates this object and does not create a new
                                ' one.
                                If Me.AlarmHighHighTimeOnAndCount IsNot Nothing Then
                                    Me.AlarmHighHighTimeOnAndCount.ResetValues()
                                End If
                            End If
                        End If

                    ' Same create, update or reset pattern, using the prefix "AlarmHigh".
                    Case "HighAlarmLimit"
                        If Me.HighAlarmLimit Is Nothing = False Then
                            If Me.HighAlarmLimit.TimeOnAndCountEnable = True Then
                                If Me.AlarmHighTimeOnAndCount Is Nothing Then
                                    Me.AlarmHighTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmHigh", Me.HighAlarmLimit.TimeOnAndCountCurrentDayResetHour, Me.HighAlarmLimit.TimeOnAndCountCurrentDayResetMinute, Me.HighAlarmLimit.TimeOnAndCountPeriod1Minutes, Me.HighAlarmLimit.TimeOnAndCountPeriod2Minutes, Me.HighAlarmLimit.IsTrendPoint, Me.HighAlarmLimit.TimeOnUnits)
                                    Me.CheckForTimeOnAndCountClients("AlarmHigh")
                                Else
                                    Me.AlarmHighTimeOnAndCount.FullTagPath = FullTagPath
                                    Me.AlarmHighTimeOnAndCount.DayResetHour = Me.HighAlarmLimit.TimeOnAndCountCurrentDayResetHour
                                    Me.AlarmHighTimeOnAndCount.DayResetMinute = Me.HighAlarmLimit.TimeOnAndCountCurrentDayResetMinute
                                    Me.AlarmHighTimeOnAndCount.Period1Minutes = Me.HighAlarmLimit.TimeOnAndCountPeriod1Minutes
                                    Me.AlarmHighTimeOnAndCount.Period2Minutes = Me.HighAlarmLimit.TimeOnAndCountPeriod2Minutes
                                    Me.AlarmHighTimeOnAndCount.IsTrendPoint = Me.HighAlarmLimit.IsTrendPoint
                                    Me.AlarmHighTimeOnAndCount.TimeOnUnits = Me.HighAlarmLimit.TimeOnUnits
                                End If
                            Else
                                If Me.AlarmHighTimeOnAndCount IsNot Nothing Then
                                    Me.AlarmHighTimeOnAndCount.ResetValues()
                                End If
                            End If
                        End If

                    ' Same pattern, using the prefix "AlarmLow". Its ID suffixes do not collide
                    ' with those for "AlarmLowLow", because the matching is on the full prefix
                    ' plus suffix.
                    Case "LowAlarmLimit"
                        If Me.LowAlarmLimit Is Nothing = False Then
                            If Me.LowAlarmLimit.TimeOnAndCountEnable = True Then
                                If Me.AlarmLowTimeOnAndCount Is Nothing Then
                                    Me.AlarmLowTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmLow", Me.LowAlarmLimit.TimeOnAndCountCurrentDayResetHour, Me.LowAlarmLimit.TimeOnAndCountCurrentDayResetMinute, Me.LowAlarmLimit.TimeOnAndCountPeriod1Minutes, Me.LowAlarmLimit.TimeOnAndCountPeriod2Minutes, Me.LowAlarmLimit.IsTrendPoint, Me.LowAlarmLimit.TimeOnUnits)
                                    Me.CheckForTimeOnAndCountClients("AlarmLow")
                                Else
                                    Me.AlarmLowTimeOnAndCount.FullTagPath = FullTagPath
                                    Me.AlarmLowTimeOnAndCount.DayResetHour = Me.LowAlarmLimit.TimeOnAndCountCurrentDayResetHour
                                    Me.AlarmLowTimeOnAndCount.DayResetMinute = Me.LowAlarmLimit.TimeOnAndCountCurrentDayResetMinute
                                    Me.AlarmLowTimeOnAndCount.Period1Minutes = Me.LowAlarmLimit.TimeOnAndCountPeriod1Minutes
                                    Me.AlarmLowTimeOnAndCount.Period2Minutes = Me.LowAlarmLimit.TimeOnAndCountPeriod2Minutes
                                    Me.AlarmLowTimeOnAndCount.IsTrendPoint = Me.LowAlarmLimit.IsTrendPoint
                                    Me.AlarmLowTimeOnAndCount.TimeOnUnits = Me.LowAlarmLimit.TimeOnUnits
                                End If
                            Else
                                If Me.AlarmLowTimeOnAndCount IsNot Nothing Then
                                    Me.AlarmLowTimeOnAndCount.ResetValues()
                                End If
                            End If
                        End If

                    ' Same pattern, using the prefix "AlarmLowLow".
                    Case "LowLowAlarmLimit"
                        If Me.LowLowAlarmLimit Is Nothing = False Then
                            If Me.LowLowAlarmLimit.TimeOnAndCountEnable = True Then
                                If Me.AlarmLowLowTimeOnAndCount Is Nothing Then
                                    Me.AlarmLowLowTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmLowLow", Me.LowLowAlarmLimit.TimeOnAndCountCurrentDayResetHour, Me.LowLowAlarmLimit.TimeOnAndCountCurrentDayResetMinute, Me.LowLowAlarmLimit.TimeOnAndCountPeriod1Minutes, Me.LowLowAlarmLimit.TimeOnAndCountPeriod2Minutes, Me.LowLowAlarmLimit.IsTrendPoint, Me.LowLowAlarmLimit.TimeOnUnits)
                                    Me.CheckForTimeOnAndCountClients("AlarmLowLow")
                                Else
                                    Me.AlarmLowLowTimeOnAndCount.FullTagPath = FullTagPath
                                    Me.AlarmLowLowTimeOnAndCount.DayResetHour = Me.LowLowAlarmLimit.TimeOnAndCountCurrentDayResetHour
                                    Me.AlarmLowLowTimeOnAndCount.DayResetMinute = Me.LowLowAlarmLimit.TimeOnAndCountCurrentDayResetMinute
                                    Me.AlarmLowLowTimeOnAndCount.Period1Minutes = Me.LowLowAlarmLimit.TimeOnAndCountPeriod1Minutes
                                    Me.AlarmLowLowTimeOnAndCount.Period2Minutes = Me.LowLowAlarmLimit.TimeOnAndCountPeriod2Minutes
                                    Me.AlarmLowLowTimeOnAndCount.IsTrendPoint = Me.LowLowAlarmLimit.IsTrendPoint
                                    Me.AlarmLowLowTimeOnAndCount.TimeOnUnits = Me.LowLowAlarmLimit.TimeOnUnits
                                End If
                            Else
                                If Me.AlarmLowLowTimeOnAndCount IsNot Nothing Then
                                    Me.AlarmLowLowTimeOnAndCount.ResetValues()
                                End If
                            End If
                        End If

                    ' Same pattern, using the prefix "AlarmDigital".
                    Case "DigitalAlarmLimit"
                        If Me.DigitalAlarmLimit Is Nothing = False Then
                            If Me.DigitalAlarmLimit.TimeOnAndCountEnable = True Then
                                If Me.AlarmDigitalTimeOnAndCount Is Nothing Then
                                    Me.AlarmDigitalTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmDigital", Me.DigitalAlarmLimit.TimeOnAndCountCurrentDayResetHour, Me.DigitalAlarmLimit.TimeOnAndCountCurrentDayResetMinute, Me.DigitalAlarmLimit.TimeOnAndCountPeriod1Minutes, Me.DigitalAlarmLimit.TimeOnAndCountPeriod2Minutes, Me.DigitalAlarmLimit.IsTrendPoint, Me.DigitalAlarmLimit.TimeOnUnits)
                                    Me.CheckForTimeOnAndCountClients("AlarmDigital")
                                Else
                                    Me.AlarmDigitalTimeOnAndCount.FullTagPath = FullTagPath
                                    Me.AlarmDigitalTimeOnAndCount.DayResetHour = Me.DigitalAlarmLimit.TimeOnAndCountCurrentDayResetHour
                                    Me.AlarmDigitalTimeOnAndCount.DayResetMinute = Me.DigitalAlarmLimit.TimeOnAndCountCurrentDayResetMinute
                                    Me.AlarmDigitalTimeOnAndCount.Period1Minutes = Me.DigitalAlarmLimit.TimeOnAndCountPeriod1Minutes
                                    Me.AlarmDigitalTimeOnAndCount.Period2Minutes = Me.DigitalAlarmLimit.TimeOnAndCountPeriod2Minutes
                                    Me.AlarmDigitalTimeOnAndCount.IsTrendPoint = Me.DigitalAlarmLimit.IsTrendPoint
                                    Me.AlarmDigitalTimeOnAndCount.TimeOnUnits = Me.DigitalAlarmLimit.TimeOnUnits
                                End If
                            Else
                                If Me.AlarmDigitalTimeOnAndCount IsNot Nothing Then
                                    Me.AlarmDigitalTimeOnAndCount.ResetValues()
                                End If
                            End If
                        End If

                    ' Same pattern, using the prefix "AlarmROC", the last case. Any other name
                    ' falls through the Select with no effect.
                    Case "ROCAlarmLimit"
                        If Me.ROCAlarmLimit Is Nothing = False Then
                            If Me.ROCAlarmLimit.TimeOnAndCountEnable = True Then
                                If Me.AlarmROCTimeOnAndCount Is Nothing Then
                                    Me.AlarmROCTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmROC", Me.ROCAlarmLimit.TimeOnAndCountCurrentDayResetHour, Me.ROCAlarmLimit.TimeOnAndCountCurrentDayResetMinute, Me.ROCAlarmLimit.TimeOnAndCountPeriod1Minutes, Me.ROCAlarmLimit.TimeOnAndCountPeriod2Minutes, Me.ROCAlarmLimit.IsTrendPoint, Me.ROCAlarmLimit.TimeOnUnits)
                                    Me.CheckForTimeOnAndCountClients("AlarmROC")
                                Else
                                    Me.AlarmROCTimeOnAndCount.FullTagPath = FullTagPath
                                    Me.AlarmROCTimeOnAndCount.DayResetHour = Me.ROCAlarmLimit.TimeOnAndCountCurrentDayResetHour
                                    Me.AlarmROCTimeOnAndCount.DayResetMinute = Me.ROCAlarmLimit.TimeOnAndCountCurrentDayResetMinute
                                    Me.AlarmROCTimeOnAndCount.Period1Minutes = Me.ROCAlarmLimit.TimeOnAndCountPeriod1Minutes
                                    Me.AlarmROCTimeOnAndCount.Period2Minutes = Me.ROCAlarmLimit.TimeOnAndCountPeriod2Minutes
                                    Me.AlarmROCTimeOnAndCount.IsTrendPoint = Me.ROCAlarmLimit.IsTrendPoint
                                    Me.AlarmROCTimeOnAndCount.TimeOnUnits = Me.ROCAlarmLimit.TimeOnUnits
                                End If
                            Else
                                If Me.AlarmROCTimeOnAndCount IsNot Nothing Then
                                    Me.AlarmROCTimeOnAndCount.ResetValues()
                                End If
                            End If
                        End If
                End Select

            Catch ex As Exception
                ' A counter assigned just before a failure in CheckForTimeOnAndCountClients stays
                ' assigned. A later call then takes the update branch, and the client lookup is
                ' not retried.
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTag: SetupTimeOnAndCountParameters: Exception: " & ex.Message)
            End Try


        Catch ex As Exception
            ' Both handlers swallow the exception after optional logging, so the caller gets no
            ' sign that the counter was not set up.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTag: SetupTimeOnAndCountParameters: Main Exception: " & ex.Message)
        End Try

    End Sub


End Class
