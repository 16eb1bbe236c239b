' Exposes per-parameter alarm settings for a daily time window and a date range, plus read-only
' times and last-enable flags. Each getter reads from m_ParameterAlarm and returns a default (0,
' False or Date.MinValue) when no alarm object exists. Each setter follows one path: store the
' value, building m_ParameterAlarm only for a non-default value; post to a client tag chosen by
' the family flag; write file-based sources; then call m_ParentTag.ProcessAlarms when the stored
' value changed. The posts, the file write and ProcessAlarms all use the shared m_CommonTime, and
' m_FullTagPath supplies the tag prefix.
Imports System.Runtime.Serialization

Partial Class ClassParameter
    Implements ISerializable

#Region "Class Variables"

#End Region ' Class Variables

#Region "Class Properties"


    ''' <summary>
    ''' Minute at which the daily suppression window ends. Like the other setters here, a set posts
    ''' to clients, writes file sources and re-evaluates alarms only on a change.
    ''' </summary>
    Public Property DailyTimeRangeDisableEndMinute As Integer
        Get
            ' The getter never builds an alarm object. Reading a parameter with no alarm object
            ' leaves m_ParameterAlarm as Nothing and yields 0, the same value the setter declines
            ' to create an object for.
            Dim ReturnValue As Integer

            If m_ParameterAlarm Is Nothing Then
                ReturnValue = 0
            Else
                ReturnValue = m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute
            End If

            ' Assigning to the property name sets the value the Get returns.
            DailyTimeRangeDisableEndMinute = ReturnValue
        End Get
        Set(value As Integer)

            ' Example: the object holds 30 and 45 is set. The change is marked, 45 is stored, 45
            ' is posted to the family's tag, file sources get 45, then alarms are re-evaluated.
            ' Setting 45 again repeats the post and the file write but skips the re-evaluation.
            Try
                ' This is True only when the stored value actually changes or the alarm object is
                ' created here, and only then are alarms re-evaluated. Setting the same value
                ' again still posts to clients and writes file sources but skips the alarm pass.
                Dim UpdateDatabase As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' The comparison must come before the assignment below. After the assignment
                    ' the two sides would always be equal, so UpdateDatabase would never be set
                    ' and ProcessAlarms would never run for an existing object.
                    If Not (m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute = value) Then
                        UpdateDatabase = True
                    End If
                    ' The value is written even when equal, which leaves the stored field
                    ' unchanged in that case.
                    m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute = value
                Else
                    ' Integer to Boolean conversion makes any nonzero minute True. A zero sent to
                    ' a parameter with no alarm object therefore creates nothing, which matches
                    ' the getter's default of 0.
                    If value Then
                        ' Every other argument is a default, and the new value goes in the slot
                        ' for this setting. The matching constructor calls in the other setters
                        ' follow the same pattern.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0.0, False, "", "", 0, False, 0, 0, 0, value, False, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, False)
                        UpdateDatabase = True
                    End If
                End If

                ' This posts the stored value rather than the argument. It posts whether or not
                ' the value changed, but only once an alarm object exists.
                If m_ParameterAlarm IsNot Nothing Then
                    ' Only the first family flag that is True picks a tag, so one set posts at
                    ' most one tag. If no flag is True nothing is posted, but the file write and
                    ' the alarm re-evaluation below still run.
                    If isValueParam Then

                        ' Each post is gated by CheckForNeedsPosting on its own tag name. The
                        ' value parameter uses the "Alarms" prefix, and the others use their alarm
                        ' type name followed by "Alarm".
                        If CheckForNeedsPosting("AlarmsDailyTimeRangeDisableEndMinute") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".AlarmsDailyTimeRangeDisableEndMinute", m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute, m_CommonTime, True, 192)
                    ElseIf isHighHighParam Then

                        ' Every successful post in these setters passes True and 192 as the last
                        ' two arguments. Only the tag suffix and the value differ between
                        ' branches.
                        If CheckForNeedsPosting("HighHighAlarmDailyTimeRangeDisableEndMinute") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDailyTimeRangeDisableEndMinute", m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute, m_CommonTime, True, 192)
                    ElseIf isHighParam Then

                        If CheckForNeedsPosting("HighAlarmDailyTimeRangeDisableEndMinute") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDailyTimeRangeDisableEndMinute", m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute, m_CommonTime, True, 192)
                    ElseIf isLowParam Then

                        If CheckForNeedsPosting("LowAlarmDailyTimeRangeDisableEndMinute") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDailyTimeRangeDisableEndMinute", m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute, m_CommonTime, True, 192)
                    ElseIf isLowLowParam Then

                        If CheckForNeedsPosting("LowLowAlarmDailyTimeRangeDisableEndMinute") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDailyTimeRangeDisableEndMinute", m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute, m_CommonTime, True, 192)
                    ElseIf isDigitalParam Then

                        If CheckForNeedsPosting("DigitalAlarmDailyTimeRangeDisableEndMinute") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDailyTimeRangeDisableEndMinute", m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute, m_CommonTime, True, 192)
                    ElseIf isROCParam Then

                        ' The rate-of-change branch is checked last, so it is reached only when
                        ' the value, high, low and digital flags are all False.
                        If CheckForNeedsPosting("ROCAlarmDailyTimeRangeDisableEndMinute") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDailyTimeRangeDisableEndMinute", m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute, m_CommonTime, True, 192)
                    End If
                End If
                ' This runs outside the alarm-object check, so file-based sources receive the
                ' argument even when it was unchanged or was a default that was never stored.
                If (m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                    ' The key passed here is the bare property name without a family prefix. A
                    ' file source therefore gets the same key whichever family flag the parameter
                    ' has, unlike the client tags.
                    UpdateFileValueFromParameter(value, m_CommonTime, "DailyTimeRangeDisableEndMinute", True)
                End If
                ' Posting and the file write both happen before this, so they already carry the
                ' new setting when ProcessAlarms runs.
                If UpdateDatabase Then
                    ' ProcessAlarms receives the same m_CommonTime that was used for the posts and
                    ' the file write.
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If
            Catch ex As Exception
                ' Every failure is swallowed here, including one in ProcessAlarms, so the caller
                ' never sees an exception. It is logged only when m_LogErrors is set. A failure
                ' after the assignment leaves the new value stored without the later posts, file
                ' write or re-evaluation.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: DailyTimeRangeDisableEndMinute: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' This is not a time kept for the date range; it returns the shared m_CommonTime.
    ''' </summary>
    Public ReadOnly Property DateRangeDisableTime As Date
        Get
            ' The value changes whenever m_CommonTime changes, independent of the date range
            ' settings below.
            Return m_CommonTime
        End Get
    End Property

    ''' <summary>
    ''' Turns date-range suppression on or off. It uses the same post, file write and re-evaluation
    ''' flow as the daily end minute.
    ''' </summary>
    Public Property DateRangeDisable As Boolean
        Get
            Dim ReturnValue As Boolean

            ' With no alarm object the flag reads False, the same value that a set of False leaves
            ' uncreated.
            If m_ParameterAlarm Is Nothing Then
                ReturnValue = False
            Else
                ReturnValue = m_ParameterAlarm.m_DateRangeDisable
            End If

            DateRangeDisable = ReturnValue
        End Get
        Set(value As Boolean)

            ' Example: with no alarm object, setting True builds one holding True, posts True and
            ' re-evaluates alarms. Setting False stores and posts nothing and skips the
            ' re-evaluation, but file sources still receive False.
            Try
                Dim UpdateDatabase As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' As in the minute setter, the change test runs before the store so that a
                    ' real toggle triggers ProcessAlarms.
                    If Not (m_ParameterAlarm.m_DateRangeDisable = value) Then
                        UpdateDatabase = True
                    End If
                    m_ParameterAlarm.m_DateRangeDisable = value
                Else
                    ' False on a parameter with no alarm object creates nothing, which matches the
                    ' getter's default.
                    If value Then
                        ' An object is built only when none exists, so the defaulted arguments
                        ' never overwrite settings already stored. Here value sits one slot after
                        ' the daily end minute's position.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0.0, False, "", "", 0, False, 0, 0, 0, 0, value, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, False)
                        UpdateDatabase = True
                    End If
                End If

                ' The Boolean is read back from the object, so the post matches what the getter
                ' will return.
                If m_ParameterAlarm IsNot Nothing Then
                    If isValueParam Then

                        If CheckForNeedsPosting("AlarmsDateRangeDisable") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".AlarmsDateRangeDisable", m_ParameterAlarm.m_DateRangeDisable, m_CommonTime, True, 192)
                    ElseIf isHighHighParam Then

                        If CheckForNeedsPosting("HighHighAlarmDateRangeDisable") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDateRangeDisable", m_ParameterAlarm.m_DateRangeDisable, m_CommonTime, True, 192)
                    ElseIf isHighParam Then

                        If CheckForNeedsPosting("HighAlarmDateRangeDisable") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDateRangeDisable", m_ParameterAlarm.m_DateRangeDisable, m_CommonTime, True, 192)
                    ElseIf isLowParam Then

                        If CheckForNeedsPosting("LowAlarmDateRangeDisable") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDateRangeDisable", m_ParameterAlarm.m_DateRangeDisable, m_CommonTime, True, 192)
                    ElseIf isLowLowParam Then

                        If CheckForNeedsPosting("LowLowAlarmDateRangeDisable") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDateRangeDisable", m_ParameterAlarm.m_DateRangeDisable, m_CommonTime, True, 192)
                    ElseIf isDigitalParam Then

                        If CheckForNeedsPosting("DigitalAlarmDateRangeDisable") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDateRangeDisable", m_ParameterAlarm.m_DateRangeDisable, m_CommonTime, True, 192)
                    ElseIf isROCParam Then

                        If CheckForNeedsPosting("ROCAlarmDateRangeDisable") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDateRangeDisable", m_ParameterAlarm.m_DateRangeDisable, m_CommonTime, True, 192)
                    End If
                End If
                ' The file write receives the argument itself, so for a False on a parameter with
                ' no alarm object the file is written while nothing is kept in memory.
                If (m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                    UpdateFileValueFromParameter(value, m_CommonTime, "DateRangeDisable", True)
                End If
                If UpdateDatabase Then
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If
            Catch ex As Exception
                ' Each setter logs with its own property name in the message, so a logged failure
                ' can be traced to the setter that raised it.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: DateRangeDisable: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Start of the suppression date range. Besides the Date tag, each alarm family also gets a
    ''' String tag holding a text form of the value.
    ''' </summary>
    Public Property DateRangeDisableStart As Date
        Get
            Dim ReturnValue As Date

            ' Date.MinValue is returned both when there is no alarm object and when one stores
            ' Date.MinValue, so a caller cannot tell those cases apart from this getter.
            If m_ParameterAlarm Is Nothing Then
                ReturnValue = Date.MinValue
            Else
                ReturnValue = m_ParameterAlarm.m_DateRangeDisableStart
            End If

            DateRangeDisableStart = ReturnValue
        End Get
        Set(value As Date)

            ' Example: the object holds Date.MinValue and a real date is set. The change is marked
            ' and stored, the Date tag and the String tag are each posted if their checks pass,
            ' file sources get the date, and alarms are re-evaluated.
            Try
                Dim UpdateDatabase As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' Date equality compares ticks only, so a value with the same clock time but a
                    ' different Kind counts as unchanged and does not trigger ProcessAlarms.
                    If Not (m_ParameterAlarm.m_DateRangeDisableStart = value) Then
                        UpdateDatabase = True
                    End If
                    m_ParameterAlarm.m_DateRangeDisableStart = value
                Else
                    ' Date.MinValue counts as unset. It creates no alarm object and is also what
                    ' the getter returns when none exists.
                    If Not (value = Date.MinValue) Then
                        ' The start goes in the first of the two Date slots and the end slot stays
                        ' Date.MinValue, which the end getter then reports.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0.0, False, "", "", 0, False, 0, 0, 0, 0, False, value, Date.MinValue, False, "", 0, "", "", "", False, False)
                        UpdateDatabase = True
                    End If
                End If

                If m_ParameterAlarm IsNot Nothing Then
                    If isValueParam Then

                        ' The Date tag carries the stored Date unchanged. Only the String tag
                        ' below converts it to text.
                        If CheckForNeedsPosting("AlarmsDateRangeDisableStart") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".AlarmsDateRangeDisableStart", m_ParameterAlarm.m_DateRangeDisableStart, m_CommonTime, True, 192)
                        ' The String tag is checked and posted separately from the Date tag, so
                        ' either one can be posted without the other.
                        If CheckForNeedsPosting("AlarmsDateRangeDisableStartString") Then
                            Try
                                ' The short date follows the current culture and the time is
                                ' 24-hour, so 2:05:09 PM becomes the short date followed by "
                                ' 14:05:09".
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableStart.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableStart.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".AlarmsDateRangeDisableStartString", StringValue, m_CommonTime, True, 192)
                            Catch
                                ' A formatting failure posts Nothing with the flag False instead
                                ' of escaping to the outer handler. The file write and alarm
                                ' re-evaluation below still run.
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".AlarmsDateRangeDisableStartString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isHighHighParam Then

                        If CheckForNeedsPosting("HighHighAlarmDateRangeDisableStart") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDateRangeDisableStart", m_ParameterAlarm.m_DateRangeDisableStart, m_CommonTime, True, 192)
                        ' Each family repeats the value family's pair of posts, differing only in
                        ' the tag prefix.
                        If CheckForNeedsPosting("HighHighAlarmDateRangeDisableStartString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableStart.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableStart.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDateRangeDisableStartString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDateRangeDisableStartString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isHighParam Then

                        If CheckForNeedsPosting("HighAlarmDateRangeDisableStart") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDateRangeDisableStart", m_ParameterAlarm.m_DateRangeDisableStart, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("HighAlarmDateRangeDisableStartString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableStart.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableStart.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDateRangeDisableStartString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDateRangeDisableStartString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isLowParam Then

                        If CheckForNeedsPosting("LowAlarmDateRangeDisableStart") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDateRangeDisableStart", m_ParameterAlarm.m_DateRangeDisableStart, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("LowAlarmDateRangeDisableStartString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableStart.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableStart.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDateRangeDisableStartString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDateRangeDisableStartString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isLowLowParam Then

                        If CheckForNeedsPosting("LowLowAlarmDateRangeDisableStart") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDateRangeDisableStart", m_ParameterAlarm.m_DateRangeDisableStart, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("LowLowAlarmDateRangeDisableStartString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableStart.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableStart.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDateRangeDisableStartString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDateRangeDisableStartString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isDigitalParam Then

                        If CheckForNeedsPosting("DigitalAlarmDateRangeDisableStart") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDateRangeDisableStart", m_ParameterAlarm.m_DateRangeDisableStart, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("DigitalAlarmDateRangeDisableStartString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableStart.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableStart.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDateRangeDisableStartString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDateRangeDisableStartString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isROCParam Then

                        ' As in the other setters, only one family branch runs per call, so a set
                        ' posts at most one Date tag and one String tag.
                        If CheckForNeedsPosting("ROCAlarmDateRangeDisableStart") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDateRangeDisableStart", m_ParameterAlarm.m_DateRangeDisableStart, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("ROCAlarmDateRangeDisableStartString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableStart.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableStart.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDateRangeDisableStartString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDateRangeDisableStartString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    End If
                End If
                If (m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                    ' File sources receive the Date argument, not the text form posted to the
                    ' String tag.
                    UpdateFileValueFromParameter(value, m_CommonTime, "DateRangeDisableStart", True)
                End If
                ' Start and end are separate setters, so setting both in turn can run
                ' ProcessAlarms twice, once after each change.
                If UpdateDatabase Then
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: DateRangeDisableStart: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' End of the suppression date range. It is handled exactly like the start, including the
    ''' String tag.
    ''' </summary>
    Public Property DateRangeDisableEnd As Date
        Get
            Dim ReturnValue As Date

            ' This default mirrors the start getter, so an unset end and an end stored as
            ' Date.MinValue read the same.
            If m_ParameterAlarm Is Nothing Then
                ReturnValue = Date.MinValue
            Else
                ReturnValue = m_ParameterAlarm.m_DateRangeDisableEnd
            End If

            DateRangeDisableEnd = ReturnValue
        End Get
        Set(value As Date)

            ' Neither this setter nor the start setter compares start with end, so an end earlier
            ' than the start is stored and posted as given.
            Try
                Dim UpdateDatabase As Boolean = False
                If m_ParameterAlarm IsNot Nothing Then
                    ' The change is tested before the store, as in the start setter, so only a
                    ' real change re-evaluates alarms.
                    If Not (m_ParameterAlarm.m_DateRangeDisableEnd = value) Then
                        UpdateDatabase = True
                    End If
                    m_ParameterAlarm.m_DateRangeDisableEnd = value
                Else
                    ' As with the start, Date.MinValue creates no alarm object.
                    If Not (value = Date.MinValue) Then
                        ' The end goes in the second Date slot and the start slot stays
                        ' Date.MinValue.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0.0, False, "", "", 0, False, 0, 0, 0, 0, False, Date.MinValue, value, False, "", 0, "", "", "", False, False)
                        UpdateDatabase = True
                    End If
                End If

                ' The posts below read the end back from the alarm object, matching what the
                ' getter returns.
                If m_ParameterAlarm IsNot Nothing Then
                    If isValueParam Then

                        If CheckForNeedsPosting("AlarmsDateRangeDisableEnd") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".AlarmsDateRangeDisableEnd", m_ParameterAlarm.m_DateRangeDisableEnd, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("AlarmsDateRangeDisableEndString") Then
                            Try
                                ' Uses the same text format as the start string.
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableEnd.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableEnd.ToString("HH:mm:ss")
                                ' The short-date part depends on the current culture, so two
                                ' machines with different cultures can post different text for the
                                ' same stored end.
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".AlarmsDateRangeDisableEndString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".AlarmsDateRangeDisableEndString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isHighHighParam Then

                        If CheckForNeedsPosting("HighHighAlarmDateRangeDisableEnd") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDateRangeDisableEnd", m_ParameterAlarm.m_DateRangeDisableEnd, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("HighHighAlarmDateRangeDisableEndString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableEnd.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableEnd.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDateRangeDisableEndString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDateRangeDisableEndString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isHighParam Then

                        If CheckForNeedsPosting("HighAlarmDateRangeDisableEnd") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDateRangeDisableEnd", m_ParameterAlarm.m_DateRangeDisableEnd, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("HighAlarmDateRangeDisableEndString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableEnd.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableEnd.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDateRangeDisableEndString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDateRangeDisableEndString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isLowParam Then

                        If CheckForNeedsPosting("LowAlarmDateRangeDisableEnd") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDateRangeDisableEnd", m_ParameterAlarm.m_DateRangeDisableEnd, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("LowAlarmDateRangeDisableEndString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableEnd.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableEnd.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDateRangeDisableEndString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDateRangeDisableEndString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isLowLowParam Then

                        If CheckForNeedsPosting("LowLowAlarmDateRangeDisableEnd") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDateRangeDisableEnd", m_ParameterAlarm.m_DateRangeDisableEnd, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("LowLowAlarmDateRangeDisableEndString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableEnd.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableEnd.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDateRangeDisableEndString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDateRangeDisableEndString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isDigitalParam Then

                        If CheckForNeedsPosting("DigitalAlarmDateRangeDisableEnd") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDateRangeDisableEnd", m_ParameterAlarm.m_DateRangeDisableEnd, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("DigitalAlarmDateRangeDisableEndString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableEnd.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableEnd.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDateRangeDisableEndString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDateRangeDisableEndString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    ElseIf isROCParam Then

                        ' As with the start, the rate-of-change family is the last one checked.
                        If CheckForNeedsPosting("ROCAlarmDateRangeDisableEnd") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDateRangeDisableEnd", m_ParameterAlarm.m_DateRangeDisableEnd, m_CommonTime, True, 192)
                        If CheckForNeedsPosting("ROCAlarmDateRangeDisableEndString") Then
                            Try
                                Dim StringValue As String = m_ParameterAlarm.m_DateRangeDisableEnd.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableEnd.ToString("HH:mm:ss")
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDateRangeDisableEndString", StringValue, m_CommonTime, True, 192)
                            Catch
                                OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDateRangeDisableEndString", Nothing, m_CommonTime, False, 192)
                            End Try
                        End If
                    End If
                End If
                If (m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) Then
                    ' The key is the bare name "DateRangeDisableEnd", shared by every family.
                    UpdateFileValueFromParameter(value, m_CommonTime, "DateRangeDisableEnd", True)
                End If
                ' ProcessAlarms runs only after the posts and the file write, so whatever it reads
                ' already carries the new end.
                If UpdateDatabase Then
                    m_ParentTag.ProcessAlarms(m_CommonTime, "", False)
                End If
            Catch ex As Exception
                ' A failure before the store leaves the old end in place. A failure after it
                ' leaves the new end stored but not posted or re-evaluated.
                If OASLogs.m_LogErrors Then OASLogs.LogError("ClassParameter: DateRangeDisableEnd: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Returns the shared m_CommonTime, the same value as DateRangeDisableTime.
    ''' </summary>
    Public ReadOnly Property AlarmEnableTime As Date
        Get
            ' Both this property and DateRangeDisableTime return m_CommonTime, so they always
            ' agree with each other and with the timestamp the setters pass to their posts.
            Return m_CommonTime
        End Get
    End Property

    ''' <summary>
    ''' Read-only here. It is False when the parameter has no alarm object.
    ''' </summary>
    Public ReadOnly Property LastAlarmEnableWithTagSet As Boolean
        Get
            Dim ReturnValue As Boolean

            ' There is no setter here, so this value changes only through the alarm object's own
            ' field.
            If m_ParameterAlarm Is Nothing Then
                ReturnValue = False
            Else
                ReturnValue = m_ParameterAlarm.m_LastAlarmEnableWithTagSet
            End If

            LastAlarmEnableWithTagSet = ReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Read-only here. It is False when the parameter has no alarm object, independent of
    ''' LastAlarmEnableWithTagSet.
    ''' </summary>
    Public ReadOnly Property LastAlarmEnableWithTag As Boolean
        Get
            Dim ReturnValue As Boolean

            ' This is read from a separate field on the alarm object, so it can differ from
            ' LastAlarmEnableWithTagSet whenever an alarm object exists.
            If m_ParameterAlarm Is Nothing Then
                ReturnValue = False
            Else
                ReturnValue = m_ParameterAlarm.m_LastAlarmEnableWithTag
            End If

            LastAlarmEnableWithTag = ReturnValue
        End Get
    End Property

#End Region


End Class
