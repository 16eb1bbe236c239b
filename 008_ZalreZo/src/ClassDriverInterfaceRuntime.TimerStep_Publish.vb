' Runs the publish step of one driver scan: it decides whether the driver publishes in this cycle,
' turns pending tag values into outgoing messages, and hands those messages to the writer for the
' configured driver type. The trigger comes from the publish type (continuous interval, event or
' time of day) or, for SparkplugB, from the ready flag and the topic dictionary, and pending birth
' requests in state.BirthTopicsToSend also force a pass. SparkplugB builds protobuf BIRTH and DATA
' payloads whose sequence numbers share one counter per node in m_SpBNodeSeq. The other drivers
' drain m_PublishTagValuesQueue, the period and hold dictionaries and the configured tag list into
' JSON, schema or row messages. Every message goes into one list, which a final Select on m_Driver
' dispatches once.
Imports Google.Protobuf
Imports Newtonsoft.Json.Linq

Partial Public Class ClassDriverInterfaceRuntime

    ''' <summary>
    ''' Works only through class fields and the scan state: it reads state.CurrentTime,
    ''' state.CurrentTimeForUpdates, state.LocSpBReady and state.BirthTopicsToSend, and it changes
    ''' shared fields such as m_LastPublishDateTime, m_NeedsPublish, m_ValuesPublishedOnce,
    ''' m_SpBNodeSeq, m_SpBBirthActive, m_PublishTriggerTimestamp and the publish queues. Nothing is
    ''' returned. Its only outputs are those field changes and the arrays or messages passed to
    ''' MQTT_WriteValue, m_AzureIoT_45.WriteValues or the shared Kafka, Snowflake and AWS queues at
    ''' the end. Decision, build and dispatch all happen in one call, so a message is built and
    ''' queued in the same scan that triggered it.
    ''' </summary>
    Private Sub TimerStep_Publish(state As DriverRuntimeState)


        'Save for write by exception outside of the main loop.
        m_SpBReadyForDataWrite = True

        state.StepNumber = 28

        'Now determine if we are wanting to publish. Time based publish such as interval publish, event publish, time of day, etc
        'is set at beginning of the scan cycle during "CheckForPublishTimerInterval". This would allow a time base where we only
        'want to execute code every time a side is determined to be active in a redundant system, or if the sparkplugb connection
        'is connected, or other conditions as to why a publish was not sent.

        Dim bPublishFlag As Boolean = state.LocSpBReady And m_SpBTopics_To_Publish.Count > 0 'SparkplugB is ready when there are topics to publish
        ' MinValue means no schedule or event supplied a trigger time. In that case the stored
        ' publish trigger timestamp falls back to state.CurrentTime further down. Each publish
        ' type that fires on a schedule or an event overwrites this value with the time the
        ' publish belongs to.
        Dim dtPublishTriggerTimestamp As DateTime = DateTime.MinValue

        ' SparkplugB has no publish-type scheduling here. Its births and DATA depend on the ready
        ' flag, on birth requests, on the NeedsPublish flags of its topic objects and on the
        ' one-second DATA hold below.
        If m_Driver <> DriverTypes.SparkplugB Then
            Select Case m_Publish_Type
                Case ClassOASProperties.PublishTypes.Continuous
                    'Check for publish on startup before loops have triggered
                    If m_Publish_On_Startup = True And m_ValuesPublishedOnce = False Or m_Publish_Interval <= 0 Then

                        ' The flag is raised only when something is waiting. With empty queues and
                        ' no SpB topics, this branch publishes nothing, and the Exit Select still
                        ' skips the interval timer in this scan.
                        If m_PublishTagValuesQueue.Count > 0 Or m_PublishTagValuesNewLastestValues.Count > 0 Or m_SpBTopics_To_Publish.Count > 0 Then
                            'We have values to publish, the SpB topics to publish are for receiving values, not for sending out.
                            If OASLogs.m_LogTransactionsMQTT = True Then
                                OASLogs.LogCustomString("Driver-" & m_Name, "Set to publish due to startup.")
                            End If
                            ' No trigger time is chosen on this path, so the stored trigger
                            ' timestamp becomes the scan time.
                            bPublishFlag = True
                        End If
                        Exit Select
                    End If

                    ' On the first interval scan the reference time is seeded from GetBaseDate.
                    ' The interval is converted from seconds to milliseconds, so an interval of 5
                    ' is passed as 5000. Seeding does not publish by itself: the difference check
                    ' right after it decides, in the same scan, whether the first interval has
                    ' already elapsed.
                    If Not m_LastPublishDateTimeIsSet Then
                        m_LastPublishDateTime = GetBaseDate(state.CurrentTime, m_Publish_Interval * 1000)
                        m_LastPublishDateTimeIsSet = True
                    End If

                    If m_LastPublishDateTimeIsSet Then
                        ' tsDiff is how far the current scan time is past the reference. A
                        ' negative value means the clock now reads earlier than the last publish
                        ' reference.
                        Dim tsDiff As TimeSpan = state.CurrentTime.Subtract(m_LastPublishDateTime)
                        ' Example: the reference is 12:00:10 and the clock is set back to
                        ' 11:59:50, giving -20000 ms. The reference is re-based on the new time
                        ' and a publish is forced, with the re-based time as its trigger. The
                        ' schedule then restarts from the corrected clock instead of waiting for
                        ' the old reference to come round again.
                        If tsDiff.TotalMilliseconds < 0 Then
                            'Drop everything and publish because time has been changed backwards.
                            m_LastPublishDateTime = GetBaseDate(state.CurrentTime, m_Publish_Interval * 1000)
                            m_LastPublishDateTimeIsSet = True
                            ' The re-based reference, not the raw scan time, is used as the
                            ' trigger, so the forced publish is still stamped on a reference
                            ' boundary.
                            dtPublishTriggerTimestamp = m_LastPublishDateTime
                            If OASLogs.m_LogTransactionsMQTT = True Then
                                OASLogs.LogCustomString("Driver-" & m_Name, "Set to publish due to last publish time was greater than current time. " &
                                                        "m_LastPublishDateTime: " & m_LastPublishDateTime.ToString("yyyy-MM-ddTHH:mm:ss.fff") & " state.CurrentTime: " & state.CurrentTime.ToString("yyyy-MM-ddTHH:mm:ss.fff"))
                            End If
                            bPublishFlag = True
                            Exit Select
                        End If
                        ' The interval, held in seconds, is compared here in milliseconds.
                        ' Example: interval 10, reference 12:00:00, scan at 12:00:10.250 gives a
                        ' difference of 10250, which is at least 10000, so a publish fires. A scan
                        ' at 12:00:09.990 gives 9990 and does not.
                        If tsDiff.TotalMilliseconds >= m_Publish_Interval * 1000 Then
                            'We need to publish
                            m_LastPublishDateTime = m_LastPublishDateTime.AddTicks(CLng(m_Publish_Interval * TimeSpan.TicksPerSecond))


                            ' The reference is advanced by exactly one interval (CLng of seconds
                            ' times TicksPerSecond) instead of jumping to now, which keeps
                            ' publishes on the interval grid: in the example 12:00:00 becomes
                            ' 12:00:10, not 12:00:10.250. After a stall of several intervals the
                            ' reference lags behind, so the following scans keep passing the test
                            ' and publish once per scan until it catches up. tsDiff2 re-bases the
                            ' reference through GetBaseDate if the step ever lands past the
                            ' current time.
                            Dim tsDiff2 As TimeSpan = m_LastPublishDateTime.Subtract(state.CurrentTime)
                            If tsDiff2.TotalMilliseconds > 0 Then
                                'The new last publish datetime is now later than the current datetime.
                                m_LastPublishDateTime = GetBaseDate(state.CurrentTime, m_Publish_Interval * 1000)
                            End If
                            m_LastPublishDateTimeIsSet = True
                            ' The advanced reference becomes the trigger timestamp, so data
                            ' published for this interval is stamped 12:00:10 in the example, not
                            ' at the moment the scan ran.
                            dtPublishTriggerTimestamp = m_LastPublishDateTime
                            If OASLogs.m_LogTransactionsMQTT = True Then
                                OASLogs.LogCustomString("Driver-" & m_Name, "Set to publish due to last publish time was less than current time - publish interval. " &
                                                        "m_LastPublishDateTime: " & m_LastPublishDateTime.ToString("yyyy-MM-ddTHH:mm:ss.fff") & " state.CurrentTime: " & state.CurrentTime.ToString("yyyy-MM-ddTHH:mm:ss.fff") & " publishing interval: " & m_Publish_Interval.ToString)
                            End If
                            bPublishFlag = True
                        End If
                    Else 'For if not datetime is set.
                        If OASLogs.m_LogTransactionsMQTT = True Then
                            OASLogs.LogCustomString("Driver-" & m_Name, "Set to publish due to last publish time has not been set.")
                        End If
                        bPublishFlag = True
                    End If

                Case ClassOASProperties.PublishTypes.Event_x_Driven
                    ' m_NeedsPublish is raised elsewhere when an event arrives. It is cleared
                    ' further down only when this method enters the publish block, so an event
                    ' stays pending across scans until a pass actually publishes.
                    ' m_PublishEventTimestamp carries the event's own time into the trigger
                    ' timestamp, replacing the scan time.
                    If m_NeedsPublish Then
                        'We have an event to publish and will replace the time here for proper tag value throwing.
                        dtPublishTriggerTimestamp = m_PublishEventTimestamp
                        bPublishFlag = True
                    End If

                Case ClassOASProperties.PublishTypes.Specific_x_Time_x_of_x_Day
                    Dim bExecutePublish As Boolean = False
                    ' This type publishes at most once per calendar day. m_LastDayExecuted holds
                    ' the day-of-month number (1 to 31) of the last time-of-day publish. The clock
                    ' is read directly from DateTime.UtcNow or DateTime.Now, chosen by
                    ' ModuleCommon.TimeStampIsUTC, and not from state.CurrentTime, so this
                    ' schedule follows the system clock even when the scan time differs.
                    If (ModuleCommon.TimeStampIsUTC AndAlso m_LastDayExecuted <> DateTime.UtcNow.Day) OrElse (Not ModuleCommon.TimeStampIsUTC AndAlso m_LastDayExecuted <> DateTime.Now.Day) Then
                        bExecutePublish = True
                    End If
                    If bExecutePublish Then
                        ' dTime is the time elapsed since midnight in the chosen clock. It is
                        ' compared with m_Publish_Time_of_Day, which is also a TimeSpan since
                        ' midnight.
                        Dim dTime As TimeSpan = If(ModuleCommon.TimeStampIsUTC, DateTime.UtcNow.TimeOfDay, DateTime.Now.TimeOfDay)
                        ' CompareTo returns 1 for later and -1 for earlier, so the window is
                        ' strictly after the configured time and strictly before one minute later.
                        ' Example: with 08:30:00 configured, a scan at 08:30:20 publishes, a scan
                        ' at 08:31:05 is outside, and a scan at exactly 08:30:00.000 is also
                        ' excluded. If no scan lands inside that minute, the day gets no
                        ' time-of-day publish.
                        If dTime.CompareTo(m_Publish_Time_of_Day) = 1 And dTime.CompareTo(m_Publish_Time_of_Day.Add(TimeSpan.FromMinutes(1))) = -1 Then
                            ' The day is recorded as soon as the window is hit, so the remaining
                            ' scans in the same one-minute window do not publish again.
                            If ModuleCommon.TimeStampIsUTC Then
                                m_LastDayExecuted = DateTime.UtcNow.Day
                            Else
                                m_LastDayExecuted = DateTime.Now.Day
                            End If
                            'We use a datetime set to the day and time of day for the time when measuring if the last tag monitor interval was met.
                            'This IF needs to happen here to have the publish time fall within the correct trigger time as opposed to a 
                            'variable that we determine after the main loop.
                            'This needs to match the time kind for later actions on the legacy MQTT.
                            If ModuleCommon.TimeStampIsUTC Then
                                ' The trigger is today's date plus the configured time, with its
                                ' Kind set to match the clock, so a publish that fires at 08:30:20
                                ' is stamped 08:30:00.
                                dtPublishTriggerTimestamp = DateTime.SpecifyKind(DateTime.UtcNow.Date.Add(m_Publish_Time_of_Day), DateTimeKind.Utc)
                            Else
                                dtPublishTriggerTimestamp = DateTime.SpecifyKind(DateTime.Now.Date.Add(m_Publish_Time_of_Day), DateTimeKind.Local)
                            End If
                            bPublishFlag = True
                        End If
                    End If
            End Select
        End If

        ' A pending birth request is enough to enter this block even when no publish trigger
        ' fired, so SparkplugB rebirths are not held back by the schedule. Because the block is
        ' shared, the non-SparkplugB branch further down also runs when birth requests are
        ' present.
        If bPublishFlag Or state.BirthTopicsToSend.Count > 0 Then
            'We will need to work with a LastPublish datetime here as the sparkplugb system will update less than values when publishing occurs from "OnTagChannge" events.


            'Set the trigger we are publishing on now for the tag update. - This needs to occur here 
            If dtPublishTriggerTimestamp = DateTime.MinValue Then
                m_PublishTriggerTimestamp = state.CurrentTime
            Else
                m_PublishTriggerTimestamp = dtPublishTriggerTimestamp
            End If

            Dim bDataCanSend As Boolean = False
            If m_SpBDATASendOK Then
                ' DATA is allowed only when m_SpBDATASendOK is set and more than one second has
                ' passed since the last birth time. Example: with the last birth at 10:00:00.400,
                ' a scan at 10:00:01.401 may send DATA but one at exactly 10:00:01.400 may not,
                ' because Compare must be below zero. The test runs before this pass sends any
                ' births, so while m_SpBDATASendOK is still False, DATA cannot leave in the pass
                ' that sends the first birth.
                bDataCanSend = DateTime.Compare(m_SpBLastNBirthSentDate.AddSeconds(1), state.CurrentTime) < 0
            End If

            ' Only node-level births set this flag, both the full NBIRTH and the basic one. Device
            ' births do not, so only a node birth re-arms m_SpBDATASendOK and the birth time at
            ' the end of the SparkplugB section.
            Dim bWasBirthPublished As Boolean = False

            'Now, lets work on what we need to publish.
            m_NeedsPublish = False 'This should be reset here so the next Scan does not think there is an event.
            ' Collects every outgoing item of this pass: MqttApplicationMessage objects for
            ' SparkplugB, and ClassTopicToPublish objects (plus whatever the schema helpers add)
            ' for the other drivers. The list is dispatched once, in the final Select on m_Driver.
            Dim lstAsyncPublish As New List(Of Object)
            ' Receives the value lists from the Azure Event Hubs schema route. Each inner list
            ' becomes one array written through m_AzureIoT_45 near the end.
            Dim listMQTTDataValues As New List(Of Object)

            ' On the first pass through this block every birth goes out. On later passes only the
            ' topics named in state.BirthTopicsToSend are re-birthed.
            If Not m_ValuesPublishedOnce Or state.BirthTopicsToSend.Count > 0 Then
                'We will now publish SparkplugB topics without data values to the NBIRTH and DBIRTH topics
                If m_Driver = DriverTypes.SparkplugB Then
                    ' Milliseconds from OASTime.dt1970 to the scan time, converted to ULong for
                    ' the protobuf timestamps. One value is shared by every birth payload and
                    ' every Rebirth metric in this pass. The ULong conversion cannot hold a
                    ' negative total, so a scan time before dt1970 would throw here.
                    Dim timeDiff As TimeSpan = state.CurrentTime.Subtract(OASTime.dt1970)
                    Dim millisecondsSince1970 As ULong = CType(timeDiff.TotalMilliseconds, ULong)
                    ' m_SpBBirthTopics_To_Publish maps each node birth topic to a dictionary whose
                    ' keys are that node's device birth topics. The nodes are handled one at a
                    ' time, node birth first and then its devices, so in lstAsyncPublish each
                    ' node's NBIRTH comes before its DBIRTHs, and the device sequence numbers
                    ' follow the node's reset to 0.
                    For Each KVP As KeyValuePair(Of String, Object) In m_SpBBirthTopics_To_Publish
                        Dim strBirthTopicNode As String = KVP.Key
                        ' The value must be a Dictionary(Of String, Object); only its keys are
                        ' read, as the device birth topics of this node.
                        Dim AssociatedDeviceTopicDictionary As Dictionary(Of String, Object) = CType(KVP.Value, Dictionary(Of String, Object))

                        'Now we have the information to work with per the node if we send a node publish or a device BIRTH message.
                        Dim bPublishTopic As Boolean = False
                        Dim topicObj As SpBTopicToPublish = Nothing
                        ' A node that has an entry in m_SpBTopics_To_Publish gets a full birth
                        ' built from its metric cache. A node without one gets the basic birth in
                        ' the Else branch, which carries only bdSeq and Rebirth.
                        If m_SpBTopics_To_Publish.ContainsKey(strBirthTopicNode) Then
                            topicObj = CType(m_SpBTopics_To_Publish(strBirthTopicNode), SpBTopicToPublish)
                            bPublishTopic = True
                        End If
                        If bPublishTopic Then
                            'We have selected a node to publish on for NBIRTH
                            Dim lTopic As String = topicObj.BirthTopic
                            'See if we are publishing all topics or if the state has selected just this one to publish.
                            If Not m_ValuesPublishedOnce OrElse state.BirthTopicsToSend.ContainsKey(lTopic) Then
                                topicObj.NeedsPublish = True 'sets the BIRTH topic to be published later in the loop.
                                Dim jsonMetricArray As New Google.Protobuf.Collections.RepeatedField(Of Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric)
                                ' This is the metric cache. When NeedsMetricUpdate is set, the
                                ' protobuf metric list is rebuilt from MetricsList, stored on
                                ' topicObj.Metrics, and the flag is cleared. Otherwise the list
                                ' built on an earlier pass is reused as it is. The same cache
                                ' feeds the DATA payloads later in this method, so whichever of
                                ' birth or DATA runs first after a change does the rebuild.
                                If topicObj.NeedsMetricUpdate Then
                                    For Each lMetric As KeyValuePair(Of String, Object) In topicObj.MetricsList
                                        ' Each MetricsList value must be an SpBValue. This CType
                                        ' sits outside the Try below, so a value of another type
                                        ' is not turned into a null metric.
                                        Dim oVal As SpBValue = CType(lMetric.Value, SpBValue)
                                        Dim lPayloadMetric As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                        lPayloadMetric.Datatype = oVal.DataType
                                        lPayloadMetric.Name = lMetric.Key
                                        ' The timestamp of each metric comes from its own value
                                        ' (ULongTimestamp), independent of the payload timestamp
                                        ' set on the BIRTH.
                                        lPayloadMetric.Timestamp = oVal.ULongTimestamp
                                        ' Bad quality and failed conversions both end as IsNull
                                        ' metrics. The value field is left unset, but the metric
                                        ' still carries its name, datatype and timestamp, so
                                        ' receivers learn that the metric exists.
                                        If oVal.Quality Then
                                            Try
                                                ' The datatype codes follow the trailing labels.
                                                ' Signed codes 1 to 3 go through spBConvert into the
                                                ' unsigned IntValue field, and code 4 into
                                                ' LongValue, because those protobuf fields are
                                                ' unsigned. A DataType outside 1 to 12 matches no
                                                ' case, which leaves the metric with no value and
                                                ' IsNull False.
                                                Select Case oVal.DataType
                                                    Case 1 '"Int8"
                                                        Dim sbyteValue As SByte = CType(oVal.Value, SByte)
                                                        lPayloadMetric.IntValue = spBConvert.sbyte_to_uint32(sbyteValue)
                                                    Case 2 '"Int16"
                                                        Dim shortValue As Short = CType(oVal.Value, Short)
                                                        lPayloadMetric.IntValue = spBConvert.int16_to_uint32(shortValue)
                                                    Case 3 '"Int32"
                                                        Dim intValue As Integer = CType(oVal.Value, Integer)
                                                        lPayloadMetric.IntValue = spBConvert.int32_to_uint32(intValue)
                                                    Case 4 '"Int64"
                                                        ' The Int64 case reads the stored value as a
                                                        ' DateTime and sends its Ticks. A value that cannot
                                                        ' be converted to DateTime throws and falls into the
                                                        ' Catch, which gives an IsNull metric.
                                                        Dim dateValue As DateTime = CType(oVal.Value, DateTime)
                                                        Dim longValue As Long = dateValue.Ticks
                                                        lPayloadMetric.LongValue = spBConvert.int64_to_uint64(longValue)
                                                    Case 5 '"UInt8"
                                                        Dim byteValue As Byte = CType(oVal.Value, Byte)
                                                        lPayloadMetric.IntValue = CType(byteValue, UInteger)
                                                    Case 6 '"UInt16"
                                                        Dim ushortValue As UShort = CType(oVal.Value, UShort)
                                                        lPayloadMetric.IntValue = CType(ushortValue, UInteger)
                                                    Case 7 '"UInt32"
                                                        Dim uintValue As UInteger = CType(oVal.Value, UInteger)
                                                        lPayloadMetric.IntValue = uintValue
                                                    Case 8 '"UInt64"
                                                        Dim ulongValue As ULong = CType(oVal.Value, ULong)
                                                        lPayloadMetric.LongValue = ulongValue
                                                    Case 9 '"Float"
                                                        Dim sngValue As Single = CType(oVal.Value, Single)
                                                        lPayloadMetric.FloatValue = sngValue
                                                    Case 10 '"Double"
                                                        Dim dblValue As Double = CType(oVal.Value, Double)
                                                        lPayloadMetric.DoubleValue = dblValue
                                                    Case 11 '"Boolean"
                                                        Dim blnValue As Boolean = CType(oVal.Value, Boolean)
                                                        lPayloadMetric.BooleanValue = blnValue
                                                    Case 12 '"String"
                                                        Dim strValue As String = CType(oVal.Value, String)
                                                        lPayloadMetric.StringValue = strValue
                                                End Select
                                            Catch ex As Exception
                                                lPayloadMetric.IsNull = True
                                            End Try
                                        Else
                                            lPayloadMetric.IsNull = True
                                        End If
                                        ' Metrics keep the enumeration order of MetricsList, so
                                        ' births and DATA list the metrics in the same order.
                                        jsonMetricArray.Add(lPayloadMetric)
                                    Next
                                    ' The list stored here is the cache reused by later births and
                                    ' DATA until NeedsMetricUpdate is raised again.
                                    topicObj.Metrics = jsonMetricArray
                                    topicObj.NeedsMetricUpdate = False
                                Else
                                    ' The reuse path takes the cached list unchanged. The Clone
                                    ' that follows keeps bdSeq and Rebirth out of that cached
                                    ' list.
                                    jsonMetricArray = topicObj.Metrics
                                End If
                                ' bdSeq and Rebirth go on a copy, so the cached list keeps only the
                                ' tag metrics that later births and DATA reuse.
                                jsonMetricArray = jsonMetricArray.Clone()
                                'Add bdSeq and Node Control/Rebirth to the list.
                                Dim b As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                ' bdSeq uses datatype 4, the Int64 code of the switch above. It
                                ' carries the channel's SpBWillSeq, with the channel connect time
                                ' as its timestamp; whatever value the channel holds is sent
                                ' unchanged.
                                b.Datatype = 4
                                b.Name = "bdSeq"
                                b.Timestamp = m_MQTTChannel.m_SpBConnectTime
                                b.LongValue = m_MQTTChannel.SpBWillSeq
                                b.IsNull = False
                                jsonMetricArray.Add(b)
                                Dim n As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                ' Node Control/Rebirth uses the Boolean code 11. It is always sent
                                ' as False, stamped with this pass's timestamp.
                                n.Datatype = 11
                                n.Name = "Node Control/Rebirth"
                                n.Timestamp = millisecondsSince1970
                                n.BooleanValue = False
                                n.IsNull = False
                                jsonMetricArray.Add(n)
                                'Add the metrics to the BIRTH
                                'All the required values are on the topic we are sorting through.
                                Dim BirthPayload As New Com.Cirruslink.Sparkplug.Protobuf.Payload
                                ' The payload timestamp is the pass time, while each tag metric
                                ' keeps its own value timestamp.
                                BirthPayload.Timestamp = millisecondsSince1970
                                BirthPayload.Metrics.Add(jsonMetricArray)
                                ' A node birth always restarts the node's sequence at 0 and stores
                                ' 0 in m_SpBNodeSeq. The device births and DATA that follow are
                                ' numbered 1, 2, 3 and so on from this point.
                                BirthPayload.Seq = 0
                                If m_SpBNodeSeq.ContainsKey(strBirthTopicNode) Then
                                    m_SpBNodeSeq(strBirthTopicNode) = 0
                                Else
                                    m_SpBNodeSeq.Add(strBirthTopicNode, 0)
                                End If
                                'add the BIRTH to the list.
                                Dim messageB As New MQTTnet.MqttApplicationMessage()
                                messageB.Topic = lTopic 'creates the birth topic from the current node topic for sending to the correct NBIRTH topic.
                                'we need to figure out the death topic and either toss the NBIRTH or
                                'update the DEATH section for the DBIRTH to include the metrics for the DDEATH payload.
                                'We also need to add to the active BIRTH dictionary for writes.
                                If Not m_SpBBirthActive.ContainsKey(topicObj.DeathTopic) Then m_SpBBirthActive.Add(topicObj.DeathTopic, topicObj.DeathTopic)
                                If OASLogs.m_LogTransactionsMQTT = True And m_LogDetails = True Then OASLogs.LogCustomString("Driver-" & m_Name, "Sending BIRTH topic " & lTopic)
                                ' The node birth is sent at QoS 0 (at most once) and is not
                                ' retained.
                                messageB.QualityOfServiceLevel = CType(0, MQTTnet.Protocol.MqttQualityOfServiceLevel)
                                messageB.Retain = False
                                ' ToByteArray serializes the payload now. The message carries
                                ' those bytes, so later changes to the payload object do not reach
                                ' it.
                                messageB.PayloadSegment = BirthPayload.ToByteArray
                                'Add to the async list to post
                                lstAsyncPublish.Add(messageB)
                                ' Marks that a node birth went out, which re-arms DATA at the end
                                ' of the SparkplugB section.
                                bWasBirthPublished = True
                            End If
                        Else
                            'This is where we need to publish a basic DBIRTH for a node as write values may have been queued before the devicebirth was ever published.
                            If Not m_ValuesPublishedOnce OrElse state.BirthTopicsToSend.ContainsKey(strBirthTopicNode) Then
                                ' The basic birth carries only the bdSeq and Rebirth control
                                ' metrics, because no cached tag metrics exist for this node.
                                Dim jsonMetricArray As New Google.Protobuf.Collections.RepeatedField(Of Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric)
                                Dim b As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                b.Datatype = 4
                                b.Name = "bdSeq"
                                b.Timestamp = m_MQTTChannel.m_SpBConnectTime
                                b.LongValue = m_MQTTChannel.SpBWillSeq
                                b.IsNull = False
                                jsonMetricArray.Add(b)
                                Dim n As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                n.Datatype = 11
                                n.Name = "Node Control/Rebirth"
                                n.Timestamp = millisecondsSince1970
                                n.BooleanValue = False
                                n.IsNull = False
                                jsonMetricArray.Add(n)
                                'Publish a DBIRTH with just the bdSeq and Rebirth values.
                                Dim BirthPayload As New Com.Cirruslink.Sparkplug.Protobuf.Payload
                                BirthPayload.Timestamp = millisecondsSince1970
                                BirthPayload.Metrics.Add(jsonMetricArray)
                                BirthPayload.Seq = 0
                                If m_SpBNodeSeq.ContainsKey(strBirthTopicNode) Then
                                    m_SpBNodeSeq(strBirthTopicNode) = 0
                                Else
                                    m_SpBNodeSeq.Add(strBirthTopicNode, 0)
                                End If
                                Dim messageB As New MQTTnet.MqttApplicationMessage()
                                ' The dictionary key itself is used as the publish topic.
                                messageB.Topic = strBirthTopicNode
                                'we need to figure out the death topic and either toss the NBIRTH or
                                'update the DEATH section for the DBIRTH to include the metrics for the DDEATH payload.
                                'We also need to add to the active BIRTH dictionary for writes.
                                Dim strDeathTopic As String = strBirthTopicNode.Replace("/NBIRTH/", "/NDEATH/")
                                If Not m_SpBBirthActive.ContainsKey(strDeathTopic) Then m_SpBBirthActive.Add(strDeathTopic, strDeathTopic)
                                If OASLogs.m_LogTransactionsMQTT = True And m_LogDetails = True Then OASLogs.LogCustomString("Driver-" & m_Name, "Sending BIRTH topic " & strBirthTopicNode)
                                messageB.QualityOfServiceLevel = CType(0, MQTTnet.Protocol.MqttQualityOfServiceLevel)
                                messageB.Retain = False
                                messageB.PayloadSegment = BirthPayload.ToByteArray
                                'Add to the async list to post
                                lstAsyncPublish.Add(messageB)
                                ' Counts as a node birth, so it also re-arms DATA sending and
                                ' refreshes the birth time at the end of the SparkplugB section.
                                bWasBirthPublished = True
                            End If
                        End If

                        'Now, lets add any device BIRTH publishing grouped by the node BIRTH.
                        For Each strDeviceTopic As String In AssociatedDeviceTopicDictionary.Keys
                            ' bPublishTopic and topicObj are left over from the node step, so the
                            ' flag is reset for each device. topicObj keeps its last match when no
                            ' device match is found, but it is read only while bPublishTopic is
                            ' True.
                            bPublishTopic = False
                            If m_SpBTopics_To_Publish.ContainsKey(strDeviceTopic) Then
                                'SpBTopics_To_Publish is immediately updated when new device BIRTH topics appear.
                                topicObj = CType(m_SpBTopics_To_Publish(strDeviceTopic), SpBTopicToPublish)
                                bPublishTopic = True
                            End If
                            'All the required values are on the topic we are sorting through.
                            If bPublishTopic Then
                                'We have selected a device to publish on for DBIRTH
                                Dim lTopic As String = topicObj.BirthTopic
                                'See if we are publishing all topics or if the state has selected just this one to publish.
                                If Not m_ValuesPublishedOnce OrElse state.BirthTopicsToSend.ContainsKey(lTopic) Then
                                    topicObj.NeedsPublish = True 'sets the BIRTH topic to be published later in the loop.
                                    Dim jsonMetricArray As New Google.Protobuf.Collections.RepeatedField(Of Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric)
                                    ' This is the same metric cache as for the node birth. Device
                                    ' births add no bdSeq or Rebirth metrics, so the list goes
                                    ' into the payload without cloning.
                                    If topicObj.NeedsMetricUpdate Then
                                        For Each lMetric As KeyValuePair(Of String, Object) In topicObj.MetricsList
                                            ' As in the node builder, a value that is not an
                                            ' SpBValue makes this cast throw outside the
                                            ' per-metric Try.
                                            Dim oVal As SpBValue = CType(lMetric.Value, SpBValue)
                                            Dim lPayloadMetric As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                            lPayloadMetric.Datatype = oVal.DataType
                                            lPayloadMetric.Name = lMetric.Key
                                            lPayloadMetric.Timestamp = oVal.ULongTimestamp
                                            If oVal.Quality Then
                                                Try
                                                    ' This datatype mapping exists three times: in the
                                                    ' node birth, the device birth and the DATA
                                                    ' builders. Change all three together, or BIRTH and
                                                    ' DATA would encode the same metric differently.
                                                    Select Case oVal.DataType
                                                        Case 1 '"Int8"
                                                            Dim sbyteValue As SByte = CType(oVal.Value, SByte)
                                                            lPayloadMetric.IntValue = spBConvert.sbyte_to_uint32(sbyteValue)
                                                        Case 2 '"Int16"
                                                            Dim shortValue As Short = CType(oVal.Value, Short)
                                                            lPayloadMetric.IntValue = spBConvert.int16_to_uint32(shortValue)
                                                        Case 3 '"Int32"
                                                            Dim intValue As Integer = CType(oVal.Value, Integer)
                                                            lPayloadMetric.IntValue = spBConvert.int32_to_uint32(intValue)
                                                        Case 4 '"Int64"
                                                            Dim dateValue As DateTime = CType(oVal.Value, DateTime)
                                                            Dim longValue As Long = dateValue.Ticks
                                                            lPayloadMetric.LongValue = spBConvert.int64_to_uint64(longValue)
                                                        Case 5 '"UInt8"
                                                            Dim byteValue As Byte = CType(oVal.Value, Byte)
                                                            lPayloadMetric.IntValue = CType(byteValue, UInteger)
                                                        Case 6 '"UInt16"
                                                            Dim ushortValue As UShort = CType(oVal.Value, UShort)
                                                            lPayloadMetric.IntValue = CType(ushortValue, UInteger)
                                                        Case 7 '"UInt32"
                                                            Dim uintValue As UInteger = CType(oVal.Value, UInteger)
                                                            lPayloadMetric.IntValue = uintValue
                                                        Case 8 '"UInt64"
                                                            Dim ulongValue As ULong = CType(oVal.Value, ULong)
                                                            lPayloadMetric.LongValue = ulongValue
                                                        Case 9 '"Float"
                                                            Dim sngValue As Single = CType(oVal.Value, Single)
                                                            lPayloadMetric.FloatValue = sngValue
                                                        Case 10 '"Double"
                                                            Dim dblValue As Double = CType(oVal.Value, Double)
                                                            lPayloadMetric.DoubleValue = dblValue
                                                        Case 11 '"Boolean"
                                                            Dim blnValue As Boolean = CType(oVal.Value, Boolean)
                                                            lPayloadMetric.BooleanValue = blnValue
                                                        Case 12 '"String"
                                                            Dim strValue As String = CType(oVal.Value, String)
                                                            lPayloadMetric.StringValue = strValue
                                                    End Select
                                                Catch ex As Exception
                                                    lPayloadMetric.IsNull = True
                                                End Try
                                            Else
                                                lPayloadMetric.IsNull = True
                                            End If
                                            jsonMetricArray.Add(lPayloadMetric)
                                        Next
                                        ' The cache is refreshed here too, so a following DATA for
                                        ' this device reuses this list rather than rebuilding it.
                                        topicObj.Metrics = jsonMetricArray
                                        topicObj.NeedsMetricUpdate = False
                                    Else
                                        jsonMetricArray = topicObj.Metrics
                                    End If

                                    'Add the metrics to the BIRTH
                                    'All the required values are on the topic we are sorting through.
                                    Dim BirthPayload As New Com.Cirruslink.Sparkplug.Protobuf.Payload
                                    BirthPayload.Timestamp = millisecondsSince1970
                                    ' Metrics.Add copies the list's elements into the payload's
                                    ' own repeated field, so the cached list object itself is not
                                    ' attached to the message.
                                    BirthPayload.Metrics.Add(jsonMetricArray)
                                    ' Device births share the node's counter, keyed by
                                    ' strBirthTopicNode: the value is read, incremented, wrapped
                                    ' back to 0 above 255, and stored. Example: the node birth set
                                    ' 0, so two devices get 1 and 2. A counter already at 255
                                    ' yields 0.
                                    Dim seq As ULong = 0
                                    If m_SpBNodeSeq.ContainsKey(strBirthTopicNode) Then
                                        seq = CType(m_SpBNodeSeq(strBirthTopicNode), ULong)
                                    End If
                                    seq += 1UL
                                    If seq > 255 Then
                                        seq = 0
                                    End If
                                    BirthPayload.Seq = seq
                                    If m_SpBNodeSeq.ContainsKey(strBirthTopicNode) Then
                                        m_SpBNodeSeq(strBirthTopicNode) = seq
                                    Else
                                        m_SpBNodeSeq.Add(strBirthTopicNode, seq)
                                    End If

                                    'add the BIRTH to the list.
                                    Dim messageB As New MQTTnet.MqttApplicationMessage()
                                    ' The device object's BirthTopic is used as the topic, not the
                                    ' dictionary key.
                                    messageB.Topic = lTopic 'creates the birth topic from the current device topic for sending to the correct DBIRTH topic.
                                    'We also need to add to the active BIRTH dictionary for writes.
                                    If Not m_SpBBirthActive.ContainsKey(topicObj.DeathTopic) Then m_SpBBirthActive.Add(topicObj.DeathTopic, topicObj.DeathTopic)
                                    If OASLogs.m_LogTransactionsMQTT = True And m_LogDetails = True Then OASLogs.LogCustomString("Driver-" & m_Name, "Sending BIRTH topic " & lTopic)
                                    ' Device births with a topic object use QoS 0 and no retain,
                                    ' like the node births.
                                    messageB.QualityOfServiceLevel = CType(0, MQTTnet.Protocol.MqttQualityOfServiceLevel)
                                    messageB.Retain = False
                                    messageB.PayloadSegment = BirthPayload.ToByteArray
                                    'Add to the async list to post
                                    lstAsyncPublish.Add(messageB)
                                End If
                            Else
                                'This is where we need to publish a basic DBIRTH for a device as write values may have been queued before the devicebirth was ever published.
                                If Not m_ValuesPublishedOnce OrElse state.BirthTopicsToSend.ContainsKey(strBirthTopicNode) Then
                                    'Publish a DBIRTH without metrics.
                                    Dim BirthPayload As New Com.Cirruslink.Sparkplug.Protobuf.Payload
                                    ' This payload carries a timestamp and a sequence number but
                                    ' no metrics at all.
                                    BirthPayload.Timestamp = millisecondsSince1970
                                    ' Sequence handling is the same as for other device births:
                                    ' node counter plus one, wrapping 255 to 0, and stored back.
                                    Dim seq As ULong = 0
                                    If m_SpBNodeSeq.ContainsKey(strBirthTopicNode) Then
                                        seq = CType(m_SpBNodeSeq(strBirthTopicNode), ULong)
                                    End If
                                    seq += 1UL
                                    If seq > 255 Then
                                        seq = 0
                                    End If
                                    BirthPayload.Seq = seq
                                    If m_SpBNodeSeq.ContainsKey(strBirthTopicNode) Then
                                        m_SpBNodeSeq(strBirthTopicNode) = seq
                                    Else
                                        m_SpBNodeSeq.Add(strBirthTopicNode, seq)
                                    End If
                                    Dim messageB As New MQTTnet.MqttApplicationMessage()
                                    ' The device dictionary key is used as the publish topic.
                                    messageB.Topic = strDeviceTopic
                                    'we need to figure out the death topic and either toss the NBIRTH or
                                    'update the DEATH section for the DBIRTH to include the metrics for the DDEATH payload.
                                    'We also need to add to the active BIRTH dictionary for writes.
                                    Dim strDeathTopic As String = strDeviceTopic.Replace("/DBIRTH/", "/DDEATH/")
                                    If Not m_SpBBirthActive.ContainsKey(strDeathTopic) Then m_SpBBirthActive.Add(strDeathTopic, strDeathTopic)
                                    If OASLogs.m_LogTransactionsMQTT = True And m_LogDetails = True Then OASLogs.LogCustomString("Driver-" & m_Name, "Sending BIRTH topic " & strDeviceTopic)
                                    ' This basic device birth goes out at QoS 1 (at least once),
                                    ' unlike the QoS 0 used for the other births and for DATA.
                                    messageB.QualityOfServiceLevel = CType(1, MQTTnet.Protocol.MqttQualityOfServiceLevel)
                                    messageB.Retain = False
                                    messageB.PayloadSegment = BirthPayload.ToByteArray
                                    'Add to the async list to post
                                    lstAsyncPublish.Add(messageB)
                                End If
                            End If
                        Next
                    Next
                End If

                ' Set here for every driver type after the first pass through this block. From
                ' then on only requested topics are re-birthed, and the Continuous startup publish
                ' no longer applies.
                If Not m_ValuesPublishedOnce Then
                    m_ValuesPublishedOnce = True
                End If
            End If

            'Publish Data Values to the NDATA and DDATA topics on the selected MQTT broker.
            If m_Driver = DriverTypes.SparkplugB Then
                ' While DATA is held back, topics keep their NeedsPublish flag, so their DATA goes
                ' out on the first pass after the hold ends.
                If bDataCanSend Then
                    'This is where we need to send the data values wanted. 
                    Dim timeDiff As TimeSpan = state.CurrentTime.Subtract(OASTime.dt1970)
                    ' Computed from the same scan time as the births, so births and DATA in one
                    ' pass share the same payload timestamp.
                    Dim millisecondsSince1970 As ULong = CType(timeDiff.TotalMilliseconds, ULong)
                    ' Every topic object, node or device, whose NeedsPublish flag is set yields
                    ' one DATA message on its own Topic. Birth handling sets that flag, so a topic
                    ' re-birthed in this pass also gets DATA when sending is allowed.
                    For Each KVP2 As SpBTopicToPublish In m_SpBTopics_To_Publish.Values
                        If KVP2.NeedsPublish Then
                            'This is where we set up to start the publish of the node.
                            KVP2.NeedsPublish = False 'We are setting the flag to false here since we are making the next square on the modulus wheel.

                            ' The DATA topic comes from the object's Topic, not from its
                            ' BirthTopic.
                            Dim strTopic As String = KVP2.Topic
                            Dim jsonMetricArray As New Google.Protobuf.Collections.RepeatedField(Of Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric)

                            ' This uses the same metric cache as the births. It is rebuilt only
                            ' when NeedsMetricUpdate is set, and a DATA message always carries
                            ' every metric in MetricsList, not just the ones that changed.
                            If KVP2.NeedsMetricUpdate Then
                                For Each lMetric As KeyValuePair(Of String, Object) In KVP2.MetricsList
                                    Dim oVal As SpBValue = CType(lMetric.Value, SpBValue)
                                    Dim lPayloadMetric As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                    lPayloadMetric.Datatype = oVal.DataType
                                    lPayloadMetric.Name = lMetric.Key
                                    lPayloadMetric.Timestamp = oVal.ULongTimestamp
                                    If oVal.Quality Then
                                        Try
                                            ' This is the DATA copy of the datatype mapping. Keep
                                            ' it aligned with the two birth builders.
                                            Select Case oVal.DataType
                                                Case 1 '"Int8"
                                                    Dim sbyteValue As SByte = CType(oVal.Value, SByte)
                                                    lPayloadMetric.IntValue = spBConvert.sbyte_to_uint32(sbyteValue)
                                                Case 2 '"Int16"
                                                    Dim shortValue As Short = CType(oVal.Value, Short)
                                                    lPayloadMetric.IntValue = spBConvert.int16_to_uint32(shortValue)
                                                Case 3 '"Int32"
                                                    Dim intValue As Integer = CType(oVal.Value, Integer)
                                                    lPayloadMetric.IntValue = spBConvert.int32_to_uint32(intValue)
                                                Case 4 '"Int64"
                                                    Dim dateValue As DateTime = CType(oVal.Value, DateTime)
                                                    Dim longValue As Long = dateValue.Ticks
                                                    lPayloadMetric.LongValue = spBConvert.int64_to_uint64(longValue)
                                                Case 5 '"UInt8"
                                                    Dim byteValue As Byte = CType(oVal.Value, Byte)
                                                    lPayloadMetric.IntValue = CType(byteValue, UInteger)
                                                Case 6 '"UInt16"
                                                    Dim ushortValue As UShort = CType(oVal.Value, UShort)
                                                    lPayloadMetric.IntValue = CType(ushortValue, UInteger)
                                                Case 7 '"UInt32"
                                                    Dim uintValue As UInteger = CType(oVal.Value, UInteger)
                                                    lPayloadMetric.IntValue = uintValue
                                                Case 8 '"UInt64"
                                                    Dim ulongValue As ULong = CType(oVal.Value, ULong)
                                                    lPayloadMetric.LongValue = ulongValue
                                                Case 9 '"Float"
                                                    Dim sngValue As Single = CType(oVal.Value, Single)
                                                    lPayloadMetric.FloatValue = sngValue
                                                Case 10 '"Double"
                                                    Dim dblValue As Double = CType(oVal.Value, Double)
                                                    lPayloadMetric.DoubleValue = dblValue
                                                Case 11 '"Boolean"
                                                    Dim blnValue As Boolean = CType(oVal.Value, Boolean)
                                                    lPayloadMetric.BooleanValue = blnValue
                                                Case 12 '"String"
                                                    Dim strValue As String = CType(oVal.Value, String)
                                                    lPayloadMetric.StringValue = strValue
                                            End Select
                                        Catch ex As Exception
                                            lPayloadMetric.IsNull = True
                                        End Try
                                    Else
                                        lPayloadMetric.IsNull = True
                                    End If
                                    ' Null and unconvertible metrics are still added, so a DATA
                                    ' message has the same metric count as the matching birth.
                                    jsonMetricArray.Add(lPayloadMetric)
                                Next
                                KVP2.Metrics = jsonMetricArray
                                KVP2.NeedsMetricUpdate = False
                            Else
                                ' Reuses the cached list of the tag metrics.
                                jsonMetricArray = KVP2.Metrics
                            End If


                            'Payload Object
                            Dim DataPayload As New Com.Cirruslink.Sparkplug.Protobuf.Payload
                            ' The payload timestamp is the pass time; each metric keeps its own
                            ' value timestamp.
                            DataPayload.Timestamp = millisecondsSince1970
                            DataPayload.Metrics.Add(jsonMetricArray)
                            ' DATA uses the counter of the topic's node (KVP2.NodeBirthTopic), so
                            ' node and device DATA share one 0 to 255 sequence. Example: after
                            ' NBIRTH 0 and one DBIRTH 1, three DATA messages are numbered 2, 3 and
                            ' 4. A topic whose node has no counter yet starts at 1.
                            Dim seq As ULong = 0
                            If m_SpBNodeSeq.ContainsKey(KVP2.NodeBirthTopic) Then
                                seq = CType(m_SpBNodeSeq(KVP2.NodeBirthTopic), ULong)
                            End If
                            seq += 1UL
                            If seq > 255 Then
                                seq = 0
                            End If
                            DataPayload.Seq = seq
                            If m_SpBNodeSeq.ContainsKey(KVP2.NodeBirthTopic) Then
                                m_SpBNodeSeq(KVP2.NodeBirthTopic) = seq
                            Else
                                m_SpBNodeSeq.Add(KVP2.NodeBirthTopic, seq)
                            End If

                            'MQTT Message for Data topic
                            Dim messageD As New MQTTnet.MqttApplicationMessage()
                            messageD.Topic = strTopic
                            ' DATA goes at QoS 0, and Retain is left at its default.
                            messageD.QualityOfServiceLevel = CType(0, MQTTnet.Protocol.MqttQualityOfServiceLevel)
                            ' Serialized now, so the bytes reflect the cache as it is at this
                            ' moment.
                            messageD.PayloadSegment = DataPayload.ToByteArray
                            'Add to the async list to post
                            lstAsyncPublish.Add(messageD)

                        End If
                    Next
                End If

                'This is where we need to see if we published a BIRTH message to reset the Can Send Flag on DATA topics.
                If bWasBirthPublished Then
                    ' Only a pass that sent a node birth refreshes these two fields, which
                    ' restarts the one-second DATA hold checked at the top of the publish block.
                    m_SpBDATASendOK = True
                    ' Recorded from DateTime.UtcNow at the end of the pass. On later passes this
                    ' time plus one second is compared with state.CurrentTime.
                    m_SpBLastNBirthSentDate = DateTime.UtcNow
                End If
            Else '===============================================================DEVELOPER NOTES for vdp=======================================================================================
                'Either value.queue just needs to be used for publish loops starting here every time or the values need to be transferred after a publish only
                'happens to the new queue every time so the correct amount of time has passed, like a native value.
                '==============================================================================================================================================================================
                'This is where we need to transfer the new latest value to the queue before we publish.
                If m_Publish_Latest_Value_Only = True OrElse (m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None) Then
                    ' In latest-value mode the dictionary holds one latest value per tag name.
                    ' Those values are moved into the queue in m_Tags_To_Publish order, so this
                    ' step adds at most one entry per configured tag. Values for names not in
                    ' m_Tags_To_Publish are dropped by the Clear. Azure Event Hubs with a schema
                    ' forces this mode.
                    If m_PublishTagValuesNewLastestValues.Count > 0 Then
                        For Each value In m_Tags_To_Publish
                            If m_PublishTagValuesNewLastestValues.ContainsKey(value.TagName) Then
                                ' The stored object must be a ClassClientTagData for this CType
                                ' and Enqueue.
                                m_PublishTagValuesQueue.Enqueue(CType(m_PublishTagValuesNewLastestValues(value.TagName), ClassClientTagData))
                            End If
                        Next
                        m_PublishTagValuesNewLastestValues.Clear()
                    End If
                End If

                'Add a check on publish all tags to a single topic or if AzureIoT is doing basic messaging by enforcement.
                If m_Publish_All_Tags_As_One_Topic = True OrElse (m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None) Then 'This is where we publish a single message with name of the driver as key and array of tag objects
                    'This will create a JSON message of all the tags and values that were updated in a publish interval.
                    '[
                    ' "TagName", 
                    ' "TagValue",
                    ' "TimeStamp"  
                    '],
                    '[
                    ' "TagName", 
                    ' "TagValue",
                    ' "TimeStamp"  
                    '],
                    Dim lDriverObject As New JObject
                    ' publishValuesList collects typed entries instead of JSON for the routes that
                    ' build no JSON here: output-format messages, Snowflake rows, and Azure Event
                    ' Hubs with a schema (as ClassTagAndValue name, value, quality entries). It is
                    ' turned into messages after the tag loops.
                    Dim publishValuesList As New List(Of Object) 'List for schema based value topic publishing.

                    ' These are the header fields of the JSON payload: deviceId only for IoT Hub,
                    ' and a "topic" field only for AzureIoT with the topic id option. The same
                    ' header is rebuilt after every size-limit flush below, so a change here must
                    ' be repeated in each of those rebuilds.
                    If m_Driver = DriverTypes.AzureIoT Then
                        If m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub Then
                            Dim lDeviceIDKVPString As JProperty = New JProperty("deviceId", m_AzureIoTDeviceID)
                            lDriverObject.Add(lDeviceIDKVPString)
                        End If

                        If m_Publish_Include_Topic_Id = True Then
                            Dim lTopicID As JProperty = New JProperty("topic", m_Publish_Topic_ID)
                            lDriverObject.Add(lTopicID)
                        End If
                    End If

                    ' lTagArray collects the per-tag JSON objects of the message currently being
                    ' built.
                    Dim lTagArray As New JArray
                    ' A payload-level timestamp is written once per message, and only when it is
                    ' not requested per value. On the schema route it becomes a ClassTagAndValue
                    ' entry named m_Publish_Payload_Timestamp_Id in publishValuesList; otherwise
                    ' it is a JProperty on the header. Its time is state.CurrentTimeForUpdates,
                    ' not any tag's own timestamp.
                    If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = False Then
                        If m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None Then
                            Select Case m_Publish_Payload_Timestamp_Type
                                Case ClassOASProperties.TimestampTypes.Custom
                                    ' Custom uses the configured .NET format string, so the output
                                    ' text is whatever that pattern produces for the update time.
                                    publishValuesList.Add(New ClassTagAndValue(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format), True))
                                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                    publishValuesList.Add(New ClassTagAndValue(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates), True))
                                Case ClassOASProperties.TimestampTypes.Ticks
                                    ' Ticks are taken as stored, with no conversion to UTC, unlike
                                    ' the two Unix cases.
                                    publishValuesList.Add(New ClassTagAndValue(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks, True))
                                ' Unix seconds are measured from OASTime.dt1970, after
                                ' ToUniversalTime converts any non-UTC time (that call treats
                                ' Unspecified as local). TotalSeconds keeps the fraction: 1.5 s
                                ' after dt1970 gives 1.5, and the Unix_x_ms case gives 1500.
                                Case ClassOASProperties.TimestampTypes.Unix
                                    Dim tsDiff2 As TimeSpan
                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                    Else
                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                    End If
                                    publishValuesList.Add(New ClassTagAndValue(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds, True))
                                Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                    Dim tsDiff2 As TimeSpan
                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                    Else
                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                    End If
                                    publishValuesList.Add(New ClassTagAndValue(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds, True))
                            End Select
                        Else
                            Dim lTimestampKVPString As JProperty
                            ' There is no Case Else, so a timestamp type outside these five leaves
                            ' lTimestampKVPString as Nothing when it reaches the Add below.
                            Select Case m_Publish_Payload_Timestamp_Type
                                Case ClassOASProperties.TimestampTypes.Custom
                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                Case ClassOASProperties.TimestampTypes.Ticks
                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                Case ClassOASProperties.TimestampTypes.Unix
                                    Dim tsDiff2 As TimeSpan
                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                    Else
                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                    End If
                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                    Dim tsDiff2 As TimeSpan
                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                    Else
                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                    End If
                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                            End Select

                            lDriverObject.Add(lTimestampKVPString)
                        End If
                    End If

                    ' On the schema route the payload id pair goes into publishValuesList, with
                    ' True as the third argument as for the timestamp entry. Otherwise it goes
                    ' onto the header.
                    If m_Publish_Include_Payload_Id = True Then
                        If m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None Then
                            publishValuesList.Add(New ClassTagAndValue(m_Publish_Payload_Id_Name, m_Publish_Payload_Id, True))
                        Else
                            Dim lIDKVPString As JProperty = New JProperty(m_Publish_Payload_Id_Name, m_Publish_Payload_Id)
                            lDriverObject.Add(lIDKVPString)
                        End If
                    End If

                    ' The values property wraps lTagArray, so tag objects appended to lTagArray
                    ' later are inside lDriverObject when it is serialized. The property is
                    ' attached only when m_Publish_Values_Id is non-empty and the schema route is
                    ' off; with an empty id the bare array is what gets published.
                    Dim lValuesArrayString As New JProperty(m_Publish_Values_Id, lTagArray)
                    If Not (m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None) Then 'See that we are not using the schema type and to only allow this when those conditions are met.
                        If m_Publish_Values_Id <> "" Then lDriverObject.Add(lValuesArrayString)
                    End If


                        'Make a single topic
                        'This will create a topic with a JSON message of all the tags and values that were updated.
                        'topic/driver/[
                        ' {tagname:"", value="", timestamp""},
                        ' {tagname:"", value="", timestamp""}  
                        '],
                        'topic/driver/[
                        ' {tagname:"", value="", timestamp""},
                        ' {tagname:"", value="", timestamp""}  
                        '],

                        Dim tagsPublished As New HashSet(Of String) 'This will be used to hold only the tags that remain in the queue so that those that have been added to the bucket for publishing so the tag is not published.
                        ' lTopic starts as the configured topic id. The bucket helpers receive it
                        ' together with the current payload objects.
                        Dim lTopic As String = m_Publish_Topic_ID
                        ' NewPublishTopicBuckets may return Nothing, and every later use checks
                        ' bucketSet. With Nothing, each identity goes straight into the current
                        ' payload, and one final flush is done at the end.
                        Dim bucketSet As PublishTopicBuckets = NewPublishTopicBuckets(lDriverObject)

                        'In the event we publish all tags and/or excluded tags that are contained in the queue already, we want to exclude them while work through the queue.
                        'Work with the tags that have been held on the "Tags For Period" because a value has changed or came from a write.
                        'Only use m_HoldTagsForPeriod objects if there is tags for period size to work with.
                        If m_Include_Tags_For_Period AndAlso m_Include_Tags_Time > 0 Then
                            For Each lTagInterals In m_Tags_To_Publish
                                If m_HoldTagsForPeriod.ContainsKey(lTagInterals.TagName) Then
                                    'We have found a direct match to the tag name for which there is a set of values for a period of time.
                                    Dim listForPeriod As List(Of Object) = CType(m_HoldTagsForPeriod(lTagInterals.TagName), List(Of Object))
                                    ' Expired positions are collected during the loop because
                                    ' removing items from a List while enumerating it throws.
                                    Dim listOfTagIndexForRemoval As New List(Of Integer) 'Used to poll the current list of tags for expired time
                                    Dim tmpTagCounter As Integer = 0
                                    For Each value As ClassClientTagData In listForPeriod
                                        Dim ldtTagTimeStamp As DateTime = value.TimeStamp
                                        ' Local timestamps are converted to UTC before the
                                        ' comparison; Utc and Unspecified values are compared as
                                        ' stored against state.CurrentTime.
                                        If ldtTagTimeStamp.Kind = DateTimeKind.Local Then ldtTagTimeStamp = value.TimeStamp.ToUniversalTime
                                        ' Example: with a 60 s period, a value stamped 12:00:00
                                        ' and a scan at 12:01:00.500, 12:01:00 is earlier than the
                                        ' scan time, so the value expires. At a scan of 12:00:59
                                        ' it would still be published.
                                        If ldtTagTimeStamp.AddSeconds(m_Include_Tags_Time) < state.CurrentTime Then
                                            'See if the tag has reached the exceeded time length.
                                            'Lets add it to a list of indexes to remove out of date tags.
                                            listOfTagIndexForRemoval.Add(tmpTagCounter)
                                        Else
                                            ' The alias is read from m_TagsMonitoredToPublish for
                                            ' the value's tag name. The queue loop below checks
                                            ' membership first; this loop does not.
                                            Dim tagPublishAlias As String = CType(m_TagsMonitoredToPublish(value.TagName), String)
                                            'Add all the found values to the bucket dictionary
                                            If UsesOutputFormatMessages() Then
                                                AddKafkaSharedTopicValues(publishValuesList, value, tagPublishAlias)
                                            ElseIf m_Driver = DriverTypes.Snowflake Then
                                                ' Snowflake receives the raw ClassClientTagData; its
                                                ' rows are formatted after the loops.
                                                publishValuesList.Add(value)
                                            ElseIf m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None Then
                                                publishValuesList.Add(New ClassTagAndValue(tagPublishAlias, value.Value, value.Quality))
                                            Else
                                                ' PublishIdsOf yields the identities for this tag
                                                ' and alias. Each identity becomes its own JSON
                                                ' object in the array.
                                                For Each strTagIdentity As String In PublishIdsOf(value.TagName, tagPublishAlias)
                                                    ' OrElse short-circuits, so SwitchPublishTopic runs
                                                    ' only when buckets exist. A False result skips this
                                                    ' identity entirely.
                                                    If bucketSet Is Nothing OrElse SwitchPublishTopic(bucketSet, value, strTagIdentity, lTopic, lDriverObject, lTagArray) Then

                                                        Dim PublishTagObject As New JObject
                                                        'Add the parent arrays for the topics for who ever is processing it.
                                                        If m_Multiple_Publish_Tag_Ids = True Then
                                                            If strTagIdentity <> "" Then
                                                                If strTagIdentity.Contains("|") Then
                                                                    Dim arrIdentities As List(Of String) = strTagIdentity.Split("|"c).ToList
                                                                    Dim counter As Integer = 0
                                                                    For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                                        Dim lIdentityValue As String = ""
                                                                        If counter < arrIdentities.Count Then
                                                                            lIdentityValue = arrIdentities(counter)
                                                                        End If
                                                                        Dim TagIDKVPString As JProperty = New JProperty(lPublishID, lIdentityValue)
                                                                        PublishTagObject.Add(TagIDKVPString)
                                                                        counter += 1
                                                                    Next
                                                                Else
                                                                    For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                                        Dim TagIDKVPString As JProperty = New JProperty(lPublishID, strTagIdentity)
                                                                        PublishTagObject.Add(TagIDKVPString)
                                                                    Next
                                                                End If
                                                            End If
                                                        Else
                                                            Dim TagIDKVPString As JProperty = New JProperty(m_Publish_Tag_Id, strTagIdentity)
                                                            PublishTagObject.Add(TagIDKVPString)
                                                        End If

                                                        ' Bad quality publishes JSON null as the value
                                                        ' instead of the stored value.
                                                        If value.Quality Then
                                                            Dim jsonVal As New JValue(value.Value)
                                                            Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, jsonVal)
                                                            PublishTagObject.Add(tagValueKVPString)
                                                        Else
                                                            Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, Nothing)
                                                            PublishTagObject.Add(tagValueKVPString)
                                                        End If

                                                        ' The quality field, when enabled, is the raw
                                                        ' Boolean quality.
                                                        If m_Publish_Include_Quality Then
                                                            Dim tagQualityKVPString As JProperty = New JProperty(m_Publish_Quality_Id, value.Quality)
                                                            PublishTagObject.Add(tagQualityKVPString)
                                                        End If

                                                        ' The per-value payload timestamp is selected by
                                                        ' m_Publish_Timestamp_Type but named, and for Custom
                                                        ' formatted, with the payload settings. Its time is
                                                        ' always state.CurrentTimeForUpdates, so every value
                                                        ' in the message carries the same time here.
                                                        If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = True Then
                                                            Dim tagDriverTimeStampKVPString As JProperty
                                                            Select Case m_Publish_Timestamp_Type
                                                                Case ClassOASProperties.TimestampTypes.Custom
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                                Case ClassOASProperties.TimestampTypes.Ticks
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                                Case ClassOASProperties.TimestampTypes.Unix
                                                                    Dim tsDiff2 As TimeSpan
                                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                                Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                                    Dim tsDiff2 As TimeSpan
                                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                            End Select

                                                            PublishTagObject.Add(tagDriverTimeStampKVPString)
                                                        End If

                                                        'Do not put a timestamp on the value if the payload timestamp is desired at the beginning of the message
                                                        'and not the value. For now there is no option for value format to allow different types.
                                                        If m_Publish_Include_Timestamp = True Then
                                                            'Add a timestamp to this value message next to the value, quality, tag name string
                                                            Dim tagDriverTimeStampKVPString As JProperty
                                                            ' The value timestamp uses the tag's own TimeStamp,
                                                            ' so values in one message can differ here while the
                                                            ' payload time is shared. When both options are on,
                                                            ' one object carries both fields.
                                                            Select Case m_Publish_Timestamp_Type
                                                                Case ClassOASProperties.TimestampTypes.Custom
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.ToString(m_Publish_Timestamp_Format))

                                                                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, FormatDriverISO8601Timestamp(value.TimeStamp))

                                                                Case ClassOASProperties.TimestampTypes.Ticks
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.Ticks)

                                                                Case ClassOASProperties.TimestampTypes.Unix
                                                                    Dim tsDiff2 As TimeSpan
                                                                    If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                                        tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalSeconds)

                                                                Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                                    Dim tsDiff2 As TimeSpan
                                                                    If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                                        tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                            End Select

                                                            PublishTagObject.Add(tagDriverTimeStampKVPString)
                                                        End If

                                                        'Add to the JArray
                                                        lTagArray.Add(PublishTagObject)

                                                        ' Size-limit flush: once the array holds
                                                        ' m_MaxTagsPerPublish objects, the current payload
                                                        ' is serialized into a ClassTopicToPublish and a
                                                        ' fresh header and array are started. Example: a
                                                        ' limit of 100 with 250 tags gives two full messages
                                                        ' here, and the remaining 50 are flushed after the
                                                        ' loops. A limit of 1 or less sends each tag object
                                                        ' alone.
                                                        If lTagArray.Count >= m_MaxTagsPerPublish Then 'We publish a queued message
                                                            'Add an event to post the async to MQTT or Azure IoT based on that MaxPost has been reached
                                                            'publish the message regardless if it is a single message by max post size reached or the max total publish size has been reached.
                                                            If m_Publish_Payload_Name <> "" Then
                                                                Dim lParentObject As New JObject
                                                                Dim PayloadKVPString As JProperty
                                                                If m_Publish_Values_Id = "" Then
                                                                    'Set the values to be a value on the payload object.
                                                                    PayloadKVPString = New JProperty(m_Publish_Payload_Name, lTagArray)
                                                                Else
                                                                    'Set the values to be a sub set of the JSON payload.
                                                                    PayloadKVPString = New JProperty(m_Publish_Payload_Name, lDriverObject)
                                                                End If

                                                                lParentObject.Add(PayloadKVPString)
                                                                lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lParentObject.ToString()))
                                                            Else
                                                                If m_Publish_Values_Id = "" Then
                                                                    'Send the array of values alone with no payload name.
                                                                    lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lTagArray.ToString()))
                                                                Else
                                                                    lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lDriverObject.ToString()))
                                                                End If
                                                            End If
                                                            'Re-set the JSON Post to enable building of the next package.
                                                            lDriverObject = New JObject

                                                            If m_Driver = DriverTypes.AzureIoT Then
                                                                If m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub Then
                                                                    Dim lDeviceIDKVPString As JProperty = New JProperty("deviceId", m_AzureIoTDeviceID)
                                                                    lDriverObject.Add(lDeviceIDKVPString)
                                                                End If

                                                                If m_Publish_Include_Topic_Id = True Then
                                                                    Dim lTopicID As JProperty = New JProperty("topic", m_Publish_Topic_ID)
                                                                    lDriverObject.Add(lTopicID)
                                                                End If
                                                            End If

                                                            ' This rebuild mirrors the initial header without
                                                            ' the schema-route branch. The schema route never
                                                            ' reaches here, because it adds nothing to
                                                            ' lTagArray.
                                                            If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = False Then
                                                                Dim lTimestampKVPString As JProperty
                                                                Select Case m_Publish_Payload_Timestamp_Type
                                                                    Case ClassOASProperties.TimestampTypes.Custom
                                                                        lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                                    Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                                        lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                                    Case ClassOASProperties.TimestampTypes.Ticks
                                                                        lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                                    Case ClassOASProperties.TimestampTypes.Unix
                                                                        Dim tsDiff2 As TimeSpan
                                                                        If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                            tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                        Else
                                                                            tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                        End If
                                                                        lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                                    Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                                        Dim tsDiff2 As TimeSpan
                                                                        If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                            tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                        Else
                                                                            tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                        End If
                                                                        lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                                End Select

                                                                lDriverObject.Add(lTimestampKVPString)
                                                            End If

                                                            If m_Publish_Include_Payload_Id = True Then
                                                                Dim lIDKVPString As JProperty = New JProperty(m_Publish_Payload_Id_Name, m_Publish_Payload_Id)
                                                                lDriverObject.Add(lIDKVPString)
                                                            End If

                                                            ' A new JArray and a new values property start the
                                                            ' next message empty. The property is attached only
                                                            ' for a non-empty values id, as at the start.
                                                            lTagArray = New JArray
                                                            lValuesArrayString = New JProperty(m_Publish_Values_Id, lTagArray)
                                                            If m_Publish_Values_Id <> "" Then lDriverObject.Add(lValuesArrayString)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                            ' A tag is marked only when at least one held value
                                            ' was fresh. If all its held values expired, the tag
                                            ' stays unmarked, so its queued values can still be
                                            ' published below.
                                            If Not tagsPublished.Contains(lTagInterals.TagName) Then tagsPublished.Add(lTagInterals.TagName)
                                        End If
                                        tmpTagCounter += 1
                                    Next
                                    'Now remove any of the old tag values from the list.
                                    If listOfTagIndexForRemoval.Count > 1 Then
                                        listOfTagIndexForRemoval.Reverse() 'We need to reverse the list if more than one item is in the list for removal so we can remove the highest numbers from the for queue first.
                                    End If
                                    ' Removing in reverse order matters, because removing a lower
                                    ' index first would shift the rest. Example: expired [0, 2]
                                    ' becomes [2, 0]; removing 2 and then 0 keeps the original
                                    ' item 1. The indices were collected in ascending enumeration
                                    ' order, which is why one Reverse is enough.
                                    If listOfTagIndexForRemoval.Count > 0 Then
                                        'We have old values to remove from the queue.
                                        For Each lIndexToRemoveInList As Integer In listOfTagIndexForRemoval
                                            listForPeriod.RemoveAt(lIndexToRemoveInList) 'Remove the value from the Tag Values for period list.
                                        Next
                                    End If
                                End If
                            Next
                        Else
                            ' With the period feature off, any held period lists are dropped, so
                            ' old values are not replayed if the setting changes later.
                            If m_HoldTagsForPeriod.Count > 0 Then
                                m_HoldTagsForPeriod.Clear()
                            End If
                        End If

                        'Add the tags from the Queue
                        While m_PublishTagValuesQueue.Count > 0
                            Dim value As ClassClientTagData
                            m_PublishTagValuesQueue.TryDequeue(value)
                            ' With period mode on, tagsPublished also gains names from this loop,
                            ' so only the first queued value of a tag is published in a cycle and
                            ' later ones for the same tag are discarded. With period mode off,
                            ' every queued value is published, including repeats of the same tag.
                            If m_Include_Tags_For_Period = True And m_Include_Tags_Time > 0 Then
                                'See if we have already attempted to add the tag to the primary JSON publish object, and if so, skip this tag.
                                If tagsPublished.Contains(value.TagName) Then
                                    Continue While
                                End If
                            End If

                            ' Values for tags that are not in m_TagsMonitoredToPublish are
                            ' dequeued and discarded.
                            If m_TagsMonitoredToPublish.ContainsKey(value.TagName) Then
                                If Not tagsPublished.Contains(value.TagName) Then tagsPublished.Add(value.TagName)
                                Dim tagPublishAlias As String = CType(m_TagsMonitoredToPublish(value.TagName), String)
                                'Add all the found values to the bucket dictionary
                                If UsesOutputFormatMessages() Then
                                    AddKafkaSharedTopicValues(publishValuesList, value, tagPublishAlias)
                                ElseIf m_Driver = DriverTypes.Snowflake Then
                                    publishValuesList.Add(value)
                                ElseIf m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None Then
                                    publishValuesList.Add(New ClassTagAndValue(tagPublishAlias, value.Value, value.Quality))
                                Else
                                    For Each strTagIdentity As String In PublishIdsOf(value.TagName, tagPublishAlias)
                                        ' This builds the same JSON as the period loop. All four
                                        ' JSON builders in this branch share the layout, so a
                                        ' change to one needs the same change in the others.
                                        If bucketSet Is Nothing OrElse SwitchPublishTopic(bucketSet, value, strTagIdentity, lTopic, lDriverObject, lTagArray) Then

                                            Dim PublishTagObject As New JObject
                                            'Add the parent arrays for the topics for who ever is processing it.
                                            If m_Multiple_Publish_Tag_Ids = True Then
                                                If strTagIdentity <> "" Then
                                                    If strTagIdentity.Contains("|") Then
                                                        Dim arrIdentities As List(Of String) = strTagIdentity.Split("|"c).ToList
                                                        Dim counter As Integer = 0
                                                        For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                            Dim lIdentityValue As String = ""
                                                            If counter < arrIdentities.Count Then
                                                                lIdentityValue = arrIdentities(counter)
                                                            End If
                                                            Dim TagIDKVPString As JProperty = New JProperty(lPublishID, lIdentityValue)
                                                            PublishTagObject.Add(TagIDKVPString)
                                                            counter += 1
                                                        Next
                                                    Else
                                                        For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                            Dim TagIDKVPString As JProperty = New JProperty(lPublishID, strTagIdentity)
                                                            PublishTagObject.Add(TagIDKVPString)
                                                        Next
                                                    End If
                                                End If
                                            Else
                                                Dim TagIDKVPString As JProperty = New JProperty(m_Publish_Tag_Id, strTagIdentity)
                                                PublishTagObject.Add(TagIDKVPString)
                                            End If

                                            If value.Quality Then
                                                Dim jsonVal As New JValue(value.Value)
                                                Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, jsonVal)
                                                PublishTagObject.Add(tagValueKVPString)
                                            Else
                                                Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, Nothing)
                                                PublishTagObject.Add(tagValueKVPString)
                                            End If

                                            If m_Publish_Include_Quality Then
                                                Dim tagQualityKVPString As JProperty = New JProperty(m_Publish_Quality_Id, value.Quality)
                                                PublishTagObject.Add(tagQualityKVPString)
                                            End If

                                            If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = True Then
                                                Dim tagDriverTimeStampKVPString As JProperty
                                                Select Case m_Publish_Timestamp_Type
                                                    Case ClassOASProperties.TimestampTypes.Custom
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                    Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                    Case ClassOASProperties.TimestampTypes.Ticks
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                    Case ClassOASProperties.TimestampTypes.Unix
                                                        Dim tsDiff2 As TimeSpan
                                                        If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                            tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                        Else
                                                            tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                        End If
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                    Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                        Dim tsDiff2 As TimeSpan
                                                        If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                            tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                        Else
                                                            tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                        End If
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                End Select

                                                PublishTagObject.Add(tagDriverTimeStampKVPString)
                                            End If

                                            'Do not put a timestamp on the value if the payload timestamp is desired at the beginning of the message
                                            'and not the value. For now there is no option for value format to allow different types.
                                            If m_Publish_Include_Timestamp = True Then
                                                'Add a timestamp to this value message next to the value, quality, tag name string
                                                Dim tagDriverTimeStampKVPString As JProperty
                                                Select Case m_Publish_Timestamp_Type
                                                    Case ClassOASProperties.TimestampTypes.Custom
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.ToString(m_Publish_Timestamp_Format))

                                                    Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, FormatDriverISO8601Timestamp(value.TimeStamp))

                                                    Case ClassOASProperties.TimestampTypes.Ticks
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.Ticks)

                                                    Case ClassOASProperties.TimestampTypes.Unix
                                                        Dim tsDiff2 As TimeSpan
                                                        If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                            tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                        Else
                                                            tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                        End If
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalSeconds)

                                                    Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                        Dim tsDiff2 As TimeSpan
                                                        If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                            tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                        Else
                                                            tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                        End If
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                End Select

                                                PublishTagObject.Add(tagDriverTimeStampKVPString)
                                            End If

                                            'Add to the JArray
                                            lTagArray.Add(PublishTagObject)

                                            ' Same size-limit flush as in the period loop, using
                                            ' the same lTopic, header and array variables.
                                            If lTagArray.Count >= m_MaxTagsPerPublish Then 'We publish a queued message
                                                'Add an event to post the async to MQTT or Azure IoT based on that MaxPost has been reached
                                                'publish the message regardless if it is a single message by max post size reached or the max total publish size has been reached.
                                                If m_Publish_Payload_Name <> "" Then
                                                    Dim lParentObject As New JObject
                                                    Dim PayloadKVPString As JProperty
                                                    If m_Publish_Values_Id = "" Then
                                                        'Set the values to be a value on the payload object.
                                                        PayloadKVPString = New JProperty(m_Publish_Payload_Name, lTagArray)
                                                    Else
                                                        'Set the values to be a sub set of the JSON payload.
                                                        PayloadKVPString = New JProperty(m_Publish_Payload_Name, lDriverObject)
                                                    End If

                                                    lParentObject.Add(PayloadKVPString)
                                                    lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lParentObject.ToString()))
                                                Else
                                                    If m_Publish_Values_Id = "" Then
                                                        'Send the array of values alone with no payload name.
                                                        lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lTagArray.ToString()))
                                                    Else
                                                        lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lDriverObject.ToString()))
                                                    End If
                                                End If
                                                'Re-set the JSON Post to enable building of the next package.
                                                lDriverObject = New JObject

                                                If m_Driver = DriverTypes.AzureIoT Then
                                                    If m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub Then
                                                        Dim lDeviceIDKVPString As JProperty = New JProperty("deviceId", m_AzureIoTDeviceID)
                                                        lDriverObject.Add(lDeviceIDKVPString)
                                                    End If

                                                    If m_Publish_Include_Topic_Id = True Then
                                                        Dim lTopicID As JProperty = New JProperty("topic", m_Publish_Topic_ID)
                                                        lDriverObject.Add(lTopicID)
                                                    End If
                                                End If

                                                If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = False Then
                                                    Dim lTimestampKVPString As JProperty
                                                    Select Case m_Publish_Payload_Timestamp_Type
                                                        Case ClassOASProperties.TimestampTypes.Custom
                                                            lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                        Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                            lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                        Case ClassOASProperties.TimestampTypes.Ticks
                                                            lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                        Case ClassOASProperties.TimestampTypes.Unix
                                                            Dim tsDiff2 As TimeSpan
                                                            If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                            Else
                                                                tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                            End If
                                                            lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                        Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                            Dim tsDiff2 As TimeSpan
                                                            If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                            Else
                                                                tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                            End If
                                                            lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                    End Select

                                                    lDriverObject.Add(lTimestampKVPString)
                                                End If

                                                If m_Publish_Include_Payload_Id = True Then
                                                    Dim lIDKVPString As JProperty = New JProperty(m_Publish_Payload_Id_Name, m_Publish_Payload_Id)
                                                    lDriverObject.Add(lIDKVPString)
                                                End If

                                                lTagArray = New JArray
                                                lValuesArrayString = New JProperty(m_Publish_Values_Id, lTagArray)
                                                If m_Publish_Values_Id <> "" Then lDriverObject.Add(lValuesArrayString)
                                            End If
                                        End If

                                    Next
                                End If
                            End If

                        End While

                        'Next, we will add any tags that are not in the queue or 'Tags For Period' that are in the include list before the last 2 loops break out.
                        If m_Include_All_Tags_Each_Publish = True OrElse (m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None) Then
                            ' Include-all pass: every configured tag not yet published in this
                            ' cycle is added, using its last held value when one exists and a
                            ' bad-quality placeholder otherwise, so each message lists the full
                            ' tag set. Azure Event Hubs with a schema forces this pass.
                            For Each lTag In m_Tags_To_Publish
                                If Not tagsPublished.Contains(lTag.TagName) Then 'verify that the tag name has not already been added.
                                    'See if we have a value stored in the hold publish tags and publish per the tag name for all tag aliases.
                                    If m_HoldPublishTagValues.ContainsKey(lTag.TagName) Then
                                        ' m_HoldPublishTagValues keeps one last value per tag. It
                                        ' is only read here, so the value goes out with its
                                        ' original timestamp and quality.
                                        Dim value As ClassClientTagData = CType(m_HoldPublishTagValues(lTag.TagName), ClassClientTagData)

                                        Dim tagPublishAlias As String = CType(m_TagsMonitoredToPublish(value.TagName), String)
                                        'Add all the found values to the bucket dictionary
                                        If UsesOutputFormatMessages() Then
                                            AddKafkaSharedTopicValues(publishValuesList, value, tagPublishAlias)
                                        ElseIf m_Driver = DriverTypes.Snowflake Then
                                            publishValuesList.Add(value)
                                        ElseIf m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None Then
                                            publishValuesList.Add(New ClassTagAndValue(tagPublishAlias, value.Value, value.Quality))
                                        Else
                                            For Each strTagIdentity As String In PublishIdsOf(value.TagName, tagPublishAlias)
                                                If bucketSet Is Nothing OrElse SwitchPublishTopic(bucketSet, value, strTagIdentity, lTopic, lDriverObject, lTagArray) Then

                                                    Dim PublishTagObject As New JObject
                                                    'Add the parent arrays for the topics for who ever is processing it.
                                                    If m_Multiple_Publish_Tag_Ids = True Then
                                                        If strTagIdentity <> "" Then
                                                            If strTagIdentity.Contains("|") Then
                                                                Dim arrIdentities As List(Of String) = strTagIdentity.Split("|"c).ToList
                                                                Dim counter As Integer = 0
                                                                For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                                    Dim lIdentityValue As String = ""
                                                                    If counter < arrIdentities.Count Then
                                                                        lIdentityValue = arrIdentities(counter)
                                                                    End If
                                                                    Dim TagIDKVPString As JProperty = New JProperty(lPublishID, lIdentityValue)
                                                                    PublishTagObject.Add(TagIDKVPString)
                                                                    counter += 1
                                                                Next
                                                            Else
                                                                For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                                    Dim TagIDKVPString As JProperty = New JProperty(lPublishID, strTagIdentity)
                                                                    PublishTagObject.Add(TagIDKVPString)
                                                                Next
                                                            End If
                                                        End If
                                                    Else
                                                        Dim TagIDKVPString As JProperty = New JProperty(m_Publish_Tag_Id, strTagIdentity)
                                                        PublishTagObject.Add(TagIDKVPString)
                                                    End If

                                                    If value.Quality Then
                                                        Dim jsonVal As New JValue(value.Value)
                                                        Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, jsonVal)
                                                        PublishTagObject.Add(tagValueKVPString)
                                                    Else
                                                        Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, Nothing)
                                                        PublishTagObject.Add(tagValueKVPString)
                                                    End If

                                                    If m_Publish_Include_Quality Then
                                                        Dim tagQualityKVPString As JProperty = New JProperty(m_Publish_Quality_Id, value.Quality)
                                                        PublishTagObject.Add(tagQualityKVPString)
                                                    End If

                                                    If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = True Then
                                                        Dim tagDriverTimeStampKVPString As JProperty
                                                        Select Case m_Publish_Timestamp_Type
                                                            Case ClassOASProperties.TimestampTypes.Custom
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                            Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                            Case ClassOASProperties.TimestampTypes.Ticks
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                            Case ClassOASProperties.TimestampTypes.Unix
                                                                Dim tsDiff2 As TimeSpan
                                                                If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                    tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                Else
                                                                    tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                End If
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                            Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                                Dim tsDiff2 As TimeSpan
                                                                If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                    tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                Else
                                                                    tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                End If
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                        End Select

                                                        PublishTagObject.Add(tagDriverTimeStampKVPString)
                                                    End If

                                                    'Do not put a timestamp on the value if the payload timestamp is desired at the beginning of the message
                                                    'and not the value. For now there is no option for value format to allow different types.
                                                    If m_Publish_Include_Timestamp = True Then
                                                        'Add a timestamp to this value message next to the value, quality, tag name string
                                                        Dim tagDriverTimeStampKVPString As JProperty
                                                        Select Case m_Publish_Timestamp_Type
                                                            Case ClassOASProperties.TimestampTypes.Custom
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.ToString(m_Publish_Timestamp_Format))

                                                            Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, FormatDriverISO8601Timestamp(value.TimeStamp))

                                                            Case ClassOASProperties.TimestampTypes.Ticks
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.Ticks)

                                                            Case ClassOASProperties.TimestampTypes.Unix
                                                                Dim tsDiff2 As TimeSpan
                                                                If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                                    tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                Else
                                                                    tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                                End If
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalSeconds)

                                                            Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                                Dim tsDiff2 As TimeSpan
                                                                If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                                    tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                Else
                                                                    tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                                End If
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                        End Select

                                                        PublishTagObject.Add(tagDriverTimeStampKVPString)
                                                    End If

                                                    'Add to the JArray
                                                    lTagArray.Add(PublishTagObject)

                                                    If lTagArray.Count >= m_MaxTagsPerPublish Then 'We publish a queued message
                                                        'Add an event to post the async to MQTT or Azure IoT based on that MaxPost has been reached
                                                        'publish the message regardless if it is a single message by max post size reached or the max total publish size has been reached.
                                                        If m_Publish_Payload_Name <> "" Then
                                                            Dim lParentObject As New JObject
                                                            Dim PayloadKVPString As JProperty
                                                            If m_Publish_Values_Id = "" Then
                                                                'Set the values to be a value on the payload object.
                                                                PayloadKVPString = New JProperty(m_Publish_Payload_Name, lTagArray)
                                                            Else
                                                                'Set the values to be a sub set of the JSON payload.
                                                                PayloadKVPString = New JProperty(m_Publish_Payload_Name, lDriverObject)
                                                            End If

                                                            lParentObject.Add(PayloadKVPString)
                                                            lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lParentObject.ToString()))
                                                        Else
                                                            If m_Publish_Values_Id = "" Then
                                                                'Send the array of values alone with no payload name.
                                                                lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lTagArray.ToString()))
                                                            Else
                                                                lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lDriverObject.ToString()))
                                                            End If
                                                        End If
                                                        'Re-set the JSON Post to enable building of the next package.
                                                        lDriverObject = New JObject

                                                        If m_Driver = DriverTypes.AzureIoT Then
                                                            If m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub Then
                                                                Dim lDeviceIDKVPString As JProperty = New JProperty("deviceId", m_AzureIoTDeviceID)
                                                                lDriverObject.Add(lDeviceIDKVPString)
                                                            End If

                                                            If m_Publish_Include_Topic_Id = True Then
                                                                Dim lTopicID As JProperty = New JProperty("topic", m_Publish_Topic_ID)
                                                                lDriverObject.Add(lTopicID)
                                                            End If
                                                        End If

                                                        If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = False Then
                                                            Dim lTimestampKVPString As JProperty
                                                            Select Case m_Publish_Payload_Timestamp_Type
                                                                Case ClassOASProperties.TimestampTypes.Custom
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                                Case ClassOASProperties.TimestampTypes.Ticks
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                                Case ClassOASProperties.TimestampTypes.Unix
                                                                    Dim tsDiff2 As TimeSpan
                                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                                Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                                    Dim tsDiff2 As TimeSpan
                                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                            End Select

                                                            lDriverObject.Add(lTimestampKVPString)
                                                        End If

                                                        If m_Publish_Include_Payload_Id = True Then
                                                            Dim lIDKVPString As JProperty = New JProperty(m_Publish_Payload_Id_Name, m_Publish_Payload_Id)
                                                            lDriverObject.Add(lIDKVPString)
                                                        End If

                                                        lTagArray = New JArray
                                                        lValuesArrayString = New JProperty(m_Publish_Values_Id, lTagArray)
                                                        If m_Publish_Values_Id <> "" Then lDriverObject.Add(lValuesArrayString)
                                                    End If
                                                End If
                                            Next
                                        End If

                                    Else

                                        ' A tag without a held value is sent as a placeholder with
                                        ' value Nothing, quality False and the scan time as
                                        ' timestamp. In JSON this becomes a null value, a False
                                        ' quality and a null value timestamp.
                                        Dim tagPublishAlias As String = CType(m_TagsMonitoredToPublish(lTag.TagName), String)
                                        'Add all the found values to the bucket dictionary
                                        If UsesOutputFormatMessages() Then
                                            AddKafkaSharedTopicValues(publishValuesList, New ClassClientTagData(lTag.TagName, Nothing, False, state.CurrentTime, 0), tagPublishAlias)
                                        ElseIf m_Driver = DriverTypes.Snowflake Then
                                            publishValuesList.Add(New ClassClientTagData(lTag.TagName, Nothing, False, state.CurrentTime, 0))
                                        ElseIf m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None Then
                                            publishValuesList.Add(New ClassTagAndValue(tagPublishAlias, Nothing, False))
                                        Else
                                            For Each strTagIdentity As String In PublishIdsOf(lTag.TagName, tagPublishAlias)
                                                ' SwitchPublishTopic receives a fresh placeholder of
                                                ' the same shape as the one given to the typed
                                                ' routes above.
                                                If bucketSet Is Nothing OrElse SwitchPublishTopic(bucketSet, New ClassClientTagData(lTag.TagName, Nothing, False, state.CurrentTime, 0), strTagIdentity, lTopic, lDriverObject, lTagArray) Then

                                                    Dim PublishTagObject As New JObject
                                                    'Add the parent arrays for the topics for who ever is processing it.
                                                    If m_Multiple_Publish_Tag_Ids = True Then
                                                        If strTagIdentity <> "" Then
                                                            If strTagIdentity.Contains("|") Then
                                                                Dim arrIdentities As List(Of String) = strTagIdentity.Split("|"c).ToList
                                                                Dim counter As Integer = 0
                                                                For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                                    Dim lIdentityValue As String = ""
                                                                    If counter < arrIdentities.Count Then
                                                                        lIdentityValue = arrIdentities(counter)
                                                                    End If
                                                                    Dim TagIDKVPString As JProperty = New JProperty(lPublishID, lIdentityValue)
                                                                    PublishTagObject.Add(TagIDKVPString)
                                                                    counter += 1
                                                                Next
                                                            Else
                                                                For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                                    Dim TagIDKVPString As JProperty = New JProperty(lPublishID, strTagIdentity)
                                                                    PublishTagObject.Add(TagIDKVPString)
                                                                Next
                                                            End If
                                                        End If
                                                    Else
                                                        Dim TagIDKVPString As JProperty = New JProperty(m_Publish_Tag_Id, strTagIdentity)
                                                        PublishTagObject.Add(TagIDKVPString)
                                                    End If


                                                    ' The value is always JSON null here, whatever the
                                                    ' quality option.
                                                    Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, Nothing)
                                                    PublishTagObject.Add(tagValueKVPString)

                                                    If m_Publish_Include_Quality Then
                                                        Dim tagQualityKVPString As JProperty = New JProperty(m_Publish_Quality_Id, False)
                                                        PublishTagObject.Add(tagQualityKVPString)
                                                    End If

                                                    If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = True Then
                                                        Dim tagDriverTimeStampKVPString As JProperty
                                                        Select Case m_Publish_Timestamp_Type
                                                            Case ClassOASProperties.TimestampTypes.Custom
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                            Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                            Case ClassOASProperties.TimestampTypes.Ticks
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                            Case ClassOASProperties.TimestampTypes.Unix
                                                                Dim tsDiff2 As TimeSpan
                                                                If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                    tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                Else
                                                                    tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                End If
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                            Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                                Dim tsDiff2 As TimeSpan
                                                                If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                    tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                Else
                                                                    tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                End If
                                                                tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                        End Select

                                                        PublishTagObject.Add(tagDriverTimeStampKVPString)
                                                    End If

                                                    'Do not put a timestamp on the value if the payload timestamp is desired at the beginning of the message
                                                    'and not the value. For now there is no option for value format to allow different types.
                                                    If m_Publish_Include_Timestamp = True Then
                                                        'Add a timestamp to this value message next to the value, quality, tag name string
                                                        Dim tagDriverTimeStampKVPString As JProperty
                                                        ' The value timestamp is written as JSON null rather
                                                        ' than as the placeholder's scan time.
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, Nothing)

                                                        PublishTagObject.Add(tagDriverTimeStampKVPString)
                                                    End If

                                                    'Add to the JArray
                                                    lTagArray.Add(PublishTagObject)

                                                    ' Same size-limit flush as the other three builders.
                                                    If lTagArray.Count >= m_MaxTagsPerPublish Then 'We publish a queued message
                                                        'Add an event to post the async to MQTT or Azure IoT based on that MaxPost has been reached
                                                        'publish the message regardless if it is a single message by max post size reached or the max total publish size has been reached.
                                                        If m_Publish_Payload_Name <> "" Then
                                                            Dim lParentObject As New JObject
                                                            Dim PayloadKVPString As JProperty
                                                            If m_Publish_Values_Id = "" Then
                                                                'Set the values to be a value on the payload object.
                                                                PayloadKVPString = New JProperty(m_Publish_Payload_Name, lTagArray)
                                                            Else
                                                                'Set the values to be a sub set of the JSON payload.
                                                                PayloadKVPString = New JProperty(m_Publish_Payload_Name, lDriverObject)
                                                            End If

                                                            lParentObject.Add(PayloadKVPString)
                                                            lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lParentObject.ToString()))
                                                        Else
                                                            If m_Publish_Values_Id = "" Then
                                                                'Send the array of values alone with no payload name.
                                                                lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lTagArray.ToString()))
                                                            Else
                                                                lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lDriverObject.ToString()))
                                                            End If
                                                        End If
                                                        'Re-set the JSON Post to enable building of the next package.
                                                        lDriverObject = New JObject

                                                        If m_Driver = DriverTypes.AzureIoT Then
                                                            If m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub Then
                                                                Dim lDeviceIDKVPString As JProperty = New JProperty("deviceId", m_AzureIoTDeviceID)
                                                                lDriverObject.Add(lDeviceIDKVPString)
                                                            End If

                                                            If m_Publish_Include_Topic_Id = True Then
                                                                Dim lTopicID As JProperty = New JProperty("topic", m_Publish_Topic_ID)
                                                                lDriverObject.Add(lTopicID)
                                                            End If
                                                        End If

                                                        If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = False Then
                                                            Dim lTimestampKVPString As JProperty
                                                            Select Case m_Publish_Payload_Timestamp_Type
                                                                Case ClassOASProperties.TimestampTypes.Custom
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                                Case ClassOASProperties.TimestampTypes.Ticks
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                                Case ClassOASProperties.TimestampTypes.Unix
                                                                    Dim tsDiff2 As TimeSpan
                                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                                Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                                    Dim tsDiff2 As TimeSpan
                                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                                    Else
                                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                                    End If
                                                                    lTimestampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                            End Select

                                                            lDriverObject.Add(lTimestampKVPString)
                                                        End If

                                                        If m_Publish_Include_Payload_Id = True Then
                                                            Dim lIDKVPString As JProperty = New JProperty(m_Publish_Payload_Id_Name, m_Publish_Payload_Id)
                                                            lDriverObject.Add(lIDKVPString)
                                                        End If

                                                        lTagArray = New JArray
                                                        lValuesArrayString = New JProperty(m_Publish_Values_Id, lTagArray)
                                                        If m_Publish_Values_Id <> "" Then lDriverObject.Add(lValuesArrayString)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            Next
                        End If

                    'In the case where we want to see all tags published at each publish interval. This is best used with SnowFlake driver and VDP vector database storage.
                    'In this case, we need to not look into the queue for values since we are filling in the dropped out or value changes only to be sent to the topic or push to the driver.
                    If UsesOutputFormatMessages() AndAlso publishValuesList.Count > 0 Then
                        ' The entries are copied into a separate list before they are handed to
                        ' the helpers.
                        Dim schemaValueList As New List(Of Object)
                        For Each item In publishValuesList
                            schemaValueList.Add(item)
                        Next
                        If m_Driver = DriverTypes.MQTT Then
                            AddMqttSchemaMessages(lstAsyncPublish, schemaValueList)
                        ElseIf KafkaUsesSchemaMessages() Then
                            AddKafkaSchemaMessages(lstAsyncPublish, schemaValueList)
                        Else
                            For Each kafkaMessage In FormatKafkaMessages(schemaValueList, m_Publish_Topic_ID)
                                lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(m_Publish_Topic_ID, kafkaMessage))
                            Next
                        End If
                    ElseIf m_Driver = DriverTypes.Snowflake AndAlso publishValuesList.Count > 0 Then
                        Dim snowflakeValueList As New List(Of Object)
                        For Each item In publishValuesList
                            snowflakeValueList.Add(item)
                        Next
                        ' Snowflake rows are queued with an empty topic id.
                        For Each snowflakeMessage In FormatSnowflakeRows(snowflakeValueList)
                            lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish("", snowflakeMessage))
                        Next
                    ElseIf publishValuesList.Count > 0 Then
                        ' Otherwise, which is the path the Azure Event Hubs schema entries take,
                        ' the whole list is handed on as one entry for the m_AzureIoT_45 write
                        ' after this branch.
                        listMQTTDataValues.Add(publishValuesList)
                    End If

                    'We may have some publish topics that have not been closed due to the rollover of the max total publish size of the message. We will close them now.
                    Dim iClosePublishTopicsCount As Integer = 0
                    ' Final flush. With buckets, ClosePublishTopics returns how many pending
                    ' topics to emit, and LoadPublishTopic is called for each index with the
                    ' current lTopic and payload objects. Without buckets, the single open payload
                    ' counts as one. A message is queued only when lTagArray is non-empty, so a
                    ' cycle with no tag objects sends nothing from here.
                    If Not bucketSet Is Nothing Then
                        iClosePublishTopicsCount = ClosePublishTopics(bucketSet, lDriverObject, lTagArray)
                    Else
                        iClosePublishTopicsCount = 1
                    End If
                    For i = 0 To iClosePublishTopicsCount - 1
                        If Not bucketSet Is Nothing Then LoadPublishTopic(bucketSet, i, lTopic, lDriverObject, lTagArray)
                        If lTagArray.Count > 0 Then
                            ' Same output shapes as the size-limit flush.
                            If m_Publish_Payload_Name <> "" Then
                                Dim lParentObject As New JObject
                                Dim PayloadKVPString As JProperty
                                If m_Publish_Values_Id = "" Then
                                    'Set the values to be a value on the payload object.
                                    PayloadKVPString = New JProperty(m_Publish_Payload_Name, lTagArray)
                                Else
                                    'Set the values to be a sub set of the JSON payload.
                                    PayloadKVPString = New JProperty(m_Publish_Payload_Name, lDriverObject)
                                End If

                                lParentObject.Add(PayloadKVPString)
                                lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lParentObject.ToString()))
                            Else
                                If m_Publish_Values_Id = "" Then
                                    'Send the array of values alone with no payload name.
                                    lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lTagArray.ToString()))
                                Else
                                    lstAsyncPublish.Add(New ZalreZo.ClassTopicToPublish(lTopic, lDriverObject.ToString()))
                                End If
                            End If
                        End If
                    Next
                Else
                    'This is the NON VDP method - This is where we need to build to send to either a VDP driver destination, Reporting Tool, or MQTT
                    Dim tagsPublished As New HashSet(Of String) 'This will be used to hold only the tags that remain in the queue so that those that have been added to the bucket for publishing so the tag is not published.

                    ' Per-tag branch: each value becomes its own message through AddPerTagTopic,
                    ' keyed by tag name and alias, with no size-limit batching. Period replay,
                    ' queue drain and include-all run in the same order and follow the same
                    ' skipping rules as in the single-topic branch.
                    If m_Include_Tags_For_Period = True AndAlso m_Include_Tags_Time > 0 Then
                        'Work with the tags that have been held on the "Tags For Period" because a value has changed or came from a write.
                        'Only use m_HoldTagsForPeriod objects if there is tags for period size to work with.
                        For Each lTagIntervals In m_Tags_To_Publish
                            If m_HoldTagsForPeriod.ContainsKey(lTagIntervals.TagName) Then
                                'We have found a direct match to the tag name for which there is a set of values for a period of time.
                                Dim listForPeriod As List(Of Object) = CType(m_HoldTagsForPeriod(lTagIntervals.TagName), List(Of Object))
                                Dim listOfTagIndexForRemoval As New List(Of Integer) 'Used to poll the current list of tags for expired time
                                Dim tmpTagCounter As Integer = 0
                                For Each value As ClassClientTagData In listForPeriod
                                    Dim ldtTagTimeStamp As DateTime = value.TimeStamp
                                    If ldtTagTimeStamp.Kind = DateTimeKind.Local Then ldtTagTimeStamp = value.TimeStamp.ToUniversalTime
                                    ' Same expiry rule as in the single-topic branch: a value
                                    ' expires once its timestamp plus the period falls before the
                                    ' scan time.
                                    If ldtTagTimeStamp.AddSeconds(m_Include_Tags_Time) < state.CurrentTime Then
                                        'See if the tag has reached the exceeded time length.
                                        'Lets add it to a list of indexes to remove out of date tags.
                                        listOfTagIndexForRemoval.Add(tmpTagCounter)
                                    Else
                                        Dim lTopicPayLoadObject As New JObject
                                        Dim tagPublishAlias As String = CType(m_TagsMonitoredToPublish(value.TagName), String)
                                        ' Each value takes one route: schema output,
                                        ' default-with-registry, a JSON object when quality,
                                        ' timestamp, AzureIoT or Avro is wanted, or else the raw
                                        ' value as text through CStr, with the literal string
                                        ' "null" for bad quality.
                                        If UsesSchemaOutputFormat() Then
                                            AddKafkaPerTagSchemaMessages(lstAsyncPublish, value, tagPublishAlias)
                                        ElseIf KafkaDefaultWithRegistry() Then
                                            AddKafkaDefaultPerTagMessages(lstAsyncPublish, value, tagPublishAlias)
                                        ElseIf m_Publish_Include_Quality Or m_Publish_Include_Timestamp Or m_Driver = DriverTypes.AzureIoT Or KafkaAvroWanted() Then
                                            'Add driver name when driver is IoT.
                                            If m_Driver = DriverTypes.AzureIoT Then
                                                If m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub Then
                                                    Dim lDeviceIDKVPString As JProperty = New JProperty("deviceId", m_AzureIoTDeviceID)
                                                    lTopicPayLoadObject.Add(lDeviceIDKVPString)
                                                End If

                                                If m_Multiple_Publish_Tag_Ids = True Then
                                                    If tagPublishAlias <> "" Then
                                                        If tagPublishAlias.Contains("|") Then
                                                            Dim arrIdentities As List(Of String) = tagPublishAlias.Split("|"c).ToList
                                                            Dim counter As Integer = 0
                                                            For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                                Dim lIdentityValue As String = ""
                                                                If counter < arrIdentities.Count Then
                                                                    lIdentityValue = arrIdentities(counter)
                                                                End If
                                                                Dim TagIDKVPString As JProperty = New JProperty(lPublishID, lIdentityValue)
                                                                lTopicPayLoadObject.Add(TagIDKVPString)
                                                                counter += 1
                                                            Next
                                                        Else
                                                            For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                                Dim TagIDKVPString As JProperty = New JProperty(lPublishID, tagPublishAlias)
                                                                lTopicPayLoadObject.Add(TagIDKVPString)
                                                            Next
                                                        End If
                                                    End If
                                                Else
                                                    Dim TagIDKVPString As JProperty = New JProperty(m_Publish_Tag_Id, tagPublishAlias)
                                                    lTopicPayLoadObject.Add(TagIDKVPString)
                                                End If
                                            End If

                                            If value.Quality Then
                                                Dim jsonVal As New JValue(value.Value)
                                                Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, jsonVal)
                                                lTopicPayLoadObject.Add(tagValueKVPString)
                                            Else
                                                Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, Nothing)
                                                lTopicPayLoadObject.Add(tagValueKVPString)
                                            End If

                                            If m_Publish_Include_Quality Then
                                                Dim tagQualityKVPString As JProperty = New JProperty(m_Publish_Quality_Id, value.Quality)
                                                lTopicPayLoadObject.Add(tagQualityKVPString)
                                            End If

                                            If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = True Then
                                                Dim tagDriverTimeStampKVPString As JProperty
                                                Select Case m_Publish_Timestamp_Type
                                                    Case ClassOASProperties.TimestampTypes.Custom
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                    Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                    Case ClassOASProperties.TimestampTypes.Ticks
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                    Case ClassOASProperties.TimestampTypes.Unix
                                                        Dim tsDiff2 As TimeSpan
                                                        If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                            tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                        Else
                                                            tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                        End If
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                    Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                        Dim tsDiff2 As TimeSpan
                                                        If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                            tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                        Else
                                                            tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                        End If
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                End Select

                                                lTopicPayLoadObject.Add(tagDriverTimeStampKVPString)
                                            End If

                                            'Do not put a timestamp on the value if the payload timestamp is desired at the beginning of the message
                                            'and not the value. For now there is no option for value format to allow different types.
                                            If m_Publish_Include_Timestamp = True Then
                                                'Add a timestamp to this value message next to the value, quality, tag name string
                                                Dim tagDriverTimeStampKVPString As JProperty
                                                Select Case m_Publish_Timestamp_Type
                                                    Case ClassOASProperties.TimestampTypes.Custom
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.ToString(m_Publish_Timestamp_Format))

                                                    Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, FormatDriverISO8601Timestamp(value.TimeStamp))

                                                    Case ClassOASProperties.TimestampTypes.Ticks
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.Ticks)

                                                    Case ClassOASProperties.TimestampTypes.Unix
                                                        Dim tsDiff2 As TimeSpan
                                                        If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                            tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                        Else
                                                            tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                        End If
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalSeconds)

                                                    Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                        Dim tsDiff2 As TimeSpan
                                                        If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                            tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                        Else
                                                            tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                        End If
                                                        tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                                End Select

                                                lTopicPayLoadObject.Add(tagDriverTimeStampKVPString)
                                            End If

                                            ' The object is serialized to a string before
                                            ' queueing, so no JObject is shared between messages.
                                            AddPerTagTopic(lstAsyncPublish, value.TagName, tagPublishAlias, lTopicPayLoadObject.ToString())
                                        ElseIf value.Quality Then
                                            ' Plain mode sends the value as text without a JSON
                                            ' wrapper; for example, True becomes "True".
                                            AddPerTagTopic(lstAsyncPublish, value.TagName, tagPublishAlias, CStr(value.Value))
                                        Else
                                            AddPerTagTopic(lstAsyncPublish, value.TagName, tagPublishAlias, "null")
                                        End If
                                        ' As in the single-topic branch, only tags with at least
                                        ' one fresh held value are marked.
                                        If Not tagsPublished.Contains(lTagIntervals.TagName) Then tagsPublished.Add(lTagIntervals.TagName)
                                    End If
                                    tmpTagCounter += 1
                                Next
                                'Now remove any of the old tag values from the list.
                                If listOfTagIndexForRemoval.Count > 1 Then
                                    listOfTagIndexForRemoval.Reverse() 'We need to reverse the list if more than one item is in the list for removal so we can remove the highest numbers from the for queue first.
                                End If
                                If listOfTagIndexForRemoval.Count > 0 Then
                                    'We have old values to remove from the queue.
                                    For Each lIndexToRemoveInList As Integer In listOfTagIndexForRemoval
                                        ' Removal runs from the highest index down, so the
                                        ' remaining indices stay valid.
                                        listForPeriod.RemoveAt(lIndexToRemoveInList) 'Remove the value from the Tag Values for period list.
                                    Next
                                End If
                            End If
                        Next
                    Else
                        If m_HoldTagsForPeriod.Count > 0 Then
                            m_HoldTagsForPeriod.Clear()
                        End If
                    End If

                    'This is where we need to pull from the queue and add the values to the publishing bucket.
                    While m_PublishTagValuesQueue.Count > 0
                        Dim value As ClassClientTagData
                        m_PublishTagValuesQueue.TryDequeue(value)
                        If m_Include_Tags_For_Period = True And m_Include_Tags_Time > 0 Then
                            'See if we have already attempted to add the tag to the primary JSON publish object, and if so, skip this tag.
                            If tagsPublished.Contains(value.TagName) Then
                                ' With period mode on, this skip also drops repeat queue values of
                                ' a tag after its first one in the cycle.
                                Continue While
                            End If
                        End If

                        ' Only monitored tags publish; any other dequeued value is discarded.
                        If m_TagsMonitoredToPublish.ContainsKey(value.TagName) Then
                            If Not tagsPublished.Contains(value.TagName) Then tagsPublished.Add(value.TagName)
                            Dim lTopicPayLoadObject As New JObject
                            Dim tagPublishAlias As String = CType(m_TagsMonitoredToPublish(value.TagName), String)
                            If UsesSchemaOutputFormat() Then
                                AddKafkaPerTagSchemaMessages(lstAsyncPublish, value, tagPublishAlias)
                            ElseIf KafkaDefaultWithRegistry() Then
                                AddKafkaDefaultPerTagMessages(lstAsyncPublish, value, tagPublishAlias)
                            ElseIf m_Publish_Include_Quality Or m_Publish_Include_Timestamp Or m_Driver = DriverTypes.AzureIoT Or KafkaAvroWanted() Then
                                'Add driver name when driver is IoT.
                                If m_Driver = DriverTypes.AzureIoT Then
                                    If m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub Then
                                        Dim lDeviceIDKVPString As JProperty = New JProperty("deviceId", m_AzureIoTDeviceID)
                                        lTopicPayLoadObject.Add(lDeviceIDKVPString)
                                    End If

                                    If m_Multiple_Publish_Tag_Ids = True Then
                                        If tagPublishAlias <> "" Then
                                            If tagPublishAlias.Contains("|") Then
                                                Dim arrIdentities As List(Of String) = tagPublishAlias.Split("|"c).ToList
                                                Dim counter As Integer = 0
                                                For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                    Dim lIdentityValue As String = ""
                                                    If counter < arrIdentities.Count Then
                                                        lIdentityValue = arrIdentities(counter)
                                                    End If
                                                    Dim TagIDKVPString As JProperty = New JProperty(lPublishID, lIdentityValue)
                                                    lTopicPayLoadObject.Add(TagIDKVPString)
                                                    counter += 1
                                                Next
                                            Else
                                                For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                    Dim TagIDKVPString As JProperty = New JProperty(lPublishID, tagPublishAlias)
                                                    lTopicPayLoadObject.Add(TagIDKVPString)
                                                Next
                                            End If
                                        End If
                                    Else
                                        Dim TagIDKVPString As JProperty = New JProperty(m_Publish_Tag_Id, tagPublishAlias)
                                        lTopicPayLoadObject.Add(TagIDKVPString)
                                    End If
                                End If

                                If value.Quality Then
                                    Dim jsonVal As New JValue(value.Value)
                                    Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, jsonVal)
                                    lTopicPayLoadObject.Add(tagValueKVPString)
                                Else
                                    Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, Nothing)
                                    lTopicPayLoadObject.Add(tagValueKVPString)
                                End If

                                If m_Publish_Include_Quality Then
                                    Dim tagQualityKVPString As JProperty = New JProperty(m_Publish_Quality_Id, value.Quality)
                                    lTopicPayLoadObject.Add(tagQualityKVPString)
                                End If

                                If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = True Then
                                    Dim tagDriverTimeStampKVPString As JProperty
                                    Select Case m_Publish_Timestamp_Type
                                        Case ClassOASProperties.TimestampTypes.Custom
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                        Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                        Case ClassOASProperties.TimestampTypes.Ticks
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                        Case ClassOASProperties.TimestampTypes.Unix
                                            Dim tsDiff2 As TimeSpan
                                            If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                            Else
                                                tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                            End If
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                        Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                            Dim tsDiff2 As TimeSpan
                                            If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                            Else
                                                tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                            End If
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                    End Select

                                    lTopicPayLoadObject.Add(tagDriverTimeStampKVPString)
                                End If

                                'Do not put a timestamp on the value if the payload timestamp is desired at the beginning of the message
                                'and not the value. For now there is no option for value format to allow different types.
                                If m_Publish_Include_Timestamp = True Then
                                    'Add a timestamp to this value message next to the value, quality, tag name string
                                    Dim tagDriverTimeStampKVPString As JProperty
                                    Select Case m_Publish_Timestamp_Type
                                        Case ClassOASProperties.TimestampTypes.Custom
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.ToString(m_Publish_Timestamp_Format))

                                        Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, FormatDriverISO8601Timestamp(value.TimeStamp))

                                        Case ClassOASProperties.TimestampTypes.Ticks
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.Ticks)

                                        Case ClassOASProperties.TimestampTypes.Unix
                                            Dim tsDiff2 As TimeSpan
                                            If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                            Else
                                                tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                            End If
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalSeconds)

                                        Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                            Dim tsDiff2 As TimeSpan
                                            If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                            Else
                                                tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                            End If
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                    End Select

                                    lTopicPayLoadObject.Add(tagDriverTimeStampKVPString)
                                End If

                                ' A queued value becomes its own message. There is no batching, so
                                ' message count equals value count on this path.
                                AddPerTagTopic(lstAsyncPublish, value.TagName, tagPublishAlias, lTopicPayLoadObject.ToString())
                            ElseIf value.Quality Then
                                AddPerTagTopic(lstAsyncPublish, value.TagName, tagPublishAlias, CStr(value.Value))
                            Else
                                AddPerTagTopic(lstAsyncPublish, value.TagName, tagPublishAlias, "null")
                            End If
                        End If

                    End While

                    'Next, we will add any tags that are not in the queue or 'Tags For Period' that are in the include list before the last 2 loops break out.
                    If m_Include_All_Tags_Each_Publish = True OrElse (m_Driver = DriverTypes.AzureIoT AndAlso m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs AndAlso m_Schema_Type <> ClassOASProperties.SchemaTypes.None) Then
                        For Each lTag In m_Tags_To_Publish
                            ' Include-all works per tag here, so each unpublished configured tag
                            ' adds one message: its held value or a placeholder.
                            If Not tagsPublished.Contains(lTag.TagName) Then 'verify that the tag name has not already been added.
                                'See if we have a value stored in the hold publish tags and publish per the tag name for all tag aliases.
                                If m_HoldPublishTagValues.ContainsKey(lTag.TagName) Then
                                    Dim value As ClassClientTagData = CType(m_HoldPublishTagValues(lTag.TagName), ClassClientTagData)

                                    'Add all the found values to the bucket dictionary
                                    Dim lTopicPayLoadObject As New JObject
                                    ' For held values the alias is looked up by the value's tag
                                    ' name, which is the same name as the configured tag.
                                    Dim tagPublishAlias As String = CType(m_TagsMonitoredToPublish(value.TagName), String)
                                    If UsesSchemaOutputFormat() Then
                                        AddKafkaPerTagSchemaMessages(lstAsyncPublish, value, tagPublishAlias)
                                    ElseIf KafkaDefaultWithRegistry() Then
                                        AddKafkaDefaultPerTagMessages(lstAsyncPublish, value, tagPublishAlias)
                                    ElseIf m_Publish_Include_Quality Or m_Publish_Include_Timestamp Or m_Driver = DriverTypes.AzureIoT Or KafkaAvroWanted() Then
                                        'Add driver name when driver is IoT.
                                        If m_Driver = DriverTypes.AzureIoT Then
                                            If m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub Then
                                                Dim lDeviceIDKVPString As JProperty = New JProperty("deviceId", m_AzureIoTDeviceID)
                                                lTopicPayLoadObject.Add(lDeviceIDKVPString)
                                            End If

                                            If m_Multiple_Publish_Tag_Ids = True Then
                                                If tagPublishAlias <> "" Then
                                                    If tagPublishAlias.Contains("|") Then
                                                        Dim arrIdentities As List(Of String) = tagPublishAlias.Split("|"c).ToList
                                                        Dim counter As Integer = 0
                                                        For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                            Dim lIdentityValue As String = ""
                                                            If counter < arrIdentities.Count Then
                                                                lIdentityValue = arrIdentities(counter)
                                                            End If
                                                            Dim TagIDKVPString As JProperty = New JProperty(lPublishID, lIdentityValue)
                                                            lTopicPayLoadObject.Add(TagIDKVPString)
                                                            counter += 1
                                                        Next
                                                    Else
                                                        For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                            Dim TagIDKVPString As JProperty = New JProperty(lPublishID, tagPublishAlias)
                                                            lTopicPayLoadObject.Add(TagIDKVPString)
                                                        Next
                                                    End If
                                                End If
                                            Else
                                                Dim TagIDKVPString As JProperty = New JProperty(m_Publish_Tag_Id, tagPublishAlias)
                                                lTopicPayLoadObject.Add(TagIDKVPString)
                                            End If
                                        End If

                                        If value.Quality Then
                                            Dim jsonVal As New JValue(value.Value)
                                            Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, jsonVal)
                                            lTopicPayLoadObject.Add(tagValueKVPString)
                                        Else
                                            Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, Nothing)
                                            lTopicPayLoadObject.Add(tagValueKVPString)
                                        End If

                                        If m_Publish_Include_Quality Then
                                            Dim tagQualityKVPString As JProperty = New JProperty(m_Publish_Quality_Id, value.Quality)
                                            lTopicPayLoadObject.Add(tagQualityKVPString)
                                        End If

                                        If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = True Then
                                            Dim tagDriverTimeStampKVPString As JProperty
                                            Select Case m_Publish_Timestamp_Type
                                                Case ClassOASProperties.TimestampTypes.Custom
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                Case ClassOASProperties.TimestampTypes.Ticks
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                Case ClassOASProperties.TimestampTypes.Unix
                                                    Dim tsDiff2 As TimeSpan
                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                    Else
                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                    End If
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                    Dim tsDiff2 As TimeSpan
                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                    Else
                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                    End If
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                            End Select

                                            lTopicPayLoadObject.Add(tagDriverTimeStampKVPString)
                                        End If

                                        'Do not put a timestamp on the value if the payload timestamp is desired at the beginning of the message
                                        'and not the value. For now there is no option for value format to allow different types.
                                        If m_Publish_Include_Timestamp = True Then
                                            'Add a timestamp to this value message next to the value, quality, tag name string
                                            Dim tagDriverTimeStampKVPString As JProperty
                                            Select Case m_Publish_Timestamp_Type
                                                Case ClassOASProperties.TimestampTypes.Custom
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.ToString(m_Publish_Timestamp_Format))

                                                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, FormatDriverISO8601Timestamp(value.TimeStamp))

                                                Case ClassOASProperties.TimestampTypes.Ticks
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, value.TimeStamp.Ticks)

                                                Case ClassOASProperties.TimestampTypes.Unix
                                                    Dim tsDiff2 As TimeSpan
                                                    If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                        tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                    Else
                                                        tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                    End If
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalSeconds)

                                                Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                    Dim tsDiff2 As TimeSpan
                                                    If value.TimeStamp.Kind <> DateTimeKind.Utc Then
                                                        tsDiff2 = value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                    Else
                                                        tsDiff2 = value.TimeStamp.Subtract(OASTime.dt1970)
                                                    End If
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                            End Select

                                            lTopicPayLoadObject.Add(tagDriverTimeStampKVPString)
                                        End If

                                        AddPerTagTopic(lstAsyncPublish, value.TagName, tagPublishAlias, lTopicPayLoadObject.ToString())
                                    ElseIf value.Quality Then
                                        AddPerTagTopic(lstAsyncPublish, value.TagName, tagPublishAlias, CStr(value.Value))
                                    Else
                                        AddPerTagTopic(lstAsyncPublish, value.TagName, tagPublishAlias, "null")
                                    End If
                                Else

                                    Dim lTopicPayLoadObject As New JObject
                                    ' A tag with no held value uses a placeholder with value
                                    ' Nothing, quality False and the scan time for the Kafka
                                    ' routes, while the JSON form writes nulls.
                                    Dim tagPublishAlias As String = CType(m_TagsMonitoredToPublish(lTag.TagName), String)
                                    If UsesSchemaOutputFormat() Then
                                        AddKafkaPerTagSchemaMessages(lstAsyncPublish, New ClassClientTagData(lTag.TagName, Nothing, False, state.CurrentTime, 0), tagPublishAlias)
                                    ElseIf KafkaDefaultWithRegistry() Then
                                        AddKafkaDefaultPerTagMessages(lstAsyncPublish, New ClassClientTagData(lTag.TagName, Nothing, False, state.CurrentTime, 0), tagPublishAlias)
                                    ElseIf m_Publish_Include_Quality Or m_Publish_Include_Timestamp Or m_Driver = DriverTypes.AzureIoT Or KafkaAvroWanted() Then
                                        'Add driver name when driver is IoT.
                                        If m_Driver = DriverTypes.AzureIoT Then
                                            If m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub Then
                                                Dim lDeviceIDKVPString As JProperty = New JProperty("deviceId", m_AzureIoTDeviceID)
                                                lTopicPayLoadObject.Add(lDeviceIDKVPString)
                                            End If

                                            If m_Multiple_Publish_Tag_Ids = True Then
                                                If tagPublishAlias <> "" Then
                                                    If tagPublishAlias.Contains("|") Then
                                                        Dim arrIdentities As List(Of String) = tagPublishAlias.Split("|"c).ToList
                                                        Dim counter As Integer = 0
                                                        For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                            Dim lIdentityValue As String = ""
                                                            If counter < arrIdentities.Count Then
                                                                lIdentityValue = arrIdentities(counter)
                                                            End If
                                                            Dim TagIDKVPString As JProperty = New JProperty(lPublishID, lIdentityValue)
                                                            lTopicPayLoadObject.Add(TagIDKVPString)
                                                            counter += 1
                                                        Next
                                                    Else
                                                        For Each lPublishID In m_ListOfPublish_Tag_Ids
                                                            Dim TagIDKVPString As JProperty = New JProperty(lPublishID, tagPublishAlias)
                                                            lTopicPayLoadObject.Add(TagIDKVPString)
                                                        Next
                                                    End If
                                                End If
                                            Else
                                                Dim TagIDKVPString As JProperty = New JProperty(m_Publish_Tag_Id, tagPublishAlias)
                                                lTopicPayLoadObject.Add(TagIDKVPString)
                                            End If
                                        End If


                                        Dim tagValueKVPString As JProperty = New JProperty(m_Publish_Value_Id, Nothing)
                                        lTopicPayLoadObject.Add(tagValueKVPString)

                                        If m_Publish_Include_Quality Then
                                            Dim tagQualityKVPString As JProperty = New JProperty(m_Publish_Quality_Id, False)
                                            lTopicPayLoadObject.Add(tagQualityKVPString)
                                        End If

                                        If m_Publish_Include_Payload_Timestamp = True And m_Publish_Include_Payload_Timestamp_In_Each_Value = True Then
                                            Dim tagDriverTimeStampKVPString As JProperty
                                            Select Case m_Publish_Timestamp_Type
                                                Case ClassOASProperties.TimestampTypes.Custom
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.ToString(m_Publish_Payload_Timestamp_Format))

                                                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, FormatDriverISO8601Timestamp(state.CurrentTimeForUpdates))

                                                Case ClassOASProperties.TimestampTypes.Ticks
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, state.CurrentTimeForUpdates.Ticks)

                                                Case ClassOASProperties.TimestampTypes.Unix
                                                    Dim tsDiff2 As TimeSpan
                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                    Else
                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                    End If
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalSeconds)

                                                Case ClassOASProperties.TimestampTypes.Unix_x_ms

                                                    Dim tsDiff2 As TimeSpan
                                                    If state.CurrentTimeForUpdates.Kind <> DateTimeKind.Utc Then
                                                        tsDiff2 = state.CurrentTimeForUpdates.ToUniversalTime.Subtract(OASTime.dt1970)
                                                    Else
                                                        tsDiff2 = state.CurrentTimeForUpdates.Subtract(OASTime.dt1970)
                                                    End If
                                                    tagDriverTimeStampKVPString = New JProperty(m_Publish_Payload_Timestamp_Id, tsDiff2.TotalMilliseconds)

                                            End Select

                                            lTopicPayLoadObject.Add(tagDriverTimeStampKVPString)
                                        End If

                                        'Do not put a timestamp on the value if the payload timestamp is desired at the beginning of the message
                                        'and not the value. For now there is no option for value format to allow different types.
                                        If m_Publish_Include_Timestamp = True Then
                                            'Add a timestamp to this value message next to the value, quality, tag name string
                                            Dim tagDriverTimeStampKVPString As JProperty
                                            tagDriverTimeStampKVPString = New JProperty(m_Publish_Timestamp_Id, Nothing)

                                            lTopicPayLoadObject.Add(tagDriverTimeStampKVPString)
                                        End If

                                        AddPerTagTopic(lstAsyncPublish, lTag.TagName, tagPublishAlias, lTopicPayLoadObject.ToString())
                                    Else
                                        ' In plain mode a tag with no held value publishes the
                                        ' text "null".
                                        AddPerTagTopic(lstAsyncPublish, lTag.TagName, tagPublishAlias, "null")
                                    End If
                                End If
                            End If
                        Next
                    End If

                End If

                ' Runs after both non-SparkplugB branches, so the next cycle starts from an empty
                ' queue.
                m_PublishTagValuesQueue.Clear()

            End If

            ' Azure schema write: each collected list becomes a 10-slot array with an empty first
            ' slot, the driver name, the ClassTagAndValue entries (OfType drops anything else),
            ' and the scan's update time in slot 5. Slot 4 stays Nothing and the remaining slots
            ' are True. All arrays go in one WriteValues call, and only when m_AzureIoT_45 exists
            ' and m_EnableToUse is set; otherwise they are dropped.
            If listMQTTDataValues.Count > 0 Then
                Dim lSchemaValueList As New List(Of Object)
                For Each lValuesToWrite As List(Of Object) In listMQTTDataValues
                    Dim msgArray(9) As Object
                    msgArray(0) = ""
                    msgArray(1) = m_Name
                    msgArray(2) = lValuesToWrite.OfType(Of ClassTagAndValue)().ToList()
                    msgArray(3) = True
                    msgArray(5) = state.CurrentTimeForUpdates
                    msgArray(6) = True
                    msgArray(7) = True
                    msgArray(8) = True
                    msgArray(9) = True
                    lSchemaValueList.Add(msgArray)
                Next
                If lSchemaValueList.Count > 0 Then
                    If Not m_AzureIoT_45 Is Nothing And m_EnableToUse Then m_AzureIoT_45.WriteValues(lSchemaValueList)
                End If
            End If

            ' The item type in lstAsyncPublish must match each driver's For Each cast:
            ' MqttApplicationMessage for SparkplugB and ClassTopicToPublish for the rest. An item
            ' of any other type would fail that cast.
            If lstAsyncPublish.Count > 0 Then
                'This will publish the p2p and data values to the selected destination
                Select Case m_Driver
                    ' Database and ABSmart queue nothing here; anything built for them in this
                    ' pass is discarded.
                    Case DriverTypes.Database, DriverTypes.ABSmart
                        'driver manager owns the publishing
                    Case DriverTypes.SparkplugB
                        'This is where we post to the MQTT server
                        Dim listPublish As New List(Of Object)
                        For Each msg As MQTTnet.MqttApplicationMessage In lstAsyncPublish
                            ' SparkplugB messages go to MQTT_WriteValue as 9-slot arrays that hold
                            ' only the "SpB" marker, the driver name and the prepared message.
                            ' QoS, retain and payload are already set on the message.
                            Dim msgArray(8) As Object
                            msgArray(0) = "SpB"
                            msgArray(1) = m_Name
                            msgArray(2) = msg
                            listPublish.Add(msgArray)
                        Next
                        MQTT_WriteValue(listPublish.ToArray)

                    Case DriverTypes.MQTT

                        'This is where we post to the MQTT server
                        Dim listPublish As New List(Of Object)
                        For Each msg As ClassTopicToPublish In lstAsyncPublish ' Quality= true on publish
                            ' MQTT arrays carry the topic in slot 2 and the serialized payload
                            ' string in slot 6, with a fixed handle of 0 and two False flags.
                            ' Slots 7 and 8 stay Nothing. All arrays go in a single
                            ' MQTT_WriteValue call.
                            Dim msgArray(8) As Object
                            msgArray(0) = "MQTT" 'DriverInterface
                            msgArray(1) = m_Name
                            msgArray(2) = msg.TopicId    'Tag
                            msgArray(3) = 0     'Client Handle
                            msgArray(4) = False 'isLocal
                            msgArray(5) = False 'isGreaterThan
                            msgArray(6) = msg.Value    'Value of tag as string
                            listPublish.Add(msgArray)
                        Next
                        MQTT_WriteValue(listPublish.ToArray)

                    Case DriverTypes.Kafka
                        ' Kafka entries form a flat list: each message appends four items in order
                        ' (marker, driver name, topic, value). The whole batch is added to the
                        ' shared queue under its lock, so this pass's items go in as one run.
                        Dim topicValuesList As New List(Of Object)
                        For Each msg As ClassTopicToPublish In lstAsyncPublish ' Quality= true on publish
                            topicValuesList.Add("Kafka")
                            topicValuesList.Add(m_Name)
                            topicValuesList.Add(msg.TopicId)      'Tag Name
                            topicValuesList.Add(msg.Value)   'Value of item
                        Next
                        If topicValuesList.Count > 0 Then
                            SyncLock ModuleCommon.KafkaWriteValuesQueue
                                ModuleCommon.KafkaWriteValuesQueue.AddRange(topicValuesList)
                            End SyncLock
                        End If

                    Case DriverTypes.Snowflake
                        ' Snowflake uses the same four-item layout and locking on its own shared
                        ' queue. The rows built above have empty topic ids.
                        Dim snowflakeValuesList As New List(Of Object)
                        For Each msg As ClassTopicToPublish In lstAsyncPublish
                            snowflakeValuesList.Add("Snowflake")
                            snowflakeValuesList.Add(m_Name)
                            snowflakeValuesList.Add(msg.TopicId)
                            snowflakeValuesList.Add(msg.Value)
                        Next
                        If snowflakeValuesList.Count > 0 Then
                            SyncLock ModuleCommon.SnowflakeWriteValuesQueue
                                ModuleCommon.SnowflakeWriteValuesQueue.AddRange(snowflakeValuesList)
                            End SyncLock
                        End If

                    Case DriverTypes.AzureIoT
                        Dim listPublish As New List(Of Object)
                        For Each msg As ClassTopicToPublish In lstAsyncPublish ' Quality= true on publish
                            ' Azure IoT arrays put the topic id first and the payload in slot 2,
                            ' with the scan's update time in slot 5; slot 4 stays Nothing. As with
                            ' the schema write, nothing is sent when m_AzureIoT_45 is missing or
                            ' m_EnableToUse is off.
                            Dim msgArray(8) As Object
                            msgArray(0) = msg.TopicId
                            msgArray(1) = m_Name
                            msgArray(2) = msg.Value    'Value of tag as string
                            msgArray(3) = True
                            msgArray(5) = state.CurrentTimeForUpdates 'This should always be added to the value buffer stream.
                            msgArray(6) = True   'write to buffer
                            msgArray(7) = True 'use scan cycle
                            msgArray(8) = True 'ignore sameValueFlag
                            listPublish.Add(msgArray)
                        Next
                        If listPublish.Count > 0 Then
                            If Not m_AzureIoT_45 Is Nothing And m_EnableToUse Then m_AzureIoT_45.WriteValues(listPublish)
                        End If
                    Case DriverTypes.AWSIoTGateway
                        'Data is published to AWS on the Driver interval here
                        'AWS Gateway needs to store MQTTMessage objects

                        Dim listPublish As New List(Of Object)
                        For Each msg As ClassTopicToPublish In lstAsyncPublish ' Quality= true on publish
                            ' AWS IoT Gateway arrays are enqueued one at a time on the shared
                            ' queue. Slot 3 stays Nothing, slot 6 holds the payload and slot 7 the
                            ' scan time, which is state.CurrentTime rather than the update time
                            ' used for Azure.
                            Dim msgArray(8) As Object
                            msgArray(0) = "AWSIoTGateway"
                            msgArray(1) = m_Name
                            msgArray(2) = msg.TopicId
                            msgArray(4) = False
                            msgArray(5) = False
                            msgArray(6) = msg.Value
                            msgArray(7) = state.CurrentTime
                            msgArray(8) = True
                            listPublish.Add(msgArray)
                        Next
                        If listPublish.Count > 0 Then
                            For i = 0 To listPublish.Count - 1
                                Dim lValueToWrite As Object() = CType(listPublish(i), Object())
                                ModuleCommon.AWSIoTGatewayWriteValuesQueue.Enqueue(lValueToWrite)
                            Next
                        End If
                    ' Any other driver type publishes nothing from this list.
                    Case Else
                End Select

            End If
        End If

    End Sub


End Class
