' Keeps a parameter's alarm settings in a ClassParameterAlarm held in m_ParameterAlarm. That
' object is created lazily, only when a setter receives a non-default value, so reading or writing
' defaults never allocates one. Each setter stores the value and then, if an alarm object exists,
' publishes it through FENREVELClientTags.UpdateClientTagData under a field name chosen by the
' kind of parameter. When the value really changed, the setter asks m_ParentTag to re-run
' ProcessAlarms at m_CommonTime. TagID instead keeps the shared reverse index
' FENREVELTags.m_TagIDs in step and posts the ID itself. The daily time range setters also write
' the value back when the parameter is file-sourced, before reprocessing, so ProcessAlarms sees
' the stored value.
Imports System.Runtime.Serialization

Partial Class ClassParameter
    Implements ISerializable


    ''' <summary>
    ''' Changing the ID keeps the reverse index FENREVELTags.m_TagIDs (ID to set of full tag paths)
    ''' in step with m_TagID.
    ''' </summary>
    Public Property TagID As String
        Get
            Return m_TagID
        End Get
        Set(value As String)
            ' The index is touched only on a real change. VB string comparison treats Nothing like
            ' "", so moving between Nothing and "" leaves the index alone. The assignment and
            ' posting below run whether or not the ID changed.
            If value <> m_TagID Then
                ' An empty old ID was never put in the index, so there is no entry to remove.
                If m_TagID <> "" Then
                    ' m_TagIDs is shared by all parameters, so this setter reads and changes it,
                    ' and the per-ID path sets, only while holding a lock on the dictionary
                    ' itself.
                    SyncLock FENREVELTags.m_TagIDs
                        If FENREVELTags.m_TagIDs.ContainsKey(m_TagID) Then
                            ' The inner dictionary acts as a set of full tag paths: each path is
                            ' stored as both key and value.
                            Dim FullTagPaths As Dictionary(Of String, Object) = FENREVELTags.m_TagIDs(m_TagID)
                            If FullTagPaths.ContainsKey(m_FullTagPath) Then
                                FullTagPaths.Remove(m_FullTagPath)
                                ' The ID entry is dropped once its last path is gone, so no ID is
                                ' left mapped to an empty set. Example: "A" maps to {P1, P2}.
                                ' Moving P1 to "B" leaves A with {P2} and creates B with {P1}.
                                ' When P2 later moves as well, A is removed.
                                If FullTagPaths.Count < 1 Then FENREVELTags.m_TagIDs.Remove(m_TagID)
                            End If
                        End If
                    End SyncLock
                End If
                ' An empty new ID is not indexed, so the parameter simply has no entry in
                ' m_TagIDs.
                If value <> "" Then
                    ' Removal and addition take the lock in two separate blocks. Another thread
                    ' that locks m_TagIDs between them finds this path under neither ID.
                    SyncLock FENREVELTags.m_TagIDs
                        Dim FullTagPaths As Dictionary(Of String, Object)
                        If FENREVELTags.m_TagIDs.ContainsKey(value) Then
                            FullTagPaths = FENREVELTags.m_TagIDs(value)
                        Else
                            ' First path for this ID: its set is created and registered in
                            ' m_TagIDs before the path is added.
                            FullTagPaths = New Dictionary(Of String, Object)
                            FENREVELTags.m_TagIDs.Add(value, FullTagPaths)
                        End If
                        ' Checked first because Dictionary.Add throws on a duplicate key, which
                        ' would happen if this path were already listed under the ID.
                        If Not FullTagPaths.ContainsKey(m_FullTagPath) Then
                            FullTagPaths.Add(m_FullTagPath, m_FullTagPath)
                        End If
                    End SyncLock
                End If
            End If

            ' Assigned only after the index work, because the removal step must still read the old
            ' m_TagID to find its entry.
            m_TagID = value

            ' Only the first matching kind posts. Each kind publishes the ID under its own field
            ' name beneath m_FullTagPath, passing m_CommonTime, True and the same 192 argument
            ' used by all posts in this file. CheckForNeedsPosting is asked with the bare field
            ' name first, so a field it rejects is never sent.
            If isValueParam Then
                If CheckForNeedsPosting("TagID") Then
                    FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.TagID", m_TagID, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmTagID") Then
                    FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmTagID", m_TagID, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmTagID") Then
                    FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmTagID", m_TagID, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmTagID") Then
                    FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmTagID", m_TagID, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmTagID") Then
                    FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmTagID", m_TagID, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmTagID") Then
                    FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmTagID", m_TagID, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmTagID") Then
                    FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmTagID", m_TagID, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the shared m_CommonTime unchanged. This is the same value each setter here passes
    ''' when posting and when calling ProcessAlarms, not a separately stored time.
    ''' </summary>
    Public ReadOnly Property DailyTimeRangeDisableTime As Date
        Get
            Return m_CommonTime
        End Get
    End Property


