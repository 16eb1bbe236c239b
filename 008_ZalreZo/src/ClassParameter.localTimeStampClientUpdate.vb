' Publishes a parameter's time stamps and its previous value to client tags under its full tag
' path. The one private method picks a single role from a chain of flags: a plain value, or one
' alarm kind. For that role it pushes each field through OASClientTags.UpdateClientTagData, and
' each push is gated by CheckForNeedsPosting using the field's name. It reads m_LastTimeStamp,
' m_PreviousTimeStamp, m_LastAlarmTimeStamp, m_PreviousAlarmTimeStamp and m_PreviousValue as they
' stand, so those fields must already hold the new values before it is called. A latest stamp is
' offered as a DateTime, a formatted string, a tick count and seconds since OASTime.dt1970; a
' previous stamp gets only the first three forms.
Partial Friend Class ClassParameter

#Region " Input Functions "

    ''' <summary>
    ''' Writes each requested field as a sub-tag named m_FullTagPath plus a dot and the field name.
    ''' For example, a path of Plant.Tank1 gives Plant.Tank1.TimestampTicks. Every call passes True
    ''' and 192 unchanged as its last two arguments. Its time argument is the stamp the value was
    ''' derived from.
    ''' </summary>
    Private Sub localTimeStampClientUpdate()

        ' The flags are tested in order: value, HighHigh, High, Low, LowLow, Digital, ROC. Only
        ' the first one that is True runs its block, and if none is set the method posts nothing.
        ' The value branch uses the value stamps, while every alarm branch uses the alarm stamps
        ' and prefixes its field names with its alarm kind.
        If (isValueParam) Then

            ' CheckForNeedsPosting is asked separately for each field, using the bare field name.
            ' A field is formatted and sent only when its own check passes, and a field skipped
            ' here is not retried within this call.
            If CheckForNeedsPosting("Timestamp") Then
                ' The raw DateTime goes out both as the tag value and as its time argument, so the
                ' two are always identical for this field.
                OASClientTags.UpdateClientTagData(m_FullTagPath & ".Timestamp", m_LastTimeStamp, m_LastTimeStamp, True, 192)
            End If
            If CheckForNeedsPosting("TimestampString") Then
                ' The custom flag is read only after the posting check, so TimestampStringFormat
                ' is applied only to string fields that are actually posted. A format pattern that
                ' .NET cannot parse makes ToString throw a FormatException at this point.
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimestampString", m_LastTimeStamp.ToString(TimestampStringFormat), m_LastTimeStamp, True, 192)
                Else
                    ' The default form joins the current culture's short date, a space and a
                    ' 24-hour time, so 2:05:09 PM ends as 14:05:09. Fractional seconds are
                    ' dropped. The colon in a custom .NET format is the culture's time separator,
                    ' so the text can differ between machines.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimestampString", (m_LastTimeStamp.ToShortDateString & " " & m_LastTimeStamp.ToString("HH:mm:ss")), m_LastTimeStamp, True, 192)
                End If
            End If
            ' Ticks counts 100-nanosecond intervals from DateTime.MinValue, so a stamp one second
            ' later posts a number 10,000,000 higher. The count carries no DateTime Kind, so local
            ' and UTC stamps are indistinguishable here.
            If CheckForNeedsPosting("TimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimestampTicks", m_LastTimeStamp.Ticks, m_LastTimeStamp, True, 192)
            ' Seconds since OASTime.dt1970, as a Double that keeps fractions. A stamp 90.5 seconds
            ' after it posts 90.5, and a stamp before it posts a negative number. DateTime
            ' subtraction compares raw ticks regardless of Kind, so both operands need the same
            ' time basis for the result to be meaningful.
            If CheckForNeedsPosting("TimestampUNIX") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".TimestampUNIX", (m_LastTimeStamp - OASTime.dt1970).TotalSeconds, m_LastTimeStamp, True, 192)

            ' The previous-stamp fields mirror the latest ones in DateTime, string and ticks form,
            ' with no seconds-since-dt1970 form. Each is posted with m_PreviousTimeStamp as its
            ' time, not the latest stamp.
            If CheckForNeedsPosting("PreviousTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".PreviousTimestamp", m_PreviousTimeStamp, m_PreviousTimeStamp, True, 192)
            If CheckForNeedsPosting("PreviousTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".PreviousTimestampString", m_PreviousTimeStamp.ToString(TimestampStringFormat), m_PreviousTimeStamp, True, 192)
                Else
                    ' Uses the same culture-dependent default layout as the latest-stamp string,
                    ' so both string fields look alike unless CustomTimestampString is set, and
                    ' then both use TimestampStringFormat.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".PreviousTimestampString", (m_PreviousTimeStamp.ToShortDateString & " " & m_PreviousTimeStamp.ToString("HH:mm:ss")), m_PreviousTimeStamp, True, 192)
                End If
            End If
            ' The tick value here is taken from the previous stamp, so subtracting it from
            ' TimestampTicks gives the interval between the two stamps in 100-nanosecond units.
            If CheckForNeedsPosting("PreviousTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".PreviousTimestampTicks", m_PreviousTimeStamp.Ticks, m_PreviousTimeStamp, True, 192)
            ' The previous value carries m_PreviousTimeStamp as its time, so it and
            ' PreviousTimestamp are posted with the same moment.
            If CheckForNeedsPosting("PreviousValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".PreviousValue", m_PreviousValue, m_PreviousTimeStamp, True, 192)

        ElseIf (isHighHighParam) Then

            ' Alarm branches take m_LastAlarmTimeStamp and m_PreviousAlarmTimeStamp in place of
            ' the value stamps. Otherwise they repeat the value branch's eight fields and formats,
            ' prefixed by the alarm kind.
            If CheckForNeedsPosting("HighHighAlarmTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimestamp", m_LastAlarmTimeStamp, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("HighHighAlarmTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimestampString", m_LastAlarmTimeStamp.ToString(TimestampStringFormat), m_LastAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimestampString", (m_LastAlarmTimeStamp.ToShortDateString & " " & m_LastAlarmTimeStamp.ToString("HH:mm:ss")), m_LastAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("HighHighAlarmTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimestampTicks", m_LastAlarmTimeStamp.Ticks, m_LastAlarmTimeStamp, True, 192)
            ' Same seconds calculation as the value branch, applied to the latest alarm stamp. As
            ' in the value branch, the previous alarm stamp has no seconds form.
            If CheckForNeedsPosting("HighHighAlarmTimestampUNIX") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimestampUNIX", (m_LastAlarmTimeStamp - OASTime.dt1970).TotalSeconds, m_LastAlarmTimeStamp, True, 192)

            If CheckForNeedsPosting("HighHighAlarmPreviousTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmPreviousTimestamp", m_PreviousAlarmTimeStamp, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("HighHighAlarmPreviousTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmPreviousTimestampString", m_PreviousAlarmTimeStamp.ToString(TimestampStringFormat), m_PreviousAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmPreviousTimestampString", (m_PreviousAlarmTimeStamp.ToShortDateString & " " & m_PreviousAlarmTimeStamp.ToString("HH:mm:ss")), m_PreviousAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("HighHighAlarmPreviousTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmPreviousTimestampTicks", m_PreviousAlarmTimeStamp.Ticks, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("HighHighAlarmPreviousValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmPreviousValue", m_PreviousValue, m_PreviousTimeStamp, True, 192)

        ElseIf (isHighParam) Then

            ' The same field set as the HighHigh branch under the HighAlarm prefix. It runs only
            ' when isValueParam and isHighHighParam are both False.
            If CheckForNeedsPosting("HighAlarmTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimestamp", m_LastAlarmTimeStamp, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("HighAlarmTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimestampString", m_LastAlarmTimeStamp.ToString(TimestampStringFormat), m_LastAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimestampString", (m_LastAlarmTimeStamp.ToShortDateString & " " & m_LastAlarmTimeStamp.ToString("HH:mm:ss")), m_LastAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("HighAlarmTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimestampTicks", m_LastAlarmTimeStamp.Ticks, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("HighAlarmTimestampUNIX") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimestampUNIX", (m_LastAlarmTimeStamp - OASTime.dt1970).TotalSeconds, m_LastAlarmTimeStamp, True, 192)

            If CheckForNeedsPosting("HighAlarmPreviousTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmPreviousTimestamp", m_PreviousAlarmTimeStamp, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("HighAlarmPreviousTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmPreviousTimestampString", m_PreviousAlarmTimeStamp.ToString(TimestampStringFormat), m_PreviousAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmPreviousTimestampString", (m_PreviousAlarmTimeStamp.ToShortDateString & " " & m_PreviousAlarmTimeStamp.ToString("HH:mm:ss")), m_PreviousAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("HighAlarmPreviousTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmPreviousTimestampTicks", m_PreviousAlarmTimeStamp.Ticks, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("HighAlarmPreviousValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmPreviousValue", m_PreviousValue, m_PreviousTimeStamp, True, 192)

        ElseIf (isLowParam) Then

            ' Low alarm fields, reached only when the value, HighHigh and High flags are all
            ' False. A parameter with several flags set therefore posts just the set of the
            ' earliest matching branch.
            If CheckForNeedsPosting("LowAlarmTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimestamp", m_LastAlarmTimeStamp, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("LowAlarmTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimestampString", m_LastAlarmTimeStamp.ToString(TimestampStringFormat), m_LastAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimestampString", (m_LastAlarmTimeStamp.ToShortDateString & " " & m_LastAlarmTimeStamp.ToString("HH:mm:ss")), m_LastAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("LowAlarmTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimestampTicks", m_LastAlarmTimeStamp.Ticks, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("LowAlarmTimestampUNIX") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimestampUNIX", (m_LastAlarmTimeStamp - OASTime.dt1970).TotalSeconds, m_LastAlarmTimeStamp, True, 192)

            If CheckForNeedsPosting("LowAlarmPreviousTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmPreviousTimestamp", m_PreviousAlarmTimeStamp, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("LowAlarmPreviousTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmPreviousTimestampString", m_PreviousAlarmTimeStamp.ToString(TimestampStringFormat), m_PreviousAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmPreviousTimestampString", (m_PreviousAlarmTimeStamp.ToShortDateString & " " & m_PreviousAlarmTimeStamp.ToString("HH:mm:ss")), m_PreviousAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("LowAlarmPreviousTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmPreviousTimestampTicks", m_PreviousAlarmTimeStamp.Ticks, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("LowAlarmPreviousValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmPreviousValue", m_PreviousValue, m_PreviousTimeStamp, True, 192)

        ElseIf (isLowLowParam) Then

            ' Each field name appears twice: once as the CheckForNeedsPosting argument and once as
            ' the path suffix. Every call in the shown code keeps the two identical, so renaming a
            ' field means changing both.
            If CheckForNeedsPosting("LowLowAlarmTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimestamp", m_LastAlarmTimeStamp, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("LowLowAlarmTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimestampString", m_LastAlarmTimeStamp.ToString(TimestampStringFormat), m_LastAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimestampString", (m_LastAlarmTimeStamp.ToShortDateString & " " & m_LastAlarmTimeStamp.ToString("HH:mm:ss")), m_LastAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("LowLowAlarmTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimestampTicks", m_LastAlarmTimeStamp.Ticks, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("LowLowAlarmTimestampUNIX") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimestampUNIX", (m_LastAlarmTimeStamp - OASTime.dt1970).TotalSeconds, m_LastAlarmTimeStamp, True, 192)

            If CheckForNeedsPosting("LowLowAlarmPreviousTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmPreviousTimestamp", m_PreviousAlarmTimeStamp, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("LowLowAlarmPreviousTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmPreviousTimestampString", m_PreviousAlarmTimeStamp.ToString(TimestampStringFormat), m_PreviousAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmPreviousTimestampString", (m_PreviousAlarmTimeStamp.ToShortDateString & " " & m_PreviousAlarmTimeStamp.ToString("HH:mm:ss")), m_PreviousAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("LowLowAlarmPreviousTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmPreviousTimestampTicks", m_PreviousAlarmTimeStamp.Ticks, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("LowLowAlarmPreviousValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmPreviousValue", m_PreviousValue, m_PreviousTimeStamp, True, 192)

        ElseIf (isDigitalParam) Then

            ' Digital alarms post the same stamp forms as the limit branches. Nothing in these
            ' calls depends on the alarm kind beyond the name prefix.
            If CheckForNeedsPosting("DigitalAlarmTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimestamp", m_LastAlarmTimeStamp, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("DigitalAlarmTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimestampString", m_LastAlarmTimeStamp.ToString(TimestampStringFormat), m_LastAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimestampString", (m_LastAlarmTimeStamp.ToShortDateString & " " & m_LastAlarmTimeStamp.ToString("HH:mm:ss")), m_LastAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("DigitalAlarmTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimestampTicks", m_LastAlarmTimeStamp.Ticks, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("DigitalAlarmTimestampUNIX") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimestampUNIX", (m_LastAlarmTimeStamp - OASTime.dt1970).TotalSeconds, m_LastAlarmTimeStamp, True, 192)

            If CheckForNeedsPosting("DigitalAlarmPreviousTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmPreviousTimestamp", m_PreviousAlarmTimeStamp, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("DigitalAlarmPreviousTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmPreviousTimestampString", m_PreviousAlarmTimeStamp.ToString(TimestampStringFormat), m_PreviousAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmPreviousTimestampString", (m_PreviousAlarmTimeStamp.ToShortDateString & " " & m_PreviousAlarmTimeStamp.ToString("HH:mm:ss")), m_PreviousAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("DigitalAlarmPreviousTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmPreviousTimestampTicks", m_PreviousAlarmTimeStamp.Ticks, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("DigitalAlarmPreviousValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmPreviousValue", m_PreviousValue, m_PreviousTimeStamp, True, 192)

        ElseIf (isROCParam) Then

            ' ROC is the last flag tested, so this block is reached only when every earlier flag
            ' is False.
            If CheckForNeedsPosting("ROCAlarmTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimestamp", m_LastAlarmTimeStamp, m_LastAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("ROCAlarmTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimestampString", m_LastAlarmTimeStamp.ToString(TimestampStringFormat), m_LastAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimestampString", (m_LastAlarmTimeStamp.ToShortDateString & " " & m_LastAlarmTimeStamp.ToString("HH:mm:ss")), m_LastAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("ROCAlarmTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimestampTicks", m_LastAlarmTimeStamp.Ticks, m_LastAlarmTimeStamp, True, 192)
            ' The seconds form here is computed the same way as in every other branch, so all
            ' branches post comparable numbers for their latest stamps.
            If CheckForNeedsPosting("ROCAlarmTimestampUNIX") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimestampUNIX", (m_LastAlarmTimeStamp - OASTime.dt1970).TotalSeconds, m_LastAlarmTimeStamp, True, 192)

            If CheckForNeedsPosting("ROCAlarmPreviousTimestamp") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmPreviousTimestamp", m_PreviousAlarmTimeStamp, m_PreviousAlarmTimeStamp, True, 192)
            If CheckForNeedsPosting("ROCAlarmPreviousTimestampString") Then
                If (CustomTimestampString) Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmPreviousTimestampString", m_PreviousAlarmTimeStamp.ToString(TimestampStringFormat), m_PreviousAlarmTimeStamp, True, 192)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmPreviousTimestampString", (m_PreviousAlarmTimeStamp.ToShortDateString & " " & m_PreviousAlarmTimeStamp.ToString("HH:mm:ss")), m_PreviousAlarmTimeStamp, True, 192)
                End If
            End If
            If CheckForNeedsPosting("ROCAlarmPreviousTimestampTicks") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmPreviousTimestampTicks", m_PreviousAlarmTimeStamp.Ticks, m_PreviousAlarmTimeStamp, True, 192)
            ' This is the final field of the last branch. The method then returns with no status,
            ' so a caller cannot learn from it which fields were actually posted.
            If CheckForNeedsPosting("ROCAlarmPreviousValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmPreviousValue", m_PreviousValue, m_PreviousTimeStamp, True, 192)

        End If

    End Sub

#End Region

End Class
