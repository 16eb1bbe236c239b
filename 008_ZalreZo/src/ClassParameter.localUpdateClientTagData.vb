' Publishes one setting or reading of a parameter to the shared client tag store through
' OASClientTags.UpdateClientTagData, and picks the value, timestamp, quality and OPC quality to
' send based on the requested name. Live value names carry the parameter's own m_Quality,
' m_OPCQuality and m_LastTimeStamp, while most other names carry quality True, the fixed &HC0 and
' m_CommonTime. Settings held on optional sub-objects (alarm, totalizer, target, OPC item, AB and
' Siemens tags) post fixed defaults when that sub-object is Nothing, so those names still post a
' value on a parameter without that configuration. The names posted here are the ones
' WriteValueForProperty accepts back, after it strips an alarm prefix and maps the name through
' s_ClientPropertyNames. Besides posting, the quality counter and quality time requests set flags
' on the parameter, and the first quality time request registers UpdateQualityTime in the shared,
' locked OASTags.hashTableOfQualityTimeUpdates.
Partial Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable

#Region "Update Client Tags"
    ''' <summary>
    ''' Posts the current value of one named property of this parameter to the client tag data,
    ''' under the key m_FullTagPath &amp; "." &amp; name. The exceptions are "Value", "Value[...]"
    ''' and the alarm limit names, which use m_ParameterType as the suffix. Names are matched
    ''' exactly, and a name with no matching Case posts nothing at all.
    ''' </summary>
    Private Sub localUpdateClientTagData(ByVal localParameterNameToRefresh As String)
        ' The plain "Value" request exits here, before the JSON and Select branches, so the most
        ' frequent refresh does no further string tests. It is stamped with m_LastTimeStamp, the
        ' time of the value itself, not the configuration time that most names below use.
        If localParameterNameToRefresh = "Value" Then
            ' Only the value-style posts carry the parameter's live m_Quality and m_OPCQuality.
            ' Almost every other property is posted with quality True and a fixed OPC quality.
            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType, m_ValueToUse, m_LastTimeStamp, m_Quality, m_OPCQuality)
            Return
        End If

        ' Any "Value[...]" name posts the whole m_ValueToUse under the m_ParameterType key,
        ' exactly like "Value". No element is selected, and nothing is posted under the bracketed
        ' name. A Nothing name gets past the equality test above, because VB compares Nothing as
        ' an empty string, but throws here on StartsWith. Callers must pass a non-null name.
        If localParameterNameToRefresh.StartsWith("Value[") Then
            ' The key is built from m_ParameterType and not from the requested name. For a limit
            ' parameter whose m_ParameterType is HighAlarmLimit, a request for "Value[3]" posts
            ' the whole value to FullTagPath.HighAlarmLimit.
            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType, m_ValueToUse, m_LastTimeStamp, m_Quality, m_OPCQuality)
            Return
        End If

        ' A "JSON-" prefix selects one field inside the parameter value. Unlike "Value", the
        ' result is posted under the full requested name, prefix included, so each field gets its
        ' own client tag.
        If localParameterNameToRefresh.StartsWith("JSON-") Then
            ' Removing 5 characters strips exactly "JSON-". For example, "JSON-motor.speed" leaves
            ' "motor.speed" as the field path.
            Dim JSONFieldString As String = localParameterNameToRefresh.Remove(0, 5)
            ' jsonValue stays Nothing on every path that skips extraction, and that Nothing is
            ' what gets posted in those cases, together with quality False.
            Dim jsonValue As Object = Nothing
            ' Quality starts as the parameter's own quality. If the parameter is already bad, no
            ' extraction is tried and the field posts Nothing with quality False.
            Dim tagQualityToSend As Boolean = m_Quality
            If m_Quality Then
                ' An empty field path, as in a bare "JSON-", skips extraction and leaves jsonValue
                ' Nothing, which then forces bad quality below.
                If JSONFieldString <> "" Then
                    ' m_ValueToUse goes through CStr before parsing, so the field is read from the
                    ' value's string form.
                    jsonValue = ModuleCommon_Utils.ExtractJSONValue(CStr(m_ValueToUse), JSONFieldString)
                End If
                ' A good parameter whose field cannot be found still posts bad quality, so clients
                ' can tell a missing field from a real Nothing value.
                If jsonValue Is Nothing Then
                    tagQualityToSend = False
                End If
            End If
            ' The OPC quality passed on is the parameter's m_OPCQuality even when tagQualityToSend
            ' was forced to False here.
            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, jsonValue, m_LastTimeStamp, tagQualityToSend, m_OPCQuality)
            Return
        End If

        ' Every remaining name is dispatched here. WriteValueForProperty handles the write side of
        ' these names: it strips a prefix such as HighAlarm and then maps the rest through
        ' s_ClientPropertyNames. For example, HighAlarmEnable posted here is written back as
        ' Enable, which maps to the AlarmEnable property.
        Select Case localParameterNameToRefresh
            ' The alarm limit names publish the parameter's own m_ValueToUse under the
            ' m_ParameterType key, not under the requested name, so requesting a limit refreshes
            ' the value tag.
            Case "Value", "HighHighAlarmLimit", "HighAlarmLimit", "LowAlarmLimit", "LowLowAlarmLimit", "DigitalAlarmLimit", "ROCAlarmLimit"
                ' These names get the live m_Quality and m_OPCQuality, the same as the value post
                ' above, so a limit tag turns bad along with its parameter. Every other Case in
                ' this Select sends quality True and &HC0.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType, m_ValueToUse, m_LastTimeStamp, m_Quality, m_OPCQuality)
            ' All six prefixed enable names read the single m_ParameterAlarm of this parameter.
            ' The prefix in the name does not select a different alarm object, so HighAlarmEnable
            ' and LowAlarmEnable on the same parameter post the same flag.
            Case "HighHighAlarmEnable", "HighAlarmEnable", "LowAlarmEnable", "LowLowAlarmEnable", "DigitalAlarmEnable", "ROCAlarmEnable"
                ' With no alarm object, the enable flag reads False with good quality, so clients
                ' never see a bad-quality placeholder. The same Nothing-default pattern, with good
                ' quality and m_CommonTime, repeats for the other alarm, totalizer, target and OPC
                ' item properties below.
                If m_ParameterAlarm Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    ' The stamp here is m_CommonTime, the one that most configuration posts in
                    ' this method share. Enable and latch flags therefore carry the same time as
                    ' descriptions and ranges, not the value's time.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_AlarmEnable, m_CommonTime, True, &HC0)
                End If
            ' On the write side, WriteValueForProperty strips the alarm prefix from these names,
            ' so HighAlarmLatchEnable is set through a property named LatchEnable. There is no
            ' entry for it in s_ClientPropertyNames.
            Case "HighHighAlarmLatchEnable", "HighAlarmLatchEnable", "LowAlarmLatchEnable", "LowLowAlarmLatchEnable", "DigitalAlarmLatchEnable", "ROCAlarmLatchEnable"
                If m_ParameterAlarm Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_LatchEnable, m_CommonTime, True, &HC0)
                End If
            ' The quality properties post m_Quality as a value with quality True, so a bad
            ' parameter shows up as a good-quality False reading rather than as a bad tag.
            Case "Quality", "HighHighAlarmQuality", "HighAlarmQuality", "LowAlarmQuality", "LowLowAlarmQuality", "DigitalAlarmQuality", "ROCAlarmQuality"
                ' Quality flags are stamped with m_LastTimeStamp and not m_CommonTime, so their
                ' time moves with the value they describe.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Quality, m_LastTimeStamp, True, &HC0)
            Case "QualityActual", "HighHighAlarmQualityActual", "HighAlarmQualityActual", "LowAlarmQualityActual", "LowLowAlarmQualityActual", "DigitalAlarmQualityActual", "ROCAlarmQualityActual"
                ' The actual quality is m_ActualQuality, kept apart from m_Quality, and it is
                ' posted the same way.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ActualQuality, m_LastTimeStamp, True, &HC0)
            ' m_OPCQuality goes out as the data value, while the post's own OPC quality stays at
            ' &HC0. A client therefore reads the parameter's OPC quality code as a number, even
            ' when the parameter itself is bad.
            Case "OPCQuality", "HighHighAlarmOPCQuality", "HighAlarmOPCQuality", "LowAlarmOPCQuality", "LowLowAlarmOPCQuality", "DigitalAlarmOPCQuality", "ROCAlarmOPCQuality"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_OPCQuality, m_LastTimeStamp, True, &HC0)
            Case "Timestamp", "HighHighAlarmTimestamp", "HighAlarmTimestamp", "LowAlarmTimestamp", "LowLowAlarmTimestamp", "DigitalAlarmTimestamp", "ROCAlarmTimestamp"
                ' The timestamp is both the posted value and its own timestamp.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastTimeStamp, m_LastTimeStamp, True, &HC0)
            ' The AlarmStatus names are aliases of the Active names and all post the single
            ' m_AlarmActive.
            Case "HighHighAlarmActive", "HighAlarmActive", "LowAlarmActive", "LowLowAlarmActive", "DigitalAlarmActive", "ROCAlarmActive", "AlarmStatusHighHigh", "AlarmStatusHigh", "AlarmStatusLow", "AlarmStatusLowLow", "AlarmStatusDigital", "AlarmStatusROC"
                ' The posted value does not depend on which alarm prefix is requested.
                ' HighAlarmActive and LowLowAlarmActive on the same parameter post the same
                ' m_AlarmActive, stamped with m_CommonTime.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_AlarmActive, m_CommonTime, True, &HC0)
            Case "HighHighAlarmAcknowledged", "HighAlarmAcknowledged", "LowAlarmAcknowledged", "LowLowAlarmAcknowledged", "DigitalAlarmAcknowledged", "ROCAlarmAcknowledged"
                ' As with Active, one m_AlarmAcknowledged backs all six names. Acknowledging
                ' happens elsewhere: a True written through WriteValueForProperty to an
                ' Acknowledge name acknowledges the alarm ID built from m_FullTagPath and
                ' AlarmIDSuffix.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_AlarmAcknowledged, m_CommonTime, True, &HC0)
            ' AlarmDelayTimeRemaining() is computed on each request and stamped with m_CommonTime.
            ' There is no ROC variant, because ROC uses a sample rate in its place.
            Case "HighHighAlarmTimeDelayRemaining", "HighAlarmTimeDelayRemaining", "LowAlarmTimeDelayRemaining", "LowLowAlarmTimeDelayRemaining", "DigitalAlarmTimeDelayRemaining"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, AlarmDelayTimeRemaining(), m_CommonTime, True, &HC0)
            ' Acknowledge, latch reset and the TimeOnAndCounts resets always read back as False,
            ' whatever the alarm or counter state is.
            Case "HighHighAlarmAcknowledge", "HighAlarmAcknowledge", "LowAlarmAcknowledge", "LowLowAlarmAcknowledge", "DigitalAlarmAcknowledge", "ROCAlarmAcknowledge"
                ' Writing True to one of these names through WriteValueForProperty strips the
                ' prefix down to Acknowledge and acknowledges this parameter's limit alarm. For
                ' example, on a HighAlarmLimit parameter the ID is m_FullTagPath followed by _Hi.
                ' A later refresh of the name still posts False, so the tag behaves as a momentary
                ' button.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
            Case "HighHighAlarmLatchReset", "HighAlarmLatchReset", "LowAlarmLatchReset", "LowLowAlarmLatchReset", "DigitalAlarmLatchReset", "ROCAlarmLatchReset"
                ' On the write side, a True for these names calls m_ParentTag.ProcessAlarms with
                ' the parameter type rewritten to an alarm name plus LatchReset. For example,
                ' LowLowAlarmLimit gives LowLowAlarmLatchReset. Nothing is done when there is no
                ' parent tag. The read-back here stays False either way.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
            Case "TimeOnAndCountsReset", "HighHighAlarmTimeOnAndCountsReset", "HighAlarmTimeOnAndCountsReset", "LowAlarmTimeOnAndCountsReset", "LowLowAlarmTimeOnAndCountsReset", "DigitalAlarmTimeOnAndCountsReset", "ROCAlarmTimeOnAndCountsReset"
                ' WriteValueForProperty treats the prefixed forms the same way.
                ' HighAlarmTimeOnAndCountsReset is stripped to TimeOnAndCountsReset, so writing
                ' True to any of these seven names calls TimeOnAndCountReset, while the post here
                ' keeps reporting False.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
            ' With CustomTimestampString set, the configured TimestampStringFormat is used as is.
            ' An invalid pattern would throw out of this method, because no Try guards it.
            Case "TimestampString"
                If CustomTimestampString Then
                    ' The posted stamp is m_LastTimeStamp, the same instant that was formatted, so
                    ' the string and its timestamp stay paired.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastTimeStamp.ToString(TimestampStringFormat), m_LastTimeStamp, True, &HC0)
                Else
                    ' The default string is the current culture's short date, a space, then
                    ' 24-hour time. Fractions of a second are dropped, so 14:05:09.750 shows as
                    ' 14:05:09.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastTimeStamp.ToShortDateString & " " & m_LastTimeStamp.ToString("HH:mm:ss"), m_LastTimeStamp, True, &HC0)
                End If
            Case "HighHighAlarmTimestampString", "HighAlarmTimestampString", "LowAlarmTimestampString", "LowLowAlarmTimestampString", "DigitalAlarmTimestampString", "ROCAlarmTimestampString"
                If CustomTimestampString Then
                    ' Alarm timestamp strings format m_LastAlarmTimeStamp, which is separate from
                    ' the parameter's m_LastTimeStamp.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastAlarmTimeStamp.ToString(TimestampStringFormat), m_LastAlarmTimeStamp, True, &HC0)
                Else
                    ' The fallback layout matches the non-alarm TimestampString: the culture's
                    ' short date, a space, then HH:mm:ss. The only difference is that it is
                    ' applied to m_LastAlarmTimeStamp.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastAlarmTimeStamp.ToShortDateString & " " & m_LastAlarmTimeStamp.ToString("HH:mm:ss"), m_LastAlarmTimeStamp, True, &HC0)
                End If
            ' Ticks count 100-nanosecond intervals, so one second is 10,000,000 ticks. The full
            ' resolution of the timestamp is kept, unlike the string forms.
            Case "TimestampTicks"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastTimeStamp.Ticks, m_LastTimeStamp, True, &HC0)
            Case "HighHighAlarmTimestampTicks", "HighAlarmTimestampTicks", "LowAlarmTimestampTicks", "LowLowAlarmTimestampTicks", "DigitalAlarmTimestampTicks", "ROCAlarmTimestampTicks"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastAlarmTimeStamp.Ticks, m_LastAlarmTimeStamp, True, &HC0)
            Case "TimestampUNIX"
                ' Seconds since OASTime.dt1970 as a Double, with fractions kept. A stamp 90.5
                ' seconds after dt1970 posts 90.5. DateTime.Subtract ignores Kind, so this is true
                ' Unix time only when the stamp and dt1970 are on the same clock basis.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastTimeStamp.Subtract(OASTime.dt1970).TotalSeconds, m_LastTimeStamp, True, &HC0)
            Case "HighHighAlarmTimestampUNIX", "HighAlarmTimestampUNIX", "LowAlarmTimestampUNIX", "LowLowAlarmTimestampUNIX", "DigitalAlarmTimestampUNIX", "ROCAlarmTimestampUNIX"
                ' This is the same subtraction as TimestampUNIX, applied to the alarm stamp. An
                ' alarm stamp 3,600 seconds after OASTime.dt1970 posts 3600.0 and is stamped with
                ' m_LastAlarmTimeStamp itself.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastAlarmTimeStamp.Subtract(OASTime.dt1970).TotalSeconds, m_LastAlarmTimeStamp, True, &HC0)
            Case "PreviousTimestamp"
                ' The unprefixed previous-time names read m_PreviousTimeStamp. The alarm-prefixed
                ' ones below read m_PreviousAlarmTimeStamp, which is a separate field.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_PreviousTimeStamp, m_PreviousTimeStamp, True, &HC0)
            Case "HighHighAlarmPreviousTimestamp", "HighAlarmPreviousTimestamp", "LowAlarmPreviousTimestamp", "LowLowAlarmPreviousTimestamp", "DigitalAlarmPreviousTimestamp", "ROCAlarmPreviousTimestamp"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_PreviousAlarmTimeStamp, m_PreviousAlarmTimeStamp, True, &HC0)
            Case "PreviousTimestampString"
                ' CustomTimestampString and TimestampStringFormat apply to the previous timestamps
                ' too. Changing the format therefore changes the current and previous strings
                ' together, for both value and alarm stamps.
                If CustomTimestampString Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_PreviousTimeStamp.ToString(TimestampStringFormat), m_PreviousTimeStamp, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_PreviousTimeStamp.ToShortDateString & " " & m_PreviousTimeStamp.ToString("HH:mm:ss"), m_PreviousTimeStamp, True, &HC0)
                End If
            Case "HighHighAlarmPreviousTimestampString", "HighAlarmPreviousTimestampString", "LowAlarmPreviousTimestampString", "LowLowAlarmPreviousTimestampString", "DigitalAlarmPreviousTimestampString", "ROCAlarmPreviousTimestampString"
                If CustomTimestampString Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_PreviousAlarmTimeStamp.ToString(TimestampStringFormat), m_PreviousAlarmTimeStamp, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_PreviousAlarmTimeStamp.ToShortDateString & " " & m_PreviousAlarmTimeStamp.ToString("HH:mm:ss"), m_PreviousAlarmTimeStamp, True, &HC0)
                End If
            Case "PreviousTimestampTicks"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_PreviousTimeStamp.Ticks, m_PreviousTimeStamp, True, &HC0)
            Case "HighHighAlarmPreviousTimestampTicks", "HighAlarmPreviousTimestampTicks", "LowAlarmPreviousTimestampTicks", "LowLowAlarmPreviousTimestampTicks", "DigitalAlarmPreviousTimestampTicks", "ROCAlarmPreviousTimestampTicks"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_PreviousAlarmTimeStamp.Ticks, m_PreviousAlarmTimeStamp, True, &HC0)
            ' Previous values are stamped with m_PreviousTimeStamp, so the value and its time stay
            ' paired.
            Case "PreviousValue", "HighHighAlarmPreviousValue", "HighAlarmPreviousValue", "LowAlarmPreviousValue", "LowLowAlarmPreviousValue", "DigitalAlarmPreviousValue", "ROCAlarmPreviousValue"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_PreviousValue, m_PreviousTimeStamp, True, &HC0)
            Case "TimestampPolled", "HighHighAlarmTimestampPolled", "HighAlarmTimestampPolled", "LowAlarmTimestampPolled", "LowLowAlarmTimestampPolled", "DigitalAlarmTimestampPolled", "ROCAlarmTimestampPolled"
                ' All polled names, prefixed or not, read the single m_LastTimeStampPolled. It is
                ' used both as the value and as its timestamp, in place of m_LastTimeStamp.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastTimeStampPolled, m_LastTimeStampPolled, True, &HC0)
            ' The polled timestamp strings always use the default short date plus HH:mm:ss layout.
            ' CustomTimestampString is not consulted for them.
            Case "TimestampPolledString", "HighHighAlarmTimestampPolledString", "HighAlarmTimestampPolledString", "LowAlarmTimestampPolledString", "LowLowAlarmTimestampPolledString", "DigitalAlarmTimestampPolledString", "ROCAlarmTimestampPolledString"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastTimeStampPolled.ToShortDateString & " " & m_LastTimeStampPolled.ToString("HH:mm:ss"), m_LastTimeStampPolled, True, &HC0)
            Case "TimestampPolledTicks", "HighHighAlarmTimestampPolledTicks", "HighAlarmTimestampPolledTicks", "LowAlarmTimestampPolledTicks", "LowLowAlarmTimestampPolledTicks", "DigitalAlarmTimestampPolledTicks", "ROCAlarmTimestampPolledTicks"
                ' Polled ticks and UNIX seconds use the same arithmetic as TimestampTicks and
                ' TimestampUNIX, applied to m_LastTimeStampPolled. For example, one second later
                ' gives 10,000,000 more ticks and 1.0 more UNIX second.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastTimeStampPolled.Ticks, m_LastTimeStampPolled, True, &HC0)
            Case "TimestampPolledUNIX", "HighHighAlarmTimestampPolledUNIX", "HighAlarmTimestampPolledUNIX", "LowAlarmTimestampPolledUNIX", "LowLowAlarmTimestampPolledUNIX", "DigitalAlarmTimestampPolledUNIX", "ROCAlarmTimestampPolledUNIX"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LastTimeStampPolled.Subtract(OASTime.dt1970).TotalSeconds, m_LastTimeStampPolled, True, &HC0)
            ' Description and every alarm Text name post the same m_Desc. The resolved alarm
            ' message comes from the TextValue names below.
            Case "Description", "HighHighAlarmText", "HighAlarmText", "LowAlarmText", "LowLowAlarmText", "DigitalAlarmText", "ROCAlarmText"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Desc, m_CommonTime, True, &HC0)
            ' AlarmTextToUse is read at the moment of the request, so this tag reflects whatever
            ' text is current at that refresh.
            Case "HighHighAlarmTextValue", "HighAlarmTextValue", "LowAlarmTextValue", "LowLowAlarmTextValue", "DigitalAlarmTextValue", "ROCAlarmTextValue"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, AlarmTextToUse, m_CommonTime, True, &HC0)
            Case "TagName"
                ' TagName posts m_FullTagPath, the same text that begins every key this method
                ' builds. A parameter under FullPath therefore posts FullPath to FullPath.TagName.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_FullTagPath, m_CommonTime, True, &HC0)
            Case "TagNameWithoutGroups"
                ' m_ParentTag is used without a Nothing check in these three Cases, so a parameter
                ' reaching them must have a parent tag.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParentTag.Name, m_CommonTime, True, &HC0)
            Case "OneOrMoreAlarmsDisabled"
                ' These two flags take their timestamp from the parent tag's own last-change time
                ' rather than from this parameter.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParentTag.OneOrMoreAlarmsDisabled(), m_ParentTag.LastOneOrMoreAlarmsDisabledTime, True, &HC0)
            Case "OneOrMoreAlarmsPotentiallyDisabled"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParentTag.OneOrMoreAlarmsPotentiallyDisabled(), m_ParentTag.LastOneOrMoreAlarmsPotentiallyDisabledTime, True, &HC0)
            ' Units, Document, TagID and the two ranges go out as stored, with quality True,
            ' whatever the value's quality is. A bad parameter still reports its configured units
            ' and range as good data.
            Case "Units", "HighHighAlarmUnits", "HighAlarmUnits", "LowAlarmUnits", "LowLowAlarmUnits", "DigitalAlarmUnits", "ROCAlarmUnits"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Units, m_CommonTime, True, &HC0)
            Case "Document", "HighHighAlarmDocument", "HighAlarmDocument", "LowAlarmDocument", "LowLowAlarmDocument", "DigitalAlarmDocument", "ROCAlarmDocument"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Document, m_CommonTime, True, &HC0)
            Case "TagID", "HighHighAlarmTagID", "HighAlarmTagID", "LowAlarmTagID", "LowLowAlarmTagID", "DigitalAlarmTagID", "ROCAlarmTagID"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_TagID, m_CommonTime, True, &HC0)
            Case "HighRange", "HighHighAlarmHighRange", "HighAlarmHighRange", "LowAlarmHighRange", "LowLowAlarmHighRange", "DigitalAlarmHighRange", "ROCAlarmHighRange"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_HighRange, m_CommonTime, True, &HC0)
            Case "LowRange", "HighHighAlarmLowRange", "HighAlarmLowRange", "LowAlarmLowRange", "LowLowAlarmLowRange", "DigitalAlarmLowRange", "ROCAlarmLowRange"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LowRange, m_CommonTime, True, &HC0)
            ' Only the names listed here map to m_LimitWrites. A name outside this list, such as a
            ' digital variant, falls through the Select and posts nothing.
            Case "LimitWrites", "HighHighAlarmLimitWrites", "HighAlarmLimitWrites", "LowAlarmLimitWrites", "LowLowAlarmLimitWrites", "ROCAlarmLimitWrites"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_LimitWrites, m_CommonTime, True, &HC0)
            ' Out of range is offered only for the four level alarms, and all four share the
            ' parameter's single m_OutOfRange.
            Case "HighHighAlarmOutOfRange", "HighAlarmOutOfRange", "LowAlarmOutOfRange", "LowLowAlarmOutOfRange"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_OutOfRange, m_CommonTime, True, &HC0)
            ' ReadOnlyValue posts only the stored m_ReadOnlyValue flag. The derived IsReadOnly in
            ' the next Case can read True while this reads False, for example for an array data
            ' type.
            Case "ReadOnlyValue", "HighHighAlarmReadOnlyValue", "HighAlarmReadOnlyValue", "LowAlarmReadOnlyValue", "LowLowAlarmReadOnlyValue", "DigitalAlarmReadOnlyValue", "ROCAlarmReadOnlyValue"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ReadOnlyValue, m_CommonTime, True, &HC0)
            Case "IsReadOnly", "HighHighAlarmIsReadOnly", "HighAlarmIsReadOnly", "LowAlarmIsReadOnly", "LowLowAlarmIsReadOnly", "DigitalAlarmIsReadOnly", "ROCAlarmIsReadOnly"
                ' IsReadOnly is derived, not stored. It is True when m_ReadOnlyValue is set, or
                ' when the source is nonzero and is none of FileBinary, FileText, FileXML or
                ' OPCItem, or when the data type is any of the six array types. For example, a
                ' scalar FileText parameter without m_ReadOnlyValue reads False, and the same
                ' parameter with an ArrayDouble type reads True. The source enum member whose
                ' value is 0 never makes a parameter read-only by source alone. VB And and Or on
                ' Booleans evaluate every operand, so each comparison runs every time.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ReadOnlyValue Or (CBool(m_ParameterSource) And (Not (m_ParameterSource = ParameterSourceType.FileBinary)) And (Not (m_ParameterSource = ParameterSourceType.FileText)) And (Not (m_ParameterSource = ParameterSourceType.FileXML)) And (Not (m_ParameterSource = ParameterSourceType.OPCItem))) Or ((m_DataType = ClassParameter.DataTypeTypes.ArrayBool) Or (m_DataType = ClassParameter.DataTypeTypes.ArrayByte) Or (m_DataType = ClassParameter.DataTypeTypes.ArrayDouble) Or (m_DataType = ClassParameter.DataTypeTypes.ArrayInteger) Or (m_DataType = ClassParameter.DataTypeTypes.ArraySingle) Or (m_DataType = ClassParameter.DataTypeTypes.ArrayString)), m_CommonTime, True, &HC0)
            ' WriteOnlyValue and IsWriteOnly both post m_WriteOnlyValue as stored, with none of
            ' the source or data type rules that IsReadOnly applies.
            Case "WriteOnlyValue", "IsWriteOnly"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_WriteOnlyValue, m_CommonTime, True, &HC0)
            Case "SimulationRate", "HighHighAlarmSimulationRate", "HighAlarmSimulationRate", "LowAlarmSimulationRate", "LowLowAlarmSimulationRate", "DigitalAlarmSimulationRate", "ROCAlarmSimulationRate"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_SimulationRate, m_CommonTime, True, &HC0)
            Case "SimulationType", "HighHighAlarmSimulationType", "HighAlarmSimulationType", "LowAlarmSimulationType", "LowLowAlarmSimulationType", "DigitalAlarmSimulationType", "ROCAlarmSimulationType"
                ' Enum ToString posts the member name. A value with no defined member posts its
                ' number as text.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_SimulationType.ToString, m_CommonTime, True, &HC0)
            ' The three bitmask settings have no alarm-prefixed forms. Only these exact names
            ' post, and they post the stored fields unchanged.
            Case "EnableBitmask"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_EnableBitmask, m_CommonTime, True, &HC0)
            Case "BitmaskCompress"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_BitmaskCompress, m_CommonTime, True, &HC0)
            Case "Bitmask"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Bitmask, m_CommonTime, True, &HC0)

            ' Gain and Offset are posted raw from m_Gain and m_Offset. This method applies neither
            ' one to the value it posts under "Value".
            Case "Gain", "HighHighAlarmGain", "HighAlarmGain", "LowAlarmGain", "LowLowAlarmGain", "DigitalAlarmGain", "ROCAlarmGain"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Gain, m_CommonTime, True, &HC0)
            Case "Offset", "HighHighAlarmOffset", "HighAlarmOffset", "LowAlarmOffset", "LowLowAlarmOffset", "DigitalAlarmOffset", "ROCAlarmOffset"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Offset, m_CommonTime, True, &HC0)
            Case "DataSource", "HighHighAlarmDataSource", "HighAlarmDataSource", "LowAlarmDataSource", "LowLowAlarmDataSource", "DigitalAlarmDataSource", "ROCAlarmDataSource"
                ' The data source is posted as its enum member name, as with the other enum-valued
                ' settings.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterSource.ToString, m_CommonTime, True, &HC0)
            ' The text posted is the enum member name from ToString, for example DoubleFloat. When
            ' written back, WriteValueForProperty also accepts the short texts in s_EnumTexts, so
            ' "Float" sets DataTypeTypes.DoubleFloat as well.
            Case "DataType"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_DataType.ToString, m_CommonTime, True, &HC0)
            ' With no OPC item object the address posts "", never Nothing, so clients always
            ' receive a string.
            Case "OPCItem", "HighHighAlarmOPCItem", "HighAlarmOPCItem", "LowAlarmOPCItem", "LowLowAlarmOPCItem", "DigitalAlarmOPCItem", "ROCAlarmOPCItem"
                Dim OPCItemStrToSend As String
                If m_ParameterOPCItem Is Nothing Then
                    OPCItemStrToSend = ""
                Else
                    OPCItemStrToSend = m_ParameterOPCItem.m_OPCItem
                End If
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, OPCItemStrToSend, m_CommonTime, True, &HC0)
            Case "Tag", "HighHighAlarmTag", "HighAlarmTag", "LowAlarmTag", "LowLowAlarmTag", "DigitalAlarmTag", "ROCAlarmTag"
                ' WriteValueForProperty maps a written Tag to the TagClientItem property, which
                ' pairs with the m_TagClientItem read here.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_TagClientItem, m_CommonTime, True, &HC0)
            Case "DriverInterface", "HighHighAlarmDriverInterface", "HighAlarmDriverInterface", "LowAlarmDriverInterface", "LowLowAlarmDriverInterface", "DigitalAlarmDriverInterface", "ROCAlarmDriverInterface"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_DriverInterface, m_CommonTime, True, &HC0)
            Case "Calculation", "HighHighAlarmCalculation", "HighAlarmCalculation", "LowAlarmCalculation", "LowLowAlarmCalculation", "DigitalAlarmCalculation", "ROCAlarmCalculation"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Calculation, m_CommonTime, True, &HC0)
            ' These JSON structure settings are not related to the JSON- prefix handled above.
            ' They post stored configuration text, not a field extracted from the value.
            Case "JSONStructure"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_JSONStructure, m_CommonTime, True, &HC0)
            Case "JSONStructureFromTag"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_JSONStructureFromTag, m_CommonTime, True, &HC0)
            Case "JSONStructureTag"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_JSONStructureTag, m_CommonTime, True, &HC0)
            Case "KeysAndTags"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_KeysAndTags, m_CommonTime, True, &HC0)
            Case "UDPClientTag", "HighHighAlarmUDPClientTag", "HighAlarmUDPClientTag", "LowAlarmUDPClientTag", "LowLowAlarmUDPClientTag", "DigitalAlarmUDPClientTag", "ROCAlarmUDPClientTag"
                ' A written UDPClientTag maps to UDPClientItem in s_ClientPropertyNames, which
                ' pairs with the m_UDPClientItem read here.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_UDPClientItem, m_CommonTime, True, &HC0)
            ' The six quality counters exist only on the value parameter. Requests on any other
            ' parameter fall into this Case and post nothing.
            Case "Quality_BadReadCount", "Quality_GoodReadCount", "Quality_BadWriteCount", "Quality_GoodWriteCount", "Quality_BadCount", "Quality_GoodCount"
                If isValueParam Then
                    ' m_QualityValueNeedsPosting is raised on every counter request, before and
                    ' independent of the post that follows.
                    m_QualityValueNeedsPosting = True
                    ' The inner Select picks one counter. Each counter is stamped with
                    ' m_LastTimeStamp rather than m_CommonTime, so counts carry the time of the
                    ' last value.
                    Select Case localParameterNameToRefresh
                        Case "Quality_BadReadCount"
                            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Quality_BadReadCount, m_LastTimeStamp, True, &HC0)
                        Case "Quality_GoodReadCount"
                            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Quality_GoodReadCount, m_LastTimeStamp, True, &HC0)
                        Case "Quality_BadWriteCount"
                            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Quality_BadWriteCount, m_LastTimeStamp, True, &HC0)
                        Case "Quality_GoodWriteCount"
                            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Quality_GoodWriteCount, m_LastTimeStamp, True, &HC0)
                        Case "Quality_BadCount"
                            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Quality_BadCount, m_LastTimeStamp, True, &HC0)
                        Case "Quality_GoodCount"
                            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Quality_GoodCount, m_LastTimeStamp, True, &HC0)
                    End Select
                End If
            ' Bad and good quality times are only posted for the value parameter. The first
            ' request also registers UpdateQualityTime, so the times start accumulating only once
            ' a client has asked for one of them.
            Case "Quality_BadTime", "Quality_GoodTime"
                If isValueParam Then
                    ' m_QualityTrackTime is checked and set outside the lock, so two refreshes
                    ' running at once can both register. The lock plus the ContainsKey branch
                    ' keeps that safe: a second registration overwrites the entry for FullTagPath
                    ' instead of adding a duplicate key.
                    If m_QualityTrackTime = False Then
                        ' Every access to the shared OASTags.hashTableOfQualityTimeUpdates must
                        ' hold this lock, because other parameters register into the same table
                        ' from their own refresh calls.
                        SyncLock OASTags.hashTableOfQualityTimeUpdates
                            If OASTags.hashTableOfQualityTimeUpdates.ContainsKey(FullTagPath) Then
                                ' Replacing the entry keeps one entry per FullTagPath. The table
                                ' then holds the UpdateQualityTime of whichever parameter under
                                ' that path registered last.
                                OASTags.hashTableOfQualityTimeUpdates.Item(FullTagPath) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf UpdateQualityTime)
                            Else
                                OASTags.hashTableOfQualityTimeUpdates.Add(FullTagPath, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf UpdateQualityTime))
                            End If
                        End SyncLock
                        ' The flag is set only after the delegate is stored. Later Quality_BadTime
                        ' or Quality_GoodTime requests then skip the table and just post the
                        ' current totals.
                        m_QualityTrackTime = True
                    End If
                    ' These totals are posted as they stand at this moment, stamped with
                    ' m_LastTimeStamp. Any time gathered after registration appears on later
                    ' refreshes.
                    Select Case localParameterNameToRefresh
                        Case "Quality_BadTime"
                            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Quality_BadTime, m_LastTimeStamp, True, &HC0)
                        Case "Quality_GoodTime"
                            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_Quality_GoodTime, m_LastTimeStamp, True, &HC0)
                    End Select
                End If
            ' With no alarm object, this default is stamped with the current clock (UTC or local
            ' per ModuleCommon.TimeStampIsUTC) rather than m_CommonTime. The timestamp therefore
            ' moves on every refresh even though the value stays False. A real alarm setting keeps
            ' m_CommonTime.
            Case "HighHighAlarmEnableWithTag", "HighAlarmEnableWithTag", "LowAlarmEnableWithTag", "LowLowAlarmEnableWithTag", "DigitalAlarmEnableWithTag", "ROCAlarmEnableWithTag"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_AlarmEnableWithTag, m_CommonTime, True, &HC0)
                End If
            Case "HighHighAlarmEnableTag", "HighAlarmEnableTag", "LowAlarmEnableTag", "LowLowAlarmEnableTag", "DigitalAlarmEnableTag", "ROCAlarmEnableTag"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    ' With no alarm object the enable tag name posts "" rather than False, so the
                    ' client tag always holds text, the same type as a configured tag name.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_AlarmEnableTag, m_CommonTime, True, &HC0)
                End If
            ' These names also come with an Alarms prefix. WriteValueForProperty drops "Alarms"
            ' only from names that also contain "RangeDisable", so AlarmsDailyTimeRangeDisable is
            ' written as DailyTimeRangeDisable, the same as HighAlarmDailyTimeRangeDisable once
            ' its prefix is stripped.
            Case "AlarmsDailyTimeRangeDisable", "HighHighAlarmDailyTimeRangeDisable", "HighAlarmDailyTimeRangeDisable", "LowAlarmDailyTimeRangeDisable", "LowLowAlarmDailyTimeRangeDisable", "DigitalAlarmDailyTimeRangeDisable", "ROCAlarmDailyTimeRangeDisable"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DailyTimeRangeDisable, m_CommonTime, True, &HC0)
                End If
            ' With no alarm object, the start hour, start minute, end hour and end minute all post
            ' 0. Each of these defaults is stamped with the live clock, like the other alarm
            ' defaults that use tsToUseForClientTag.
            Case "AlarmsDailyTimeRangeDisableStartHour", "HighHighAlarmDailyTimeRangeDisableStartHour", "HighAlarmDailyTimeRangeDisableStartHour", "LowAlarmDailyTimeRangeDisableStartHour", "LowLowAlarmDailyTimeRangeDisableStartHour", "DigitalAlarmDailyTimeRangeDisableStartHour", "ROCAlarmDailyTimeRangeDisableStartHour"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DailyTimeRangeDisableStartHour, m_CommonTime, True, &HC0)
                End If
            Case "AlarmsDailyTimeRangeDisableStartMinute", "HighHighAlarmDailyTimeRangeDisableStartMinute", "HighAlarmDailyTimeRangeDisableStartMinute", "LowAlarmDailyTimeRangeDisableStartMinute", "LowLowAlarmDailyTimeRangeDisableStartMinute", "DigitalAlarmDailyTimeRangeDisableStartMinute", "ROCAlarmDailyTimeRangeDisableStartMinute"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute, m_CommonTime, True, &HC0)
                End If
            Case "AlarmsDailyTimeRangeDisableEndHour", "HighHighAlarmDailyTimeRangeDisableEndHour", "HighAlarmDailyTimeRangeDisableEndHour", "LowAlarmDailyTimeRangeDisableEndHour", "LowLowAlarmDailyTimeRangeDisableEndHour", "DigitalAlarmDailyTimeRangeDisableEndHour", "ROCAlarmDailyTimeRangeDisableEndHour"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DailyTimeRangeDisableEndHour, m_CommonTime, True, &HC0)
                End If
            Case "AlarmsDailyTimeRangeDisableEndMinute", "HighHighAlarmDailyTimeRangeDisableEndMinute", "HighAlarmDailyTimeRangeDisableEndMinute", "LowAlarmDailyTimeRangeDisableEndMinute", "LowLowAlarmDailyTimeRangeDisableEndMinute", "DigitalAlarmDailyTimeRangeDisableEndMinute", "ROCAlarmDailyTimeRangeDisableEndMinute"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute, m_CommonTime, True, &HC0)
                End If
            ' The on/off flag for the date range defaults to False with no alarm object. The start
            ' and end dates below default to Date.MinValue.
            Case "AlarmsDateRangeDisable", "HighHighAlarmDateRangeDisable", "HighAlarmDateRangeDisable", "LowAlarmDateRangeDisable", "LowLowAlarmDateRangeDisable", "DigitalAlarmDateRangeDisable", "ROCAlarmDateRangeDisable"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DateRangeDisable, m_CommonTime, True, &HC0)
                End If
            Case "AlarmsDateRangeDisableStart", "HighHighAlarmDateRangeDisableStart", "HighAlarmDateRangeDisableStart", "LowAlarmDateRangeDisableStart", "LowLowAlarmDateRangeDisableStart", "DigitalAlarmDateRangeDisableStart", "ROCAlarmDateRangeDisableStart"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    ' Date.MinValue stands for "no start date" when there is no alarm object.
                    ' Clients comparing against it see the earliest DateTime .NET can hold.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, Date.MinValue, tsToUseForClientTag, True, &HC0)
                Else
                    ' A configured start date is posted as a DateTime value, not as text. The
                    ' String names that follow carry its formatted form.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DateRangeDisableStart, m_CommonTime, True, &HC0)
                End If
            ' WriteValueForProperty maps the written String names to the DateRangeDisableStart
            ' property. The formatted text posted here can be written back, and ConvertForProperty
            ' parses it for a DateTime target with the invariant culture first and then the
            ' current culture.
            Case "AlarmsDateRangeDisableStartString", "HighHighAlarmDateRangeDisableStartString", "HighAlarmDateRangeDisableStartString", "LowAlarmDateRangeDisableStartString", "LowLowAlarmDateRangeDisableStartString", "DigitalAlarmDateRangeDisableStartString", "ROCAlarmDateRangeDisableStartString"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    ' The no-alarm default text is built from Date.MinValue with the same short
                    ' date plus HH:mm:ss layout used for real dates.
                    Dim dtMin As DateTime = Date.MinValue
                    Dim tsString As String
                    ' Formatting sits in a Try so that a culture or calendar that cannot render
                    ' the date posts a bad-quality Nothing rather than throwing out of the
                    ' refresh.
                    Try
                        tsString = dtMin.ToShortDateString & " " & dtMin.ToString("HH:mm:ss")
                        OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, tsString, tsToUseForClientTag, True, &HC0)
                    Catch ex As Exception
                        ' The failure post uses m_CommonTime and quality False, unlike the success
                        ' post just above, which uses the live clock.
                        OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, Nothing, m_CommonTime, False, &HC0)
                    End Try
                Else
                    Dim tsString As String
                    Try
                        ' Real start dates use the current culture's short date followed by
                        ' 24-hour time. A formatting failure falls into the same bad-quality
                        ' Nothing post.
                        tsString = m_ParameterAlarm.m_DateRangeDisableStart.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableStart.ToString("HH:mm:ss")
                        OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, tsString, m_CommonTime, True, &HC0)
                    Catch ex As Exception
                        OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, Nothing, m_CommonTime, False, &HC0)
                    End Try
                End If
            Case "AlarmsDateRangeDisableEnd", "HighHighAlarmDateRangeDisableEnd", "HighAlarmDateRangeDisableEnd", "LowAlarmDateRangeDisableEnd", "LowLowAlarmDateRangeDisableEnd", "DigitalAlarmDateRangeDisableEnd", "ROCAlarmDateRangeDisableEnd"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    ' The end date also defaults to Date.MinValue. With no alarm object, start and
                    ' end post the same value and both are stamped with the live clock.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, Date.MinValue, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DateRangeDisableEnd, m_CommonTime, True, &HC0)
                End If
            Case "AlarmsDateRangeDisableEndString", "HighHighAlarmDateRangeDisableEndString", "HighAlarmDateRangeDisableEndString", "LowAlarmDateRangeDisableEndString", "LowLowAlarmDateRangeDisableEndString", "DigitalAlarmDateRangeDisableEndString", "ROCAlarmDateRangeDisableEndString"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    Dim dtMin As DateTime = Date.MinValue
                    Dim tsString As String
                    Try
                        ' This is the same text as the start default, because both are built from
                        ' Date.MinValue with the same short date plus HH:mm:ss layout.
                        tsString = dtMin.ToShortDateString & " " & dtMin.ToString("HH:mm:ss")
                        OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, tsString, tsToUseForClientTag, True, &HC0)
                    Catch ex As Exception
                        OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, Nothing, m_CommonTime, False, &HC0)
                    End Try
                Else
                    Dim tsString As String
                    Try
                        ' Same layout and failure handling as the start date string, applied to
                        ' m_DateRangeDisableEnd.
                        tsString = m_ParameterAlarm.m_DateRangeDisableEnd.ToShortDateString & " " & m_ParameterAlarm.m_DateRangeDisableEnd.ToString("HH:mm:ss")
                        OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, tsString, m_CommonTime, True, &HC0)
                    Catch ex As Exception
                        OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, Nothing, m_CommonTime, False, &HC0)
                    End Try
                End If
            ' With no alarm object, the group posts "", the priority posts 0 and the deadband
            ' posts 0.0, each stamped with the live clock.
            Case "HighHighAlarmGroup", "HighAlarmGroup", "LowAlarmGroup", "LowLowAlarmGroup", "DigitalAlarmGroup", "ROCAlarmGroup"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_AlarmGroup, m_CommonTime, True, &HC0)
                End If
            Case "HighHighAlarmPriority", "HighAlarmPriority", "LowAlarmPriority", "LowLowAlarmPriority", "DigitalAlarmPriority", "ROCAlarmPriority"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_AlarmPriority, m_CommonTime, True, &HC0)
                End If
            ' Only five deadband names appear here. A DigitalAlarmDeadband request matches no Case
            ' and posts nothing.
            Case "HighHighAlarmDeadband", "HighAlarmDeadband", "LowAlarmDeadband", "LowLowAlarmDeadband", "ROCAlarmDeadband"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    ' 0.0 is a Double literal, so the deadband default posts as a Double, while
                    ' the priority default above posts the Integer 0.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0.0, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_AlarmDeadband, m_CommonTime, True, &HC0)
                End If
            ' ROCAlarmType has no other prefix form. WriteValueForProperty skips prefix stripping
            ' for this exact name, so a write targets a property called ROCAlarmType instead of
            ' one called Type.
            Case "ROCAlarmType"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    ' With no alarm object the ROC type reads as "NegativeAndPositive", the same
                    ' text an alarm set to that type would post.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "NegativeAndPositive", tsToUseForClientTag, True, &HC0)
                Else
                    Dim rocAlarmTypeString As String = ""
                    ' The posted text matches the enum member names exactly, including
                    ' "PostiveOnly", so clients must compare against these strings. A value
                    ' outside the three cases posts "".
                    Select Case m_ParameterAlarm.m_ROCAlarmType
                        Case ROCAlarmType.NegativeAndPositive
                            rocAlarmTypeString = "NegativeAndPositive"
                        Case ROCAlarmType.NegativeOnly
                            rocAlarmTypeString = "NegativeOnly"
                        Case ROCAlarmType.PositiveOnly
                            rocAlarmTypeString = "PostiveOnly"
                    End Select
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, rocAlarmTypeString, m_CommonTime, True, &HC0)
                End If
            ' ROCAlarmSampleRate shares m_AlarmDelayTime with the level alarms' TimeDelay names,
            ' so rate-of-change alarms report their sample rate from the same field.
            Case "HighHighAlarmTimeDelay", "HighAlarmTimeDelay", "LowAlarmTimeDelay", "LowLowAlarmTimeDelay", "DigitalAlarmTimeDelay", "ROCAlarmSampleRate"
                If m_ParameterAlarm Is Nothing Then
                    Dim tsToUseForClientTag As DateTime
                    If ModuleCommon.TimeStampIsUTC Then
                        tsToUseForClientTag = DateTime.UtcNow
                    Else
                        tsToUseForClientTag = DateTime.Now
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, tsToUseForClientTag, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_AlarmDelayTime, m_CommonTime, True, &HC0)
                End If
            ' TrimAtFirstNull, ResetValue and ResetTimeDelay have no prefixed forms and post their
            ' stored fields unchanged.
            Case "TrimAtFirstNull"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_TrimAtFirstNull, m_CommonTime, True, &HC0)
            Case "ResetValue"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ResetValue, m_CommonTime, True, &HC0)
            Case "ResetTimeDelay"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ResetTimeDelay, m_CommonTime, True, &HC0)
            ' A written TrendPoint maps to IsTrendPoint through s_ClientPropertyNames, which pairs
            ' with the m_IsTrendPoint read here.
            Case "TrendPoint", "HighHighAlarmTrendPoint", "HighAlarmTrendPoint", "LowAlarmTrendPoint", "LowLowAlarmTrendPoint", "DigitalAlarmTrendPoint", "ROCAlarmTrendPoint"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_IsTrendPoint, m_CommonTime, True, &HC0)
            ' Unlike the alarm defaults that use the live clock, these two acknowledge settings
            ' use m_CommonTime even with no alarm object. WriteValueForProperty maps them to
            ' EnableAlarmAck and AlarmAckGroups.
            Case "AcknowledgeAlarmsEnable"
                If m_ParameterAlarm Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_EnableAlarmAck, m_CommonTime, True, &HC0)
                End If
            Case "AcknowledgeAlarmsGroups"
                If m_ParameterAlarm Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_AlarmAckGroups, m_CommonTime, True, &HC0)
                End If
            Case "HighHighAlarmDynamicAlarmText", "HighAlarmDynamicAlarmText", "LowAlarmDynamicAlarmText", "LowLowAlarmDynamicAlarmText", "DigitalAlarmDynamicAlarmText", "ROCAlarmDynamicAlarmText"
                If m_ParameterAlarm Is Nothing Then
                    ' "None" here matches the text a configured alarm posts for NoSet, so clients
                    ' see the same word whether or not an alarm object exists.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "None", m_CommonTime, True, &HC0)
                Else
                    Dim setAlarmText As String = ""
                    ' SetAlarmTextType is posted as the SetAlarmTextTypes member's name (None, Preset,
                    ' Overwrite, Append, Calculation). Any other value posts "".
                    Select Case m_ParameterAlarm.m_SetAlarmText
                        Case SetAlarmTextTypes.None
                            setAlarmText = "None"
                        Case SetAlarmTextTypes.Preset
                            setAlarmText = "Preset"
                        Case SetAlarmTextTypes.Overwrite
                            setAlarmText = "Overwrite"
                        Case SetAlarmTextTypes.Append
                            setAlarmText = "Append"
                        Case SetAlarmTextTypes.Calculation
                            setAlarmText = "Calculation"
                    End Select
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, setAlarmText, m_CommonTime, True, &HC0)
                End If
            ' With no alarm object, the dynamic text tag and calculation post "" stamped with
            ' m_CommonTime. On write, they map to SetAlarmTextTag and SetAlarmTextCalculation
            ' after the prefix is stripped.
            Case "HighHighAlarmDynamicAlarmTextTag", "HighAlarmDynamicAlarmTextTag", "LowAlarmDynamicAlarmTextTag", "LowLowAlarmDynamicAlarmTextTag", "DigitalAlarmDynamicAlarmTextTag", "ROCAlarmDynamicAlarmTextTag"
                If m_ParameterAlarm Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_SetAlarmTextTag, m_CommonTime, True, &HC0)
                End If
            Case "HighHighAlarmDynamicAlarmTextCalculation", "HighAlarmDynamicAlarmTextCalculation", "LowAlarmDynamicAlarmTextCalculation", "LowLowAlarmDynamicAlarmTextCalculation", "DigitalAlarmDynamicAlarmTextCalculation", "ROCAlarmDynamicAlarmTextCalculation"
                If m_ParameterAlarm Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_SetAlarmTextCalculation, m_CommonTime, True, &HC0)
                End If
            ' Only the digital alarm has append texts. WriteValueForProperty keeps names starting
            ' DigitalAlarmTextAppend whole, so a write targets the DigitalAlarmTextAppendTrue or
            ' DigitalAlarmTextAppendFalse property by its full name.
            Case "DigitalAlarmTextAppendTrue"
                If m_ParameterAlarm Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DigitalAlarmTextAppendTrue, m_CommonTime, True, &HC0)
                End If
            Case "DigitalAlarmTextAppendFalse"
                If m_ParameterAlarm Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_DigitalAlarmTextAppendFalse, m_CommonTime, True, &HC0)
                End If
            Case "HighHighAlarmLogAsEvent", "HighAlarmLogAsEvent", "LowAlarmLogAsEvent", "LowLowAlarmLogAsEvent", "DigitalAlarmLogAsEvent", "ROCAlarmLogAsEvent"
                If m_ParameterAlarm Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterAlarm.m_LogAsEvent, m_CommonTime, True, &HC0)
                End If
            Case "HighHighAlarmTimeStampOffset", "HighAlarmTimeStampOffset", "LowAlarmTimeStampOffset", "LowLowAlarmTimeStampOffset", "DigitalAlarmTimeStampOffset", "ROCAlarmTimeStampOffset"
                ' The timestamp offset hours are posted directly from m_TimeStampOffsetHours and
                ' do not need an alarm object.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_TimeStampOffsetHours, m_CommonTime, True, &HC0)
            ' These read m_ParameterTimeOnAndCount, another optional sub-object. All of their
            ' defaults use m_CommonTime and not the live clock. A written TimeOnAndCountsEnable
            ' maps to TimeOnAndCountEnable.
            Case "TimeOnAndCountsEnable", "HighHighAlarmTimeOnAndCountsEnable", "HighAlarmTimeOnAndCountsEnable", "LowAlarmTimeOnAndCountsEnable", "LowLowAlarmTimeOnAndCountsEnable", "DigitalAlarmTimeOnAndCountsEnable", "ROCAlarmTimeOnAndCountsEnable"
                If m_ParameterTimeOnAndCount Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable, m_CommonTime, True, &HC0)
                End If
            Case "TimeOnAndCountsDailyResetHour", "HighHighAlarmTimeOnAndCountsDailyResetHour", "HighAlarmTimeOnAndCountsDailyResetHour", "LowAlarmTimeOnAndCountsDailyResetHour", "LowLowAlarmTimeOnAndCountsDailyResetHour", "DigitalAlarmTimeOnAndCountsDailyResetHour", "ROCAlarmTimeOnAndCountsDailyResetHour"
                If m_ParameterTimeOnAndCount Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    ' On write, the daily reset names map to TimeOnAndCountCurrentDayResetHour and
                    ' TimeOnAndCountCurrentDayResetMinute, which pair with the fields read here.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetHour, m_CommonTime, True, &HC0)
                End If
            Case "TimeOnAndCountsDailyResetMinute", "HighHighAlarmTimeOnAndCountsDailyResetMinute", "HighAlarmTimeOnAndCountsDailyResetMinute", "LowAlarmTimeOnAndCountsDailyResetMinute", "LowLowAlarmTimeOnAndCountsDailyResetMinute", "DigitalAlarmTimeOnAndCountsDailyResetMinute", "ROCAlarmTimeOnAndCountsDailyResetMinute"
                If m_ParameterTimeOnAndCount Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetMinute, m_CommonTime, True, &HC0)
                End If
            Case "TimeOnAndCountsPeriod1", "HighHighAlarmTimeOnAndCountsPeriod1", "HighAlarmTimeOnAndCountsPeriod1", "LowAlarmTimeOnAndCountsPeriod1", "LowLowAlarmTimeOnAndCountsPeriod1", "DigitalAlarmTimeOnAndCountsPeriod1", "ROCAlarmTimeOnAndCountsPeriod1"
                If m_ParameterTimeOnAndCount Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    ' On write, the period names map to TimeOnAndCountPeriod1Minutes and
                    ' TimeOnAndCountPeriod2Minutes. The no-object default of 0 posts for both
                    ' periods.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod1Minutes, m_CommonTime, True, &HC0)
                End If
            Case "TimeOnAndCountsPeriod2", "HighHighAlarmTimeOnAndCountsPeriod2", "HighAlarmTimeOnAndCountsPeriod2", "LowAlarmTimeOnAndCountsPeriod2", "LowLowAlarmTimeOnAndCountsPeriod2", "DigitalAlarmTimeOnAndCountsPeriod2", "ROCAlarmTimeOnAndCountsPeriod2"
                If m_ParameterTimeOnAndCount Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod2Minutes, m_CommonTime, True, &HC0)
                End If
            ' This is the stored flag m_ResetTimeOnAndCount, mapped on write to
            ' ResetTimeOnAndCount. It is separate from the TimeOnAndCountsReset action name, which
            ' always reads back False.
            Case "TimeOnAndCountsResetEnable", "HighHighAlarmTimeOnAndCountsResetEnable", "HighAlarmTimeOnAndCountsResetEnable", "LowAlarmTimeOnAndCountsResetEnable", "LowLowAlarmTimeOnAndCountsResetEnable", "DigitalAlarmTimeOnAndCountsResetEnable", "ROCAlarmTimeOnAndCountsResetEnable"
                If m_ParameterTimeOnAndCount Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTimeOnAndCount.m_ResetTimeOnAndCount, m_CommonTime, True, &HC0)
                End If
            Case "TimeOnAndCountsResetTag", "HighHighAlarmTimeOnAndCountsResetTag", "HighAlarmTimeOnAndCountsResetTag", "LowAlarmTimeOnAndCountsResetTag", "LowLowAlarmTimeOnAndCountsResetTag", "DigitalAlarmTimeOnAndCountsResetTag", "ROCAlarmTimeOnAndCountsResetTag"
                If m_ParameterTimeOnAndCount Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTimeOnAndCount.m_ResetTimeOnAndCountTag, m_CommonTime, True, &HC0)
                End If

            ' TargetEnableOPCItem and TargetEnable are two names for the same m_TargetEnable flag.
            Case "TargetEnableOPCItem", "TargetEnable"
                If m_ParameterTarget Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTarget.m_TargetEnable, m_CommonTime, True, &HC0)
                End If
            Case "Total"
                ' Without a totalizer every Total reading posts 0 with m_CommonTime. Only a real
                ' totalizer supplies its own TotalTimestamp and TotalPreviousTimestamp.
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    ' Total and TotalSamples carry the totalizer's own TotalTimestamp, not
                    ' m_CommonTime. The previous-period values carry TotalPreviousTimestamp, so
                    ' each reports when that total was last produced.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.Total, m_ParameterTotal.TotalTimestamp, True, &HC0)
                End If
            Case "TotalPrevious"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.TotalPrevious, m_ParameterTotal.TotalPreviousTimestamp, True, &HC0)
                End If
            Case "TotalSamples"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.TotalSamples, m_ParameterTotal.TotalTimestamp, True, &HC0)
                End If
            Case "TotalPreviousSamples"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.TotalPreviousSamples, m_ParameterTotal.TotalPreviousTimestamp, True, &HC0)
                End If
            Case "TotalAverage"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    Dim avgValue As Double = 0.0
                    If m_ParameterTotal.TotalSamples > 0 Then
                        ' VB "/" always divides in floating point, so without the sample check
                        ' zero samples would give NaN or Infinity. For example, a Total of 250
                        ' over 4 samples posts 62.5, and 0 samples posts 0.0.
                        avgValue = m_ParameterTotal.Total / m_ParameterTotal.TotalSamples
                    End If
                    ' The average is stamped with TotalTimestamp, the same as Total and
                    ' TotalSamples, so all three current-period readings share one time.
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, avgValue, m_ParameterTotal.TotalTimestamp, True, &HC0)
                End If
            Case "TotalPreviousAverage"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    Dim avgValue As Double = 0.0
                    If m_ParameterTotal.TotalPreviousSamples > 0 Then
                        ' Same guard for the previous period. A TotalPrevious of 90 over 6 samples
                        ' posts 15.0, and 0 samples posts 0.0.
                        avgValue = m_ParameterTotal.TotalPrevious / m_ParameterTotal.TotalPreviousSamples
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, avgValue, m_ParameterTotal.TotalPreviousTimestamp, True, &HC0)
                End If
            Case "Total_Enable"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Enable, m_CommonTime, True, &HC0)
                End If
            ' With no totalizer, Total_Active reads True, and Total_Sample_Rate and Total_Gain
            ' read 1, so client defaults match an unconfigured totalizer, not zero.
            Case "Total_Active"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, True, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Active, m_CommonTime, True, &HC0)
                End If
            Case "Total_Active_By_Tag"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Active_By_Tag, m_CommonTime, True, &HC0)
                End If
            Case "Total_Active_Tag"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Active_Tag, m_CommonTime, True, &HC0)
                End If
            Case "Total_Sample_Rate"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 1, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Sample_Rate, m_CommonTime, True, &HC0)
                End If
            Case "Total_Gain"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 1, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Gain, m_CommonTime, True, &HC0)
                End If
            Case "Total_Gain_By_Tag"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Gain_By_Tag, m_CommonTime, True, &HC0)
                End If
            Case "Total_Gain_Tag"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Gain_Tag, m_CommonTime, True, &HC0)
                End If
            Case "Total_Initial"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Initial, m_CommonTime, True, &HC0)
                End If
            ' With no totalizer, the daily and monthly reset flags post False, and the reset hour
            ' and minute below post 0.
            Case "Total_Reset_Daily"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Reset_Daily, m_CommonTime, True, &HC0)
                End If
            Case "Total_Reset_Monthly"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Reset_Monthly, m_CommonTime, True, &HC0)
                End If
            Case "Total_Reset_Hour"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Reset_Hour, m_CommonTime, True, &HC0)
                End If
            Case "Total_Reset_Minute"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Reset_Minute, m_CommonTime, True, &HC0)
                End If
            Case "Total_Reset_By_Tag"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Reset_By_Tag, m_CommonTime, True, &HC0)
                End If
            Case "Total_Reset_Tag"
                If m_ParameterTotal Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTotal.m_Reset_Tag, m_CommonTime, True, &HC0)
                End If

                'OPC Item
            Case "TargetOPCItem"
                ' An absent target posts an empty OPC item address, and the other target settings
                ' fall back to fixed defaults.
                If m_ParameterTarget Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTarget.m_TargetOPCItem, m_CommonTime, True, &HC0)
                End If
            ' Target defaults with no target object: update rate 1.0, deadband 0.001 and write
            ' frequency 1.0, each posted as a Double.
            Case "TargetOPCUpdateRate"
                If m_ParameterTarget Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 1.0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTarget.m_TargetOPCUpdateRate, m_CommonTime, True, &HC0)
                End If
            Case "TargetFloatDeadband"
                If m_ParameterTarget Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 0.001, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTarget.m_TargetDeadband, m_CommonTime, True, &HC0)
                End If
            Case "TargetWriteContinuously"
                If m_ParameterTarget Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTarget.m_TargetWriteContinuously, m_CommonTime, True, &HC0)
                End If
            Case "TargetWriteContinuouslyFrequency"
                If m_ParameterTarget Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 1.0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterTarget.m_TargetWriteContinuouslyFrequency, m_CommonTime, True, &HC0)
                End If
            ' A written OPCEnumerate maps to OPCEnumerated through s_ClientPropertyNames, which
            ' pairs with the m_OPCEnumerated flag read here.
            Case "OPCEnumerate"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterOPCItem.m_OPCEnumerated, m_CommonTime, True, &HC0)
                End If
            Case "OPCEnumerateStrings"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    Dim opcEnumeratedValuesString As String = ""
                    If m_ParameterOPCItem Is Nothing Then
                        opcEnumeratedValuesString = ""
                    Else
                        If Not (m_ParameterOPCItem.m_OPCEnumeratedValues Is Nothing) Then
                            Dim firstValue As Boolean = False
                            ' Values are joined with "|" and no escaping. Values "Off", "On",
                            ' "Fault" become "Off|On|Fault", and a Nothing or empty list posts "".
                            ' A value that itself contains "|" cannot be split back apart by a
                            ' client.
                            For Each opcEnumeratedValue As String In m_ParameterOPCItem.m_OPCEnumeratedValues
                                ' firstValue turns True after the first item, so the separator
                                ' goes between items and never leads or trails.
                                If firstValue Then
                                    opcEnumeratedValuesString = opcEnumeratedValuesString & "|"
                                End If
                                opcEnumeratedValuesString = opcEnumeratedValuesString & opcEnumeratedValue
                                firstValue = True
                            Next
                        End If
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, opcEnumeratedValuesString, m_CommonTime, True, &HC0)
                End If
            Case "UseEnumeratedIndex"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterOPCItem.m_UseEnumeratedIndex, m_CommonTime, True, &HC0)
                End If
            Case "EnumeratedIndex"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    Dim enumeratedIndexString As String = ""
                    If m_ParameterOPCItem Is Nothing Then
                        enumeratedIndexString = ""
                    Else
                        If Not (m_ParameterOPCItem.m_EnumeratedIndex Is Nothing) Then
                            Dim firstValue As Boolean = False
                            ' Indexes are joined the same way. Indexes 0, 2 and 5 post "0|2|5",
                            ' and no indexes post "".
                            For Each enumeratedIndex As Integer In m_ParameterOPCItem.m_EnumeratedIndex
                                If firstValue Then
                                    enumeratedIndexString = enumeratedIndexString & "|"
                                End If
                                ' Integer.ToString with no arguments formats with the current
                                ' culture. Each index is appended as that text.
                                enumeratedIndexString = enumeratedIndexString & enumeratedIndex.ToString
                                firstValue = True
                            Next
                        End If
                    End If
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, enumeratedIndexString, m_CommonTime, True, &HC0)
                End If

            ' A written OPCDeviceReadTag maps to DeviceReadTag, and with no OPC item object it
            ' posts "" here.
            Case "OPCDeviceReadTag", "HighHighAlarmOPCDeviceReadTag", "HighAlarmOPCDeviceReadTag", "LowAlarmOPCDeviceReadTag", "LowLowAlarmOPCDeviceReadTag", "DigitalAlarmOPCDeviceReadTag", "ROCAlarmOPCDeviceReadTag"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterOPCItem.m_DeviceReadTag, m_CommonTime, True, &HC0)
                End If
            ' AB and Siemens addresses post "" when the matching device tag object is absent.
            Case "ABAddress", "HighHighAlarmABAddress", "HighAlarmABAddress", "LowAlarmABAddress", "LowLowAlarmABAddress", "DigitalAlarmABAddress", "ROCAlarmABAddress"
                ' AB
                If m_ParameterABLogixTag Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterABLogixTag.m_ABLogixAddress, m_CommonTime, True, &HC0)
                End If
            ' This reads m_ParameterSiemensTag.m_Address. ABAddress maps to ABLogixAddress on
            ' write, while SiemensAddress has no entry in s_ClientPropertyNames and is written
            ' under its own name.
            Case "SiemensAddress", "HighHighAlarmSiemensAddress", "HighAlarmSiemensAddress", "LowAlarmSiemensAddress", "LowLowAlarmSiemensAddress", "DigitalAlarmSiemensAddress", "ROCAlarmSiemensAddress"
                If m_ParameterSiemensTag Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, "", m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterSiemensTag.m_Address, m_CommonTime, True, &HC0)
                End If
            ' A written OPCDeviceRead maps to EnableDeviceRead, which pairs with the
            ' m_EnableDeviceRead flag read here. It defaults to False with no OPC item object.
            Case "OPCDeviceRead", "HighHighAlarmOPCDeviceRead", "HighAlarmOPCDeviceRead", "LowAlarmOPCDeviceRead", "LowLowAlarmOPCDeviceRead", "DigitalAlarmOPCDeviceRead", "ROCAlarmOPCDeviceRead"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterOPCItem.m_EnableDeviceRead, m_CommonTime, True, &HC0)
                End If
            Case "OPCEnableComm", "HighHighAlarmOPCEnableComm", "HighAlarmOPCEnableComm", "LowAlarmOPCEnableComm", "LowLowAlarmOPCEnableComm", "DigitalAlarmOPCEnableComm", "ROCAlarmOPCEnableComm"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterOPCItem.m_OPCEnableComm, m_CommonTime, True, &HC0)
                End If
            ' The comm enable tag defaults to Boolean False here, not to the empty string the
            ' other Tag names use.
            Case "OPCEnableCommTag", "HighHighAlarmOPCEnableCommTag", "HighAlarmOPCEnableCommTag", "LowAlarmOPCEnableCommTag", "LowLowAlarmOPCEnableCommTag", "DigitalAlarmOPCEnableCommTag", "ROCAlarmOPCEnableCommTag"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, False, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterOPCItem.m_OPCEnableCommTag, m_CommonTime, True, &HC0)
                End If
            ' This setting is read from the parameter itself, not from the OPC item, so it posts
            ' even without an OPC item object. On write it maps to OverrideOPCQualityOnBadQuality.
            Case "OverrideOPCQualityWhenBad", "HighHighAlarmOverrideOPCQualityWhenBad", "HighAlarmOverrideOPCQualityWhenBad", "LowAlarmOverrideOPCQualityWhenBad", "LowLowAlarmOverrideOPCQualityWhenBad", "DigitalAlarmOverrideOPCQualityWhenBad", "ROCAlarmOverrideOPCQualityWhenBad"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_OverrideOPCQualityOnBadQuality, m_CommonTime, True, &HC0)
            ' With no OPC item object, keep-on-scan reads True, unlike the other OPC item flags,
            ' which default to False.
            Case "OPCItemKeepOnScan"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, True, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterOPCItem.m_KeepOPCItemOnScan, m_CommonTime, True, &HC0)
                End If
            ' 1.0 is the no-item update rate. It is a Double literal, the same as the target rate
            ' default.
            Case "OPCUpdateRate", "HighHighAlarmOPCUpdateRate", "HighAlarmOPCUpdateRate", "LowAlarmOPCUpdateRate", "LowLowAlarmOPCUpdateRate", "DigitalAlarmOPCUpdateRate", "ROCAlarmOPCUpdateRate"
                If m_ParameterOPCItem Is Nothing Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, 1.0, m_CommonTime, True, &HC0)
                Else
                    OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_ParameterOPCItem.m_OPCUpdateRate, m_CommonTime, True, &HC0)
                End If
            Case "DefaultValueDataTypeWhenBad", "HighHighAlarmDefaultValueDataTypeWhenBad", "HighAlarmDefaultValueDataTypeWhenBad", "LowAlarmDefaultValueDataTypeWhenBad", "LowLowAlarmDefaultValueDataTypeWhenBad", "DigitalAlarmDefaultValueDataTypeWhenBad", "ROCAlarmDefaultValueDataTypeWhenBad"
                ' The default value type and source-when-bad settings are posted as enum names.
                ' The default value itself is posted as stored.
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_DefaultValueType.ToString, m_CommonTime, True, &HC0)
            ' On write, DefaultValueWhenBad maps to DefaultValue and DefaultValueDataTypeWhenBad
            ' maps to DefaultValueType. These are the fields posted by this Case and the one
            ' above.
            Case "DefaultValueWhenBad", "HighHighAlarmDefaultValueWhenBad", "HighAlarmDefaultValueWhenBad", "LowAlarmDefaultValueWhenBad", "LowLowAlarmDefaultValueWhenBad", "DigitalAlarmDefaultValueWhenBad", "ROCAlarmDefaultValueWhenBad"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_DefaultValue, m_CommonTime, True, &HC0)
            ' The source-when-bad setting posts its enum member name. A write maps SourceWhenBad
            ' to the SourceValuesOnBadQuality property.
            Case "SourceWhenBad", "HighHighAlarmSourceWhenBad", "HighAlarmSourceWhenBad", "LowAlarmSourceWhenBad", "LowLowAlarmSourceWhenBad", "DigitalAlarmSourceWhenBad", "ROCAlarmSourceWhenBad"
                OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterNameToRefresh, m_SourceValuesOnBadQuality.ToString, m_CommonTime, True, &HC0)
        End Select
    End Sub
#End Region
End Class