#Region "Alarms"
    ''' <summary>
    ''' Backed by m_AlarmEnableWithTag on the alarm object. Setting it may create that object, posts
    ''' the flag for alarm-level kinds and reprocesses alarms on change.
    ''' </summary>
    Public Property AlarmEnableWithTag As Boolean
        Get
            ' With no alarm object the flag was never stored as True, so False is the matching
            ' default.
            If m_ParameterAlarm Is Nothing Then Return False
            Return m_ParameterAlarm.m_AlarmEnableWithTag
        End Get
        Set(value As Boolean)
            ' Any exception in the setter is caught and logged only when m_LogErrors is on. The
            ' caller never sees a failure, and the setting may be left partly applied, for example
            ' stored but not posted.
            Try
                Dim SetValue As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' SetValue marks a real change and decides only whether ProcessAlarms runs at
                    ' the end. Posting below happens even when the value is unchanged.
                    If m_ParameterAlarm.m_AlarmEnableWithTag <> value Then SetValue = True
                    m_ParameterAlarm.m_AlarmEnableWithTag = value
                    ' Turning the flag off also clears m_LastAlarmEnableWithTagSet, so that state
                    ' does not carry over to a later re-enable.
                    If m_ParameterAlarm.m_AlarmEnableWithTag = False Then m_ParameterAlarm.m_LastAlarmEnableWithTagSet = False
                Else
                    ' With no alarm object only True is worth storing. False already matches the
                    ' getter's default, so nothing is created, posted or reprocessed.
                    If value = True Then
                        ' All the lazy-creating setters here pass the same defaults and differ
                        ' only in where value goes: the nineteenth argument here. Keep that
                        ' position if the argument list changes.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Nothing, Nothing, value, "", 0, "", "", "", False, False)
                        SetValue = True
                    End If
                End If

                ' A value parameter matches none of the kinds below, so only the alarm-level kinds
                ' post this flag.
                If m_ParameterAlarm IsNot Nothing Then
                    ' Check if alarm parameter is enabled in datapoints
                    If isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmEnableWithTag") Then
                            ' The stored field is posted rather than value, so the post reflects
                            ' what the alarm object now holds.
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmEnableWithTag", m_ParameterAlarm.m_AlarmEnableWithTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmEnableWithTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmEnableWithTag", m_ParameterAlarm.m_AlarmEnableWithTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmEnableWithTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmEnableWithTag", m_ParameterAlarm.m_AlarmEnableWithTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmEnableWithTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmEnableWithTag", m_ParameterAlarm.m_AlarmEnableWithTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmEnableWithTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmEnableWithTag", m_ParameterAlarm.m_AlarmEnableWithTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmEnableWithTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmEnableWithTag", m_ParameterAlarm.m_AlarmEnableWithTag, m_CommonTime, True, 192)
                        End If
                    End If
                End If

                ' Reprocessing runs only on a change or on creation, so re-setting the same flag
                ' does not re-evaluate alarms. If m_ParentTag is Nothing, the resulting exception
                ' is caught and logged like any other.
                If SetValue Then m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                Exit Property
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: AlarmEnableWithTag: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-creation, posting and reprocessing pattern as AlarmEnableWithTag, but for a
    ''' string, whose default is "".
    ''' </summary>
    Public Property AlarmEnableTag As String
        Get
            ' "" is reported while no alarm object exists, matching what creation would store for
            ' this field.
            If m_ParameterAlarm Is Nothing Then Return ""
            Return m_ParameterAlarm.m_AlarmEnableTag
        End Get
        Set(value As String)
            Try
                Dim SetValue As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' VB string comparison treats Nothing and "" as equal, so replacing one with
                    ' the other is not counted as a change.
                    If m_ParameterAlarm.m_AlarmEnableTag <> value Then SetValue = True
                    m_ParameterAlarm.m_AlarmEnableTag = value
                Else
                    ' Only a non-empty value creates the alarm object, with value in the twentieth
                    ' argument. Both Nothing and "" compare equal to "" here and create nothing.
                    If value <> "" Then
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Nothing, Nothing, False, value, 0, "", "", "", False, False)
                        SetValue = True
                    End If
                End If

                If m_ParameterAlarm IsNot Nothing Then
                    ' Check if alarm parameter is enabled in datapoints
                    If isHighHighParam Then
                        ' Field names are posted exactly as written. HighHigh uses
                        ' HighHighAlarmEnableTag, while the other kinds use the form ending in
                        ' AlarmAlarmEnableTag. CheckForNeedsPosting receives the same name as the
                        ' post.
                        If CheckForNeedsPosting("HighHighAlarmEnableTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmEnableTag", m_ParameterAlarm.m_AlarmEnableTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmAlarmEnableTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmAlarmEnableTag", m_ParameterAlarm.m_AlarmEnableTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmAlarmEnableTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmAlarmEnableTag", m_ParameterAlarm.m_AlarmEnableTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmAlarmEnableTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmAlarmEnableTag", m_ParameterAlarm.m_AlarmEnableTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmAlarmEnableTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmAlarmEnableTag", m_ParameterAlarm.m_AlarmEnableTag, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmAlarmEnableTag") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmAlarmEnableTag", m_ParameterAlarm.m_AlarmEnableTag, m_CommonTime, True, 192)
                        End If
                    End If
                End If

                ' The new name is already stored and posted when ProcessAlarms runs.
                If SetValue Then m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                Exit Property
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: AlarmEnableTag: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Unlike its siblings, this setter posts nothing and writes no file. It only stores the flag,
    ''' creating the alarm object if needed, and reprocesses on change.
    ''' </summary>
    Public Property AlarmEnableWithTagOnFalse As Boolean
        Get
            ' False is the default while no alarm object exists.
            If m_ParameterAlarm Is Nothing Then Return False
            Return m_ParameterAlarm.m_AlarmEnableWithTagOnFalse
        End Get
        Set(value As Boolean)
            Try
                Dim SetValue As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    If m_ParameterAlarm.m_AlarmEnableWithTagOnFalse <> value Then SetValue = True
                    m_ParameterAlarm.m_AlarmEnableWithTagOnFalse = value
                Else
                    ' True creates the alarm object with value in the twenty-fifth argument. False
                    ' with no object is already the default and is ignored.
                    If value = True Then
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", 0, False, 0, 0, 0, 0, False, Nothing, Nothing, False, "", 0, "", "", "", value, False)
                        SetValue = True
                    End If
                End If

                If SetValue Then m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                Exit Property
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: AlarmEnableWithTagOnFalse: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' The daily time range group (this flag, the start hour, start minute and end hour) shares one
    ''' order of steps: store, post, write back for a file-sourced parameter, then reprocess on
    ''' change.
    ''' </summary>
    Public Property DailyTimeRangeDisable As Boolean
        Get
            ' With no alarm object the range reads as not disabled.
            If m_ParameterAlarm Is Nothing Then Return False
            Return m_ParameterAlarm.m_DailyTimeRangeDisable
        End Get
        Set(value As Boolean)
            Try
                Dim SetValue As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    If m_ParameterAlarm.m_DailyTimeRangeDisable <> value Then SetValue = True
                    m_ParameterAlarm.m_DailyTimeRangeDisable = value
                Else
                    If value = True Then
                        ' value goes in the eleventh argument. The start hour, start minute and
                        ' end hour setters use the twelfth, thirteenth and fourteenth.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", 0, value, 0, 0, 0, 0, False, Nothing, Nothing, False, "", 0, "", "", "", False, False)
                        SetValue = True
                    End If
                End If

                If m_ParameterAlarm IsNot Nothing Then
                    ' Check if alarm parameter is enabled in datapoints
                    If isValueParam Then
                        ' Unlike the enable-with-tag settings, a value parameter also posts the
                        ' daily range fields, using the "Alarms" prefix instead of an alarm-kind
                        ' prefix.
                        If CheckForNeedsPosting("AlarmsDailyTimeRangeDisable") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.AlarmsDailyTimeRangeDisable", m_ParameterAlarm.m_DailyTimeRangeDisable, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmDailyTimeRangeDisable") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmDailyTimeRangeDisable", m_ParameterAlarm.m_DailyTimeRangeDisable, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmDailyTimeRangeDisable") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmDailyTimeRangeDisable", m_ParameterAlarm.m_DailyTimeRangeDisable, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmDailyTimeRangeDisable") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmDailyTimeRangeDisable", m_ParameterAlarm.m_DailyTimeRangeDisable, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmDailyTimeRangeDisable") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmDailyTimeRangeDisable", m_ParameterAlarm.m_DailyTimeRangeDisable, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmDailyTimeRangeDisable") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmDailyTimeRangeDisable", m_ParameterAlarm.m_DailyTimeRangeDisable, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmDailyTimeRangeDisable") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmDailyTimeRangeDisable", m_ParameterAlarm.m_DailyTimeRangeDisable, m_CommonTime, True, 192)
                        End If
                    End If
                End If

                ' Data from a file?
                If m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                    ' For a parameter sourced from a binary, text or XML file, the value is
                    ' written back under the property's own name even when unchanged. The value
                    ' passed is the argument, not the stored field, and both are equal at this
                    ' point. An exception here skips ProcessAlarms by jumping to the Catch.
                    UpdateFileValueFromParameter(value, m_CommonTime, "DailyTimeRangeDisable", True)
                End If

                ' Reprocessing comes last so the stored flag, the posted value and any file copy
                ' are already in place when alarms are re-evaluated.
                If SetValue Then m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                Exit Property
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: DailyTimeRangeDisable: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' An integer hour stored on the alarm object, with 0 as the default while no object exists.
    ''' </summary>
    Public Property DailyTimeRangeDisableStartHour As Integer
        Get
            If m_ParameterAlarm Is Nothing Then Return 0
            Return m_ParameterAlarm.m_DailyTimeRangeDisableStartHour
        End Get
        Set(value As Integer)
            Try
                Dim SetValue As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' No range check is made here: any integer, such as 25 or -1, is stored,
                    ' posted and written back as given.
                    If m_ParameterAlarm.m_DailyTimeRangeDisableStartHour <> value Then SetValue = True
                    m_ParameterAlarm.m_DailyTimeRangeDisableStartHour = value
                Else
                    ' Worked example: with no alarm object, setting 7 creates one with 7 in the
                    ' twelfth argument, marks a change and runs ProcessAlarms. Setting 0 leaves
                    ' m_ParameterAlarm as Nothing, and the getter keeps returning 0.
                    If value <> 0 Then
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", 0, False, value, 0, 0, 0, False, Nothing, Nothing, False, "", 0, "", "", "", False, False)
                        SetValue = True
                    End If
                End If

                If m_ParameterAlarm IsNot Nothing Then
                    ' Check if alarm parameter is enabled in datapoints
                    If isValueParam Then
                        If CheckForNeedsPosting("AlarmsDailyTimeRangeDisableStartHour") Then
                            ' A value parameter posts this as
                            ' AlarmsDailyTimeRangeDisableStartHour. Alarm-level kinds prefix their
                            ' own kind name instead.
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.AlarmsDailyTimeRangeDisableStartHour", m_ParameterAlarm.m_DailyTimeRangeDisableStartHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmDailyTimeRangeDisableStartHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmDailyTimeRangeDisableStartHour", m_ParameterAlarm.m_DailyTimeRangeDisableStartHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmDailyTimeRangeDisableStartHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmDailyTimeRangeDisableStartHour", m_ParameterAlarm.m_DailyTimeRangeDisableStartHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmDailyTimeRangeDisableStartHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmDailyTimeRangeDisableStartHour", m_ParameterAlarm.m_DailyTimeRangeDisableStartHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmDailyTimeRangeDisableStartHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmDailyTimeRangeDisableStartHour", m_ParameterAlarm.m_DailyTimeRangeDisableStartHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmDailyTimeRangeDisableStartHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmDailyTimeRangeDisableStartHour", m_ParameterAlarm.m_DailyTimeRangeDisableStartHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmDailyTimeRangeDisableStartHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmDailyTimeRangeDisableStartHour", m_ParameterAlarm.m_DailyTimeRangeDisableStartHour, m_CommonTime, True, 192)
                        End If
                    End If
                End If

                ' Data from a file?
                If m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                    ' Written back under the property's own name, the same way the sibling setters
                    ' name their file fields.
                    UpdateFileValueFromParameter(value, m_CommonTime, "DailyTimeRangeDisableStartHour", True)
                End If

                ' Setting the same hour twice still posts and writes the file both times, but only
                ' the first call, which changed the value, reprocesses alarms.
                If SetValue Then m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                Exit Property
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: DailyTimeRangeDisableStartHour: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same steps as the start hour, with value in the thirteenth constructor argument and
    ''' StartMinute in each field name.
    ''' </summary>
    Public Property DailyTimeRangeDisableStartMinute As Integer
        Get
            If m_ParameterAlarm Is Nothing Then Return 0
            Return m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute
        End Get
        Set(value As Integer)
            Try
                Dim SetValue As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' No check keeps the minute within 0 to 59. The value is stored and published
                    ' as given.
                    If m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute <> value Then SetValue = True
                    m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute = value
                Else
                    ' As with the hours, 0 is the default, so setting 0 with no alarm object
                    ' creates nothing and triggers no reprocessing.
                    If value <> 0 Then
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", 0, False, 0, value, 0, 0, False, Nothing, Nothing, False, "", 0, "", "", "", False, False)
                        SetValue = True
                    End If
                End If

                If m_ParameterAlarm IsNot Nothing Then
                    ' Check if alarm parameter is enabled in datapoints
                    If isValueParam Then
                        If CheckForNeedsPosting("AlarmsDailyTimeRangeDisableStartMinute") Then
                            ' A value parameter posts under the Alarms prefix, matching the flag
                            ' and start hour fields.
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.AlarmsDailyTimeRangeDisableStartMinute", m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmDailyTimeRangeDisableStartMinute") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmDailyTimeRangeDisableStartMinute", m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmDailyTimeRangeDisableStartMinute") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmDailyTimeRangeDisableStartMinute", m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmDailyTimeRangeDisableStartMinute") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmDailyTimeRangeDisableStartMinute", m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmDailyTimeRangeDisableStartMinute") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmDailyTimeRangeDisableStartMinute", m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmDailyTimeRangeDisableStartMinute") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmDailyTimeRangeDisableStartMinute", m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmDailyTimeRangeDisableStartMinute") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmDailyTimeRangeDisableStartMinute", m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute, m_CommonTime, True, 192)
                        End If
                    End If
                End If

                ' Data from a file?
                If m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                    ' File-sourced parameters get the minute written back under the field name
                    ' "DailyTimeRangeDisableStartMinute".
                    UpdateFileValueFromParameter(value, m_CommonTime, "DailyTimeRangeDisableStartMinute", True)
                End If

                ' ProcessAlarms receives m_CommonTime, the same time that was passed to the posts
                ' and to the file write above.
                If SetValue Then m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                Exit Property
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: DailyTimeRangeDisableStartMinute: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' End hour follows the same pattern, with value in the fourteenth constructor argument and
    ''' EndHour in each field name.
    ''' </summary>
    Public Property DailyTimeRangeDisableEndHour As Integer
        Get
            If m_ParameterAlarm Is Nothing Then Return 0
            Return m_ParameterAlarm.m_DailyTimeRangeDisableEndHour
        End Get
        Set(value As Integer)
            Try
                Dim SetValue As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' No ordering is enforced between start and end. An end hour below the start
                    ' hour is stored as given.
                    If m_ParameterAlarm.m_DailyTimeRangeDisableEndHour <> value Then SetValue = True
                    m_ParameterAlarm.m_DailyTimeRangeDisableEndHour = value
                Else
                    If value <> 0 Then
                        ' Example: with no alarm object, setting 18 creates one holding 18 and
                        ' reprocesses. Setting 18 again finds no change, so it only posts and
                        ' writes the file.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", 0, False, 0, 0, value, 0, False, Nothing, Nothing, False, "", 0, "", "", "", False, False)
                        SetValue = True
                    End If
                End If

                If m_ParameterAlarm IsNot Nothing Then
                    ' Check if alarm parameter is enabled in datapoints
                    If isValueParam Then
                        If CheckForNeedsPosting("AlarmsDailyTimeRangeDisableEndHour") Then
                            ' Posted only if an alarm object exists, which after the branch above
                            ' means the value was non-zero or the object already existed.
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.AlarmsDailyTimeRangeDisableEndHour", m_ParameterAlarm.m_DailyTimeRangeDisableEndHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighHighParam Then
                        If CheckForNeedsPosting("HighHighAlarmDailyTimeRangeDisableEndHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighHighAlarmDailyTimeRangeDisableEndHour", m_ParameterAlarm.m_DailyTimeRangeDisableEndHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isHighParam Then
                        If CheckForNeedsPosting("HighAlarmDailyTimeRangeDisableEndHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.HighAlarmDailyTimeRangeDisableEndHour", m_ParameterAlarm.m_DailyTimeRangeDisableEndHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowParam Then
                        If CheckForNeedsPosting("LowAlarmDailyTimeRangeDisableEndHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowAlarmDailyTimeRangeDisableEndHour", m_ParameterAlarm.m_DailyTimeRangeDisableEndHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isLowLowParam Then
                        If CheckForNeedsPosting("LowLowAlarmDailyTimeRangeDisableEndHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.LowLowAlarmDailyTimeRangeDisableEndHour", m_ParameterAlarm.m_DailyTimeRangeDisableEndHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isDigitalParam Then
                        If CheckForNeedsPosting("DigitalAlarmDailyTimeRangeDisableEndHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.DigitalAlarmDailyTimeRangeDisableEndHour", m_ParameterAlarm.m_DailyTimeRangeDisableEndHour, m_CommonTime, True, 192)
                        End If
                    ElseIf isROCParam Then
                        If CheckForNeedsPosting("ROCAlarmDailyTimeRangeDisableEndHour") Then
                            FENREVELClientTags.UpdateClientTagData($"{m_FullTagPath}.ROCAlarmDailyTimeRangeDisableEndHour", m_ParameterAlarm.m_DailyTimeRangeDisableEndHour, m_CommonTime, True, 192)
                        End If
                    End If
                End If

                ' Data from a file?
                If m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
                    ' The file write uses the same condition as the other daily range setters, so
                    ' all four fields stay in step in a file-sourced parameter.
                    UpdateFileValueFromParameter(value, m_CommonTime, "DailyTimeRangeDisableEndHour", True)
                End If

                ' On a change, alarms are re-evaluated with the new end hour already stored on the
                ' alarm object.
                If SetValue Then m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                Exit Property
            Catch ex As Exception
                ' The log message names the property, so failures from the different setters can
                ' be told apart.
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassParameter: DailyTimeRangeDisableEndHour: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
#End Region

End Class
