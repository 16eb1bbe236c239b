' Rebuilds and applies the MQTT channel's tag configuration. TagConfigChange turns an array of tag
' rows into PollingList, a map from item address to the runtime topic updates that share it.
' SetupTagDelegatesInGroupAsync then walks that map under lock to rebuild the topic routing table,
' the simulation and topic-timeout tables, broker subscriptions and, for Sparkplug B, rebirth
' commands. Both methods lock PollingList, so setup only sees new tags once a config change has
' finished; when the client is disconnected, setup asks to be run again through
' RunSetupTagDelegatesInGroupAsync. Errors are latched per configuration code, so each failure is
' logged once and its recovery once.
Imports System.Collections.Concurrent
Imports Google.Protobuf
Imports MQTTnet
Imports MQTTnet.Client
Imports MQTTnet.Diagnostics.PacketInspection
Imports MQTTnet.Extensions.ManagedClient



Partial Public Class ClassMQTTChannel_45
    Implements IDriverChannel

    ''' <summary>
    ''' Replaces PollingList with the tags in DevicesForTagsValues. Each element is itself an Object
    ''' array read by position. Only rows with "5" or "46" at index 2 and False at index 10 are
    ''' kept; every other row is skipped without notice.
    ''' </summary>
    Friend Sub TagConfigChange(ByVal DevicesForTagsValues() As Object)
        Dim LogMessage As New System.Text.StringBuilder
        Try


            ' After a shutdown, the first config change clears the flag. It marks the interface
            ' parameters as changed only if they were set at least once before.
            If m_HasBeenShutdown = True Then
                m_HasBeenShutdown = False
                If m_DriverInterfaceParameterHaveBeenSetOnce = True Then
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If

            ' The buffer only fills when detailed logging is also on, so with m_LogDetails off
            ' nothing is written at the end.
            If FENREVELLogs.m_LogTransactionsMQTT = True And m_LogDetails = True Then LogMessage.AppendLine("TagConfigChange")

            ' The map is cleared and rebuilt on every call, so a tag missing from the new array
            ' also disappears from polling.
            SyncLock PollingList
                PollingList.Clear()
                For i = 0 To DevicesForTagsValues.GetLength(0) - 1
                    Dim TagValueInfo() As Object = DevicesForTagsValues(i)
                    ' Because only False passes this test, the same index 10 value passed as the
                    ' constructor's ninth argument is always False.
                    If CBool(TagValueInfo(10)) = False Then

                        Dim TagName As String = CStr(TagValueInfo(0))
                        Dim TagDataType As String = CStr(TagValueInfo(1))

                        ' Type "5" writes to the item address and has an empty read address. Type
                        ' "46" keeps the item address as the grouping key but takes its read and
                        ' write addresses from indexes 11 and 12.
                        If CStr(TagValueInfo(2)) = "5" Or CStr(TagValueInfo(2)) = "46" Then
                            Dim ItemAddress As String = CStr(TagValueInfo(4))
                            Dim ReadAddress As String = ""
                            Dim WriteAddress As String = ItemAddress

                            If CStr(TagValueInfo(2)) = "46" Then
                                ReadAddress = CStr(TagValueInfo(11))
                                WriteAddress = CStr(TagValueInfo(12))
                            End If
                            Dim RuntimeTopicUpdates As List(Of Object)
                            ' Tags with the same item address share one list. For example, rows
                            ' for tags "A" and "B" both at address "plant/line1" give one key
                            ' holding two updates.
                            If PollingList.ContainsKey(ItemAddress) Then
                                RuntimeTopicUpdates = PollingList(ItemAddress)
                            Else
                                RuntimeTopicUpdates = New List(Of Object)
                                PollingList.Add(ItemAddress, RuntimeTopicUpdates)
                            End If
                            Dim RuntimeTopicUpdate As New ClassDriverInterfaceMQTTRuntimeTopicUpdate_45(TagName, TagDataType, WriteAddress, CInt(TagValueInfo(5)), CBool(TagValueInfo(6)), CDbl(TagValueInfo(7)), CBool(TagValueInfo(8)), CBool(TagValueInfo(9)), CBool(TagValueInfo(10)), ReadAddress)
                            RuntimeTopicUpdates.Add(RuntimeTopicUpdate)
                            ' This dictionary is not cleared here, so the initial UpdateValue is
                            ' pushed only the first time a tag and write address pair is seen
                            ' across all calls. For example, tag "T1" with address "x/y" uses the
                            ' key "T1x/y".
                            If m_TagsAndAddressesThatHaveBeenAddedBefore.ContainsKey(TagName & WriteAddress) = False Then
                                m_TagsAndAddressesThatHaveBeenAddedBefore.Add(TagName & WriteAddress, WriteAddress)
                                RuntimeTopicUpdate.UpdateValue(Nothing, Date.Now, False)
                            End If
                        End If
                    End If
                Next

            End SyncLock
            If FENREVELLogs.m_LogTransactionsMQTT = True And m_LogDetails = True Then LogMessage.AppendLine("Client connected " & m_ClientConnected)
            ' Set only after the lock is released and the whole list has been rebuilt.
            m_TagsHaveChanged = True
            ' The error flag latches. A success logs one "OK" entry only if the previous call
            ' logged the exception.
            If m_SystemErrorMQTTConfig02 = True Then
                m_SystemErrorMQTTConfig02 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 002", 2, "MQTTChannel: TagConfigChange: OK", False, False, "")
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsMQTT = True And m_LogDetails = True Then LogMessage.AppendLine("Exception: " & ex.Message)
            If m_SystemErrorMQTTConfig02 = False Then
                m_SystemErrorMQTTConfig02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 002", 2, "MQTTChannel: TagConfigChange: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try

        ' All buffered lines go out in one log entry per call.
        If FENREVELLogs.m_LogTransactionsMQTT = True AndAlso LogMessage.Length > 0 Then
            FENREVELLogs.LogCustomString("Driver-" & m_Name, LogMessage.ToString)
        End If

        ' This runs outside the Try, so confirmations are dropped even after an exception. The
        ' local table is locked before the shared one. Each local key is removed from the shared
        ' table, then the local table is emptied.
        If m_LocalAddTagsConfirmations.Count > 0 Then
            SyncLock m_LocalAddTagsConfirmations
                SyncLock ModuleCommon.AddTagsConfirmations
                    For Each Key As String In m_LocalAddTagsConfirmations.Keys
                        If ModuleCommon.AddTagsConfirmations.ContainsKey(Key) Then
                            ModuleCommon.AddTagsConfirmations.Remove(Key)
                        End If
                    Next
                End SyncLock
                m_LocalAddTagsConfirmations.Clear()
            End SyncLock
        End If


    End Sub
    ''' <summary>
    ''' Rebuilds the routing and subscription state from PollingList in a single synchronous pass.
    ''' Any item address that needs a subscription while the client is disconnected makes the method
    ''' request another run at the end.
    ''' </summary>
    Private Sub SetupTagDelegatesInGroupAsync()
        ' Step0 records progress so that each exception message reports how far the pass got.
        Dim Step0 As Integer = 0
        Dim ReScheduleTask As Boolean = False
        Dim LogMessage As New System.Text.StringBuilder
        Try
            Step0 = 1
            If FENREVELLogs.m_LogTransactionsMQTT = True And m_LogDetails = True Then LogMessage.AppendLine("SetupTagDelegatesInGroup")

            Step0 = 2

            Step0 = 5
            ' One timestamp is shared by every topic timeout deadline in this pass.
            Dim Timestamp As Date = Date.UtcNow
            Step0 = 6
            ' Locks are taken in this fixed order. PollingList is held throughout, so
            ' TagConfigChange cannot replace the list mid-pass.
            SyncLock PollingList
                SyncLock m_SimulationTags
                    SyncLock m_LastTopicUpdateTime
                        m_SimulationTags.Clear()
                        m_LastTopicUpdateTime.Clear()
                        Step0 = 8

                        Step0 = 9
                        ' The routing table starts empty and is refilled topic by topic below.
                        m_AddressesAndDelegates.Clear()

                        ' Stops an address shared by several tags from being subscribed more than
                        ' once in a pass.
                        Dim ClientSubscribeItemAddresses As New Dictionary(Of String, Object)
                        Step0 = 10
                        Try
                            Step0 = 11
                            Step0 = 12
                            For Each Entry1 As KeyValuePair(Of String, Object) In PollingList


                                ' Each item address has its own Try, so a failure in one entry
                                ' logs code 004 and the loop moves on to the next.
                                Try
                                    Step0 = 13
                                    Dim ItemAddress As String = Entry1.Key
                                    Dim RuntimeTopicUpdates As List(Of Object) = Entry1.Value
                                    Step0 = 14
                                    Dim RuntimeTopics As New Dictionary(Of String, Object)
                                    ' For any other driver type no routing, subscriptions or
                                    ' tables are built. Only the OK flag handling below runs.
                                    If m_Driver = DriverTypes.MQTT Or m_Driver = DriverTypes.SparkplugB Then

                                        ' This value is overwritten for each update. The
                                        ' subscription therefore uses the QoS of whichever update
                                        ' first reaches the subscribe step for this address.
                                        Dim DefaultQos As ClassParameterMQTTTag.QoSTypes = ClassParameterMQTTTag.QoSTypes.AtLeastOnce
                                        Dim SpbTopics As New List(Of Object)

                                        For Each RuntimeTopicUpdate As ClassDriverInterfaceMQTTRuntimeTopicUpdate_45 In RuntimeTopicUpdates
                                            DefaultQos = CType(RuntimeTopicUpdate.m_QoS, ClassParameterMQTTTag.QoSTypes)
                                            Dim TagReadOnly As Boolean = RuntimeTopicUpdate.m_ReadOnly
                                            Dim TagWriteOnly As Boolean = RuntimeTopicUpdate.m_WriteOnly
                                            Dim TopicTimeout As Double = RuntimeTopicUpdate.m_TopicTimeout
                                            Dim IncludeTimeStamp As Boolean = RuntimeTopicUpdate.m_IncludeTimeStamp
                                            Dim IncludeQuality As Boolean = RuntimeTopicUpdate.m_IncludeQuality
                                            Dim TopicName As String = RuntimeTopicUpdate.m_Topic
                                            Dim SpBMetric As Boolean
                                            If m_Driver = DriverTypes.SparkplugB Then SpBMetric = RuntimeTopicUpdate.m_SpBMetric

                                            'SparkplugB - Add to Runtime Topic

                                            Dim RuntimeTopicUpdateList1 As List(Of Object)
                                            ' Every update is grouped by its topic, write-only
                                            ' ones included, so writes can still be routed by
                                            ' topic.
                                            If RuntimeTopics.ContainsKey(TopicName) Then
                                                RuntimeTopicUpdateList1 = RuntimeTopics(TopicName)
                                            Else
                                                RuntimeTopicUpdateList1 = New List(Of Object)
                                                RuntimeTopics.Add(TopicName, RuntimeTopicUpdateList1)
                                            End If
                                            RuntimeTopicUpdateList1.Add(RuntimeTopicUpdate)

                                            ' Write-only tags get no subscription, timeout entry
                                            ' or simulation entry.
                                            If TagWriteOnly = False Then
                                                ' Sparkplug B never takes this branch. With
                                                ' simulation on, it falls through to the normal
                                                ' subscribe path.
                                                If m_Simulate = True And m_Driver = DriverTypes.MQTT Then
                                                    If m_SimulationTags.ContainsKey(ItemAddress) = False Then
                                                        m_SimulationTags.Add(ItemAddress, 0)
                                                    End If
                                                Else

                                                    ' MQTT only. The first update for a topic sets its
                                                    ' deadline. For example, a Timestamp of 12:00:00
                                                    ' with TopicTimeout 2.5 gives 12:00:02.5, and later
                                                    ' updates for that topic with other timeouts are
                                                    ' ignored.
                                                    If TopicTimeout > 0.0 And m_Driver = DriverTypes.MQTT Then
                                                        If m_LastTopicUpdateTime.ContainsKey(TopicName) = False Then
                                                            m_LastTopicUpdateTime.Add(TopicName, Timestamp.AddSeconds(TopicTimeout))
                                                        End If
                                                    End If

                                                    ' While disconnected nothing is subscribed. The flag
                                                    ' makes the whole setup be requested again after
                                                    ' this pass.
                                                    If m_ClientConnected = True Then
                                                        If ClientSubscribeItemAddresses.ContainsKey(ItemAddress) = False Then
                                                            ClientSubscribeItemAddresses.Add(ItemAddress, ItemAddress)
                                                            Dim QoS As MQTTnet.Protocol.MqttQualityOfServiceLevel
                                                            ' Any QoS value not listed here falls back to
                                                            ' AtMostOnce.
                                                            Select Case DefaultQos
                                                                Case ClassParameterMQTTTag.QoSTypes.AtLeastOnce
                                                                    QoS = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtLeastOnce
                                                                Case ClassParameterMQTTTag.QoSTypes.AtMostOnce
                                                                    QoS = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtMostOnce
                                                                Case ClassParameterMQTTTag.QoSTypes.ExactlyOnce
                                                                    QoS = MQTTnet.Protocol.MqttQualityOfServiceLevel.ExactlyOnce
                                                                Case Else
                                                                    QoS = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtMostOnce
                                                            End Select
                                                            ' Only plain MQTT subscribes here. The returned task
                                                            ' is not awaited, so this method does not wait for
                                                            ' the broker's acknowledgement.
                                                            If m_Driver <> DriverTypes.SparkplugB Then m_client.SubscribeAsync(ItemAddress, QoS)
                                                            'SparkplugControls
                                                            If m_Driver = DriverTypes.SparkplugB Then
                                                                Dim SparkplugControlAddress As String = ""
                                                                ' For example, "spBv1.0/G1/DDATA/N1/D1" has five
                                                                ' parts and gives "spBv1.0/G1/DCMD/N1/D1".
                                                                ' "spBv1.0/G1/NDATA/N1" has four parts and gives
                                                                ' "spBv1.0/G1/NCMD/N1". A different first segment,
                                                                ' or fewer than four parts, produces no command, and
                                                                ' parts after the fifth are ignored.
                                                                Dim Addresses() As String = ItemAddress.Split("/")
                                                                Dim ValidTopicFound As Boolean = False
                                                                If Addresses.Length > 3 Then

                                                                    If Addresses(0) = "spBv1.0" Then
                                                                        If Addresses.Length > 4 Then
                                                                            SparkplugControlAddress = "spBv1.0" & "/" & Addresses(1) & "/" & "DCMD" & "/" & Addresses(3) & "/" & Addresses(4)
                                                                            ValidTopicFound = True
                                                                        Else
                                                                            SparkplugControlAddress = "spBv1.0" & "/" & Addresses(1) & "/" & "NCMD" & "/" & Addresses(3)
                                                                        End If
                                                                    End If
                                                                End If
                                                                ' ValidTopicFound is True only for device-level
                                                                ' addresses with five or more parts, which picks the
                                                                ' device rebirth metric over the node one.
                                                                If SparkplugControlAddress <> "" Then
                                                                    Dim ControlName As String
                                                                    If ValidTopicFound Then
                                                                        ControlName = "Device Control/Rebirth"
                                                                    Else
                                                                        ControlName = "Node Control/Rebirth"
                                                                    End If
                                                                    SpbTopics.Add(New SpBTopic_MetricName(SparkplugControlAddress, ControlName))
                                                                End If

                                                            End If
                                                        End If
                                                    Else
                                                        ReScheduleTask = True
                                                    End If

                                                End If
                                            End If


                                        Next
                                        ' Commands are added only inside the once-per-address
                                        ' subscribe block, and the address is fixed for this
                                        ' entry. So this list holds at most one command.
                                        If SpbTopics.Count > 0 Then
                                            Dim MQttTimeStamp As Date = Date.UtcNow
                                            ' Sparkplug timestamps are whole milliseconds since
                                            ' FENREVELTime.dt1970. Every command sent in this pass
                                            ' carries the same value.
                                            Dim spbtimestamp As ULong = MQttTimeStamp.Subtract(FENREVELTime.dt1970).TotalMilliseconds
                                            For Each SpBTopic As SpBTopic_MetricName In SpbTopics

                                                ' Each command payload carries a single metric,
                                                ' named after the rebirth control, with BooleanValue
                                                ' True.
                                                Dim rebirthMetrics As New Google.Protobuf.Collections.RepeatedField(Of Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric)()
                                                Dim Metric As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                                Metric.Datatype = 11
                                                Metric.Name = SpBTopic.MetricName
                                                Metric.BooleanValue = True
                                                rebirthMetrics.Add(Metric)

                                                Dim node1Data As New Com.Cirruslink.Sparkplug.Protobuf.Payload()
                                                node1Data.Metrics.Add(rebirthMetrics)
                                                node1Data.Timestamp = spbtimestamp
                                                Dim mqttMessage1 As New MqttApplicationMessage
                                                mqttMessage1.Topic = SpBTopic.Topic
                                                ' Rebirth commands are sent with AtMostOnce,
                                                ' regardless of the tag's configured QoS.
                                                mqttMessage1.QualityOfServiceLevel = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtMostOnce
                                                mqttMessage1.PayloadSegment = node1Data.ToByteArray()
                                                If FENREVELLogs.m_LogTransactionsMQTT = True And m_LogDetails = True Then LogMessage.AppendLine("Sending CMD: " & SpBTopic.Topic)
                                                Publish(mqttMessage1)
                                            Next

                                        End If

                                        ' Each topic is added once. If another item address
                                        ' already produced the same topic, the first entry is
                                        ' kept, this group is dropped and code 006 is logged.
                                        If RuntimeTopics.Count > 0 Then
                                            For Each RuntimeTopic1 As KeyValuePair(Of String, Object) In RuntimeTopics
                                                If m_AddressesAndDelegates.ContainsKey(RuntimeTopic1.Key) Then
                                                    m_SystemErrorConfig06 = True
                                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 006", 6, "The " & m_Driver.ToString & " Topic " & RuntimeTopic1.Key & " is duplicated", False, False, "", New StackFrame(0, True))
                                                Else
                                                    Step0 = 27
                                                    m_AddressesAndDelegates.Add(RuntimeTopic1.Key, RuntimeTopic1.Value)
                                                    ' Code 006 clears on the next topic that is added,
                                                    ' even if that topic differs from the duplicated
                                                    ' one.
                                                    If m_SystemErrorConfig06 = True Then
                                                        m_SystemErrorConfig06 = False
                                                        FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 006", 6, "The " & m_Driver.ToString & " Topic " & RuntimeTopic1.Key & " was added", False, False, "")
                                                    End If

                                                End If


                                            Next
                                        End If


                                    End If

                                    ' Code 004 clears as soon as any later entry succeeds. Entries
                                    ' that alternate between failing and succeeding therefore log
                                    ' repeatedly.
                                    Step0 = 25
                                    If m_SystemErrorConfig04 = True Then
                                        m_SystemErrorConfig04 = False
                                        FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")
                                    End If

                                Catch ex As Exception
                                    If m_SystemErrorConfig04 = False Then
                                        m_SystemErrorConfig04 = True
                                        FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: Step: " & Step0.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    End If
                                End Try
                            Next
                            Step0 = 28
                            Step0 = 29
                            ' Code 005 covers failures outside the per-entry Try, such as
                            ' enumerating PollingList itself.
                            If m_SystemErrorConfig05 = True Then
                                m_SystemErrorConfig05 = False
                                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")
                            End If

                        Catch ex As Exception
                            If m_SystemErrorConfig05 = False Then
                                m_SystemErrorConfig05 = True
                                FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: Step: " & Step0.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                            End If
                        End Try


                    End SyncLock
                End SyncLock
            End SyncLock


            ' The buffered log is written after all three locks have been released.
            If FENREVELLogs.m_LogTransactionsMQTT = True AndAlso LogMessage.Length > 0 Then
                FENREVELLogs.LogCustomString("Driver-" & m_Name, LogMessage.ToString)
            End If

            ' Code 003 is the outermost catch. It also covers failures while taking the locks or
            ' writing the log.
            If m_SystemErrorABConfig03 = True Then
                m_SystemErrorABConfig03 = False
                FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")
            End If
        Catch ex As Exception
            If m_SystemErrorABConfig03 = False Then
                m_SystemErrorABConfig03 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: Step: " & Step0.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If

        End Try

        ' The request is set only after the pass, and it is set even if an exception followed the
        ' disconnected check.
        If ReScheduleTask = True Then
            RunSetupTagDelegatesInGroupAsync = True
        End If
    End Sub
    ''' <summary>
    ''' Only queues the write request under lock; nothing is sent to the broker here.
    ''' </summary>
    Friend Sub WriteValue(ByVal DriverSpecificInfo() As Object) Implements IDriverChannel.WriteValue
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Mirrors the buffering state into a tag, but only when buffering reporting is enabled and a
    ''' tag name is configured.
    ''' </summary>
    Private Sub UpdateBufferingState(ByVal BufferingState As Boolean)
        If m_Comm_Buffering = True AndAlso m_Comm_BufferingTag <> "" Then
            FENREVELWriteTagValues.AddWriteValue(m_Comm_BufferingTag, BufferingState)
        End If
    End Sub
    ''' <summary>
    ''' Writes opposite values to the two status tags. For example, NewQuality True writes False to
    ''' the bad tag and True to the good tag. Each write happens only if that tag is enabled and
    ''' named.
    ''' </summary>
    Private Sub UpdateCommState(ByVal NewQuality As Boolean)
        'Indicates if the the driver can talk with the MQTT
        If m_Comm_Bad = True AndAlso m_Comm_BadTag <> "" Then
            FENREVELWriteTagValues.AddWriteValue(m_Comm_BadTag, Not NewQuality)
        End If
        If m_Comm_Good = True AndAlso m_Comm_GoodTag <> "" Then
            FENREVELWriteTagValues.AddWriteValue(m_Comm_GoodTag, NewQuality)
        End If
    End Sub
End Class
