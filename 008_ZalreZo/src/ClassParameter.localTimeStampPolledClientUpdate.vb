' Publishes a parameter's most recent poll time to client tags whose names extend m_FullTagPath.
' The sub reads three pieces of class state: the role flags, m_FullTagPath and
' m_LastTimeStampPolled. Callers must therefore set the poll time before calling it. Inside the
' chosen branch, each of four derived forms takes the same two steps. CheckForNeedsPosting is
' called with the bare suffix, then FENREVELClientTags.UpdateClientTagData with the full name, the
' derived value, the raw timestamp, True and 192. The four forms are the DateTime itself, a
' display string, its tick count and seconds since FENREVELTime.dt1970.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json.Linq
Imports BrateRa

Partial Class ClassParameter
    Implements ISerializable

    ''' <summary>
    ''' Publishes the last poll time in four forms under names that depend on which single flag
    ''' is set. The flags are tested in a fixed order, value first and rate of change last, so
    ''' only the first true flag publishes. If no flag is set, nothing is sent.
    ''' </summary>
    Private Sub localTimeStampPolledClientUpdate()
        ' The flags are compared one at a time. When isValueParam is True, every alarm-limit
        ' branch below is skipped for this call, so alarm-form tags appear only for instances
        ' whose value flag is False.
        If isValueParam = True Then
            ' Each form is checked on its own, so clients may receive any subset of the four.
            ' The name checked must match the suffix appended to m_FullTagPath, or a
            ' subscribed form is never sent.
            If CheckForNeedsPosting("TimestampPolled") = True Then
                ' The DateTime is sent unchanged, with the same value as the third argument, so
                ' this tag's value and its timestamp are identical.
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TimestampPolled", m_LastTimeStampPolled, m_LastTimeStampPolled, True, 192)
            End If
            ' A poll at 14:05:09.750 gives a string ending in " 14:05:09". Because HH is used, 2
            ' p.m. shows as 14, never 02, and one space always separates the date and time parts.
            If CheckForNeedsPosting("TimestampPolledString") = True Then
                ' The date part follows the current culture. The time part is 24-hour with
                ' whole seconds, so fractions of a second are dropped.
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TimestampPolledString", m_LastTimeStampPolled.ToShortDateString & " " & m_LastTimeStampPolled.ToString("HH:mm:ss"), m_LastTimeStampPolled, True, 192)
            End If
            ' Ticks is a Long and keeps the fraction of a second that the string form drops. Two
            ' polls in the same second therefore still publish different tick values if they are
            ' at least 100 nanoseconds apart.
            If CheckForNeedsPosting("TimestampPolledTicks") = True Then
                ' Ticks are 100-nanosecond intervals since 0001-01-01. For example, 00:00:01
                ' on that day is 10,000,000.
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TimestampPolledTicks", m_LastTimeStampPolled.Ticks, m_LastTimeStampPolled, True, 192)
            End If
            ' Subtract returns a negative TimeSpan for a poll earlier than FENREVELTime.dt1970, so
            ' this form can be negative.
            If CheckForNeedsPosting("TimestampPolledUNIX") = True Then
                ' TotalSeconds is a Double and keeps fractions, so a poll 90.5 seconds after
                ' FENREVELTime.dt1970 publishes 90.5. Subtract ignores DateTime.Kind, so both
                ' values must share one time basis for the result to hold.
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TimestampPolledUNIX", m_LastTimeStampPolled.Subtract(FENREVELTime.dt1970).TotalSeconds, m_LastTimeStampPolled, True, 192)
            End If
        ElseIf isHighHighParam = True Then
            ' Alarm-limit parameters publish the same four forms, with the limit name and
            ' "Alarm" placed before "TimestampPolled".
            If CheckForNeedsPosting("HighHighAlarmTimestampPolled") = True Then
                ' The HighHigh blocks mirror the value branch with only the tag suffix changed. So
                ' do the High, Low, LowLow, Digital and ROC branches. A change to any form's
                ' formatting or arguments has to be repeated in all seven branches to keep them
                ' alike.
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimestampPolled", m_LastTimeStampPolled, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("HighHighAlarmTimestampPolledString") = True Then
                ' Same display string as the value branch: a culture-dependent short date, one
                ' space, then HH:mm:ss.
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimestampPolledString", m_LastTimeStampPolled.ToShortDateString & " " & m_LastTimeStampPolled.ToString("HH:mm:ss"), m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("HighHighAlarmTimestampPolledTicks") = True Then
                ' Tick count as a Long, matching the value branch's ticks form.
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimestampPolledTicks", m_LastTimeStampPolled.Ticks, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("HighHighAlarmTimestampPolledUNIX") = True Then
                ' Seconds since dt1970 as a Double, with any fraction kept, exactly as in the
                ' value branch.
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimestampPolledUNIX", m_LastTimeStampPolled.Subtract(FENREVELTime.dt1970).TotalSeconds, m_LastTimeStampPolled, True, 192)
            End If
        ElseIf isHighParam = True Then
            ' Reached only when isValueParam and isHighHighParam are both False. The four checked
            ' names each carry the "HighAlarm" prefix and must match the suffixes appended below.
            If CheckForNeedsPosting("HighAlarmTimestampPolled") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimestampPolled", m_LastTimeStampPolled, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("HighAlarmTimestampPolledString") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimestampPolledString", m_LastTimeStampPolled.ToShortDateString & " " & m_LastTimeStampPolled.ToString("HH:mm:ss"), m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("HighAlarmTimestampPolledTicks") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimestampPolledTicks", m_LastTimeStampPolled.Ticks, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("HighAlarmTimestampPolledUNIX") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimestampPolledUNIX", m_LastTimeStampPolled.Subtract(FENREVELTime.dt1970).TotalSeconds, m_LastTimeStampPolled, True, 192)
            End If
        ElseIf isLowParam = True Then
            ' Reached only when the value, HighHigh and High flags are all False.
            If CheckForNeedsPosting("LowAlarmTimestampPolled") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimestampPolled", m_LastTimeStampPolled, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("LowAlarmTimestampPolledString") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimestampPolledString", m_LastTimeStampPolled.ToShortDateString & " " & m_LastTimeStampPolled.ToString("HH:mm:ss"), m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("LowAlarmTimestampPolledTicks") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimestampPolledTicks", m_LastTimeStampPolled.Ticks, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("LowAlarmTimestampPolledUNIX") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimestampPolledUNIX", m_LastTimeStampPolled.Subtract(FENREVELTime.dt1970).TotalSeconds, m_LastTimeStampPolled, True, 192)
            End If
        ElseIf isLowLowParam = True Then
            ' Reached only after the value, HighHigh, High and Low flags have all tested False.
            If CheckForNeedsPosting("LowLowAlarmTimestampPolled") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimestampPolled", m_LastTimeStampPolled, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("LowLowAlarmTimestampPolledString") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimestampPolledString", m_LastTimeStampPolled.ToShortDateString & " " & m_LastTimeStampPolled.ToString("HH:mm:ss"), m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("LowLowAlarmTimestampPolledTicks") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimestampPolledTicks", m_LastTimeStampPolled.Ticks, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("LowLowAlarmTimestampPolledUNIX") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimestampPolledUNIX", m_LastTimeStampPolled.Subtract(FENREVELTime.dt1970).TotalSeconds, m_LastTimeStampPolled, True, 192)
            End If
        ElseIf isDigitalParam = True Then
            ' The suffix uses "DigitalAlarm" while the flag is isDigitalParam. The checked name
            ' and the appended suffix must stay identical, or a subscribed form is never sent.
            If CheckForNeedsPosting("DigitalAlarmTimestampPolled") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimestampPolled", m_LastTimeStampPolled, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("DigitalAlarmTimestampPolledString") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimestampPolledString", m_LastTimeStampPolled.ToShortDateString & " " & m_LastTimeStampPolled.ToString("HH:mm:ss"), m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("DigitalAlarmTimestampPolledTicks") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimestampPolledTicks", m_LastTimeStampPolled.Ticks, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("DigitalAlarmTimestampPolledUNIX") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimestampPolledUNIX", m_LastTimeStampPolled.Subtract(FENREVELTime.dt1970).TotalSeconds, m_LastTimeStampPolled, True, 192)
            End If
        ElseIf isROCParam = True Then
            ' Last test in the chain. An instance with only isROCParam set passes six False checks
            ' before it arrives here. The suffixes carry the "ROCAlarm" prefix.
            If CheckForNeedsPosting("ROCAlarmTimestampPolled") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimestampPolled", m_LastTimeStampPolled, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("ROCAlarmTimestampPolledString") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimestampPolledString", m_LastTimeStampPolled.ToShortDateString & " " & m_LastTimeStampPolled.ToString("HH:mm:ss"), m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("ROCAlarmTimestampPolledTicks") = True Then
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimestampPolledTicks", m_LastTimeStampPolled.Ticks, m_LastTimeStampPolled, True, 192)
            End If
            If CheckForNeedsPosting("ROCAlarmTimestampPolledUNIX") = True Then
                ' Like every UNIX form in this sub, the published value is a Double and keeps any
                ' fraction of a second.
                FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimestampPolledUNIX", m_LastTimeStampPolled.Subtract(FENREVELTime.dt1970).TotalSeconds, m_LastTimeStampPolled, True, 192)
            End If
        End If
    End Sub

End Class
