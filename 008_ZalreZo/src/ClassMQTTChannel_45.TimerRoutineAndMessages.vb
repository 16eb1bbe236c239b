Imports System.Collections.Concurrent
Imports System.Text
Imports MQTTnet
Imports MQTTnet.Extensions.ManagedClient

Partial Public Class ClassMQTTChannel_45
    Implements IDriverChannel

    ''' <summary>
    ''' Last buffering state written to the buffering tag, so the tag is written on a change only.
    ''' </summary>
    Dim m_LastBufferingState As Boolean = False
    ''' <summary>
    ''' Node key (group/edge node) and the UTC time a rebirth was last asked of that node, so a
    ''' node that sends data without a birth is asked at most once per reorder timeout.
    ''' </summary>
    Dim m_SpBRebirthRequested As New Dictionary(Of String, Object)

#Region "Timer Routine"

    ''' <summary>
    ''' Runs every 30 ms. In order: endpoint choice and reconnect, tag set-up, simulation, bad
    ''' quality requests, queued writes (store and forward first, so older values leave first),
    ''' received values to the tags, topic timeouts, Sparkplug B sequence reorder timeouts and the
    ''' buffering state.
    ''' </summary>
    Private Sub TimerRoutine(ByVal State As Object)
        ' The timer is created by a field initializer and can fire before the constructor has set
        ' the name and the parent runtime.
        If m_ParentDriverInterfaceRuntime Is Nothing Then Exit Sub
        If m_InTimerRoutine Then Exit Sub
        m_InTimerRoutine = True

        Dim Step0 As Integer = 0
        Dim LogMessage As New StringBuilder
        Try
            Dim DateTimeNowUtc As Date = Date.UtcNow
            Dim TimeStampNow As Date = If(ModuleCommon.TimeStampIsUTC, DateTimeNowUtc, Date.Now)

            ' Nothing connects before the first deploy has given the settings, nor after Shutdown.
            If m_DriverInterfaceParameterHaveBeenSetOnce AndAlso Not m_HasBeenShutdown Then
                Step0 = 1
                ' The first run after a deploy connects even when no setting differed from the
                ' defaults.
                If Not m_ConnectedCalledAtLeastOnce Then m_DriverInterfaceParameterHasChanged = True
                ' The managed client reconnects by itself. Back on the primary settings no
                ' restart is needed; on the failover settings the flag stays, so the primary is
                ' tried again once the check interval has passed.
                If m_NeedsRestart AndAlso m_ClientConnected AndAlso Not m_UseFailoverSettings AndAlso Not m_ForceFailover Then
                    m_NeedsRestart = False
                End If

                If m_NeedsRestart Then
                    Step0 = 2
                    ' Each endpoint is tried at most once per m_CheckToReturnToOnlineRate seconds.
                    ' A clock set backwards also allows an attempt.
                    If m_ForceFailover AndAlso m_EnableFailover Then
                        If m_LastFailoverMode <> FailOverState.Failover OrElse DateTimeNowUtc < m_LastFailoverReconnectTime OrElse
                            DateTimeNowUtc > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                            If m_LastFailoverMode = FailOverState.Failover Then
                                ForcedFailoverLog.LogForcedFailoverFailure("MQTT", m_Name, "not connected to the failover broker")
                            End If
                            m_UseFailoverSettings = True
                            m_DriverInterfaceParameterHasChanged = True
                            m_LastFailoverReconnectTime = DateTimeNowUtc
                            m_LastFailoverMode = FailOverState.Failover
                        End If
                    Else
                        Select Case m_LastFailoverMode
                            Case FailOverState.FirstConnect
                                m_UseFailoverSettings = False
                                m_DriverInterfaceParameterHasChanged = True
                                m_LastReconnectTime = DateTimeNowUtc
                                m_LastFailoverMode = FailOverState.Primary
                            Case FailOverState.Primary
                                If FailoverAllowed Then
                                    If DateTimeNowUtc < m_LastFailoverReconnectTime OrElse DateTimeNowUtc > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        m_UseFailoverSettings = True
                                        m_DriverInterfaceParameterHasChanged = True
                                        m_LastFailoverReconnectTime = DateTimeNowUtc
                                        m_LastFailoverMode = FailOverState.Failover
                                    End If
                                Else
                                    If DateTimeNowUtc < m_LastReconnectTime OrElse DateTimeNowUtc > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        m_UseFailoverSettings = False
                                        m_DriverInterfaceParameterHasChanged = True
                                        m_LastReconnectTime = DateTimeNowUtc
                                        m_LastFailoverMode = FailOverState.Primary
                                    End If
                                End If
                            Case FailOverState.Failover
                                If DateTimeNowUtc < m_LastReconnectTime OrElse DateTimeNowUtc > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                    m_UseFailoverSettings = False
                                    m_DriverInterfaceParameterHasChanged = True
                                    m_LastReconnectTime = DateTimeNowUtc
                                    m_LastFailoverMode = FailOverState.Primary
                                End If
                        End Select
                    End If
                End If

                If m_DriverInterfaceParameterHasChanged Then
                    Step0 = 3
                    If m_LastFailoverMode = FailOverState.FirstConnect Then
                        m_UseFailoverSettings = False
                        m_LastReconnectTime = DateTimeNowUtc
                        m_LastFailoverMode = FailOverState.Primary
                    End If
                    If m_ForceFailover AndAlso m_EnableFailover Then
                        m_UseFailoverSettings = True
                        m_LastFailoverReconnectTime = DateTimeNowUtc
                        m_LastFailoverMode = FailOverState.Failover
                    ElseIf Not FailoverAllowed Then
                        m_UseFailoverSettings = False
                    End If
                    If OASLogs.m_LogTransactionsMQTT AndAlso m_LogDetails Then
                        LogMessage.AppendLine("Parameters have changed: connecting to " & If(m_UseFailoverSettings, "failover ", "primary ") & If(m_UseFailoverSettings, m_Failover_IPAddress, m_IPAddress))
                    End If
                    ' The flags are cleared before the reconnect, so a failure raised while
                    ' connecting is kept for the next run.
                    m_NeedsRestart = False
                    m_DriverInterfaceParameterHasChanged = False
                    ' Marked disconnected before the reconnect starts, so the tag set-up below
                    ' leaves the subscriptions to the new client's Connected event.
                    m_ClientConnected = False
                    ReconnectToMQTTBroker()
                    m_TagsHaveChanged = True
                End If
            End If

            If m_TagsHaveChanged Then
                Step0 = 4
                m_TagsHaveChanged = False
                SetupTagDelegatesInGroupAsync()
            End If
            ' ReconnectToMQTTBroker clears m_Ready while the session state is rebuilt.
            If Not m_Ready AndAlso m_ClientConnected Then m_Ready = True

            ' Each simulated topic gets the milliseconds since midnight as a good value.
            If m_Simulate AndAlso m_Driver = DriverTypes.MQTT Then
                Step0 = 5
                SyncLock m_SimulationTags
                    For Each SimTag As KeyValuePair(Of String, Object) In m_SimulationTags
                        m_DataQueue.Enqueue(New ClassMQTTValue_45(SimTag.Key, TimeStampNow.TimeOfDay.TotalMilliseconds, TimeStampNow, True))
                    Next
                End SyncLock
            End If

            If m_SetAllAsBad Then
                Step0 = 6
                m_SetAllAsBad = False
                SyncLock PollingList
                    For Each Topics As List(Of Object) In m_AddressesAndDelegates.Values
                        For Each Mt As ClassDriverInterfaceMQTTRuntimeTopicUpdate_45 In Topics
                            Mt.UpdateValue(Nothing, TimeStampNow, False)
                        Next
                    Next
                End SyncLock
            End If

            ' Queued writes. Each request holds rows of nine entries: "SpB" rows carry a ready
            ' MqttApplicationMessage at index 2; plain MQTT rows carry topic (2), include timestamp
            ' (4), include quality (5), value (6), timestamp (7) and quality (8).
            Step0 = 7
            Dim WriteRows As New List(Of Object())
            Dim Request As Object = Nothing
            While m_WriteValuesQueue.TryDequeue(Request)
                For Each Row As Object In CType(Request, Object())
                    If TypeOf Row Is Object() Then WriteRows.Add(CType(Row, Object()))
                Next
            End While

            If OASLicense.MQTT_License Then
                If m_SystemErrorMQTTLicense01 Then
                    m_SystemErrorMQTTLicense01 = False
                    OASLogs.LogSystemError(0, False, "MQTT", m_Name, "License - 001", 1, "MQTT Licensed", False, False, "")
                End If

                Step0 = 8
                If m_EnableStoreAndForward AndAlso m_Driver = DriverTypes.MQTT Then
                    SendStoreAndForward(LogMessage)
                ElseIf m_checkForBufferFiles OrElse m_StoreAndForwardQueue.Count > 0 Then
                    ' Store and forward is off: left-over buffer files and values are dropped, so
                    ' stale values are not sent when it is turned on again.
                    m_CheckBufferedState = True
                    GetAllBufferedFileNames(m_Name)
                    For Each FileName As String In BufferredFileNames
                        Try
                            System.IO.File.Delete(FileName)
                        Catch
                        End Try
                    Next
                    BufferredFileNames.Clear()
                    m_checkForBufferFiles = False
                    m_StoreAndForwardQueue = New ConcurrentQueue(Of Object)
                End If

                Step0 = 9
                For Each Row As Object() In WriteRows
                    If CStr(Row(0)) = "SpB" Then
                        ' Sparkplug B messages are only sent while connected; Publish drops them
                        ' otherwise.
                        If m_client IsNot Nothing Then Publish(CType(Row(2), MqttApplicationMessage))
                    ElseIf m_EnableStoreAndForward AndAlso (Not m_ClientConnected OrElse m_checkForBufferFiles OrElse m_StoreAndForwardQueue.Count > 0) Then
                        ' Older buffered values leave first, so new ones queue behind them.
                        m_StoreAndForwardQueue.Enqueue(Row)
                    ElseIf m_client IsNot Nothing Then
                        PublishRow(Row, LogMessage)
                    End If
                Next

                ' The managed client holds what it could not send yet. The stopwatch and the
                ' buffer timer run while it does; ApplicationMessageProcessed stops them at zero,
                ' and BufferReconnectRoutine reconnects when the timeout passes first.
                If m_client IsNot Nothing AndAlso m_client.PendingApplicationMessagesCount > 0 AndAlso Not m_SWBufferTime.IsRunning Then
                    m_SWBufferTime.Start()
                    If m_MQTTBufferTimeout > 0 Then BufferTimer.Start()
                End If
            ElseIf WriteRows.Count > 0 OrElse Not m_DataQueue.IsEmpty Then
                ' Without the licence nothing is published and received values are dropped.
                Dim Dropped As Object = Nothing
                While m_DataQueue.TryDequeue(Dropped)
                End While
                If Not m_SystemErrorMQTTLicense01 Then
                    m_SystemErrorMQTTLicense01 = True
                    OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "License - 001", 1, "MQTT Not Licensed", False, False, "", New StackFrame(0, True))
                End If
            End If

            ' Received values to the tags that read their topic.
            Step0 = 10
            Dim DataValues As New List(Of ClassMQTTValue_45)
            Dim DataItem As Object = Nothing
            While m_DataQueue.TryDequeue(DataItem)
                DataValues.Add(CType(DataItem, ClassMQTTValue_45))
            End While
            If DataValues.Count > 0 Then
                SyncLock PollingList
                    SyncLock m_LastTopicUpdateTime
                        For Each MQTTValue As ClassMQTTValue_45 In DataValues
                            If m_AddressesAndDelegates.ContainsKey(MQTTValue.Topic) Then
                                UpdateTopic(MQTTValue.Topic, MQTTValue, DateTimeNowUtc)
                            ElseIf m_Driver = DriverTypes.MQTT Then
                                ' A tag may read a topic filter with + or # wildcards.
                                For Each Key As String In m_AddressesAndDelegates.Keys
                                    If (Key.Contains("+") OrElse Key.Contains("#")) AndAlso MqttTopicFilterComparer.Compare(MQTTValue.Topic, Key) = MqttTopicFilterCompareResult.IsMatch Then
                                        UpdateTopic(Key, MQTTValue, DateTimeNowUtc)
                                    End If
                                Next
                            End If
                            If OASLogs.m_LogTransactionsMQTT AndAlso m_LogDetails Then
                                LogMessage.AppendLine("Received: " & MQTTValue.Topic & " Quality: " & MQTTValue.Quality.ToString & " Value: " & If(MQTTValue.Value Is Nothing, "", MQTTValue.Value.ToString))
                            End If
                        Next
                    End SyncLock
                End SyncLock
            End If

            ' A topic whose deadline passed without a value goes bad; the deadline then moves on
            ' by its timeout, so it is set bad once per timeout.
            Step0 = 11
            If m_Driver = DriverTypes.MQTT AndAlso m_LastTopicUpdateTime.Count > 0 Then
                SyncLock PollingList
                    SyncLock m_LastTopicUpdateTime
                        For Each Key As String In New List(Of String)(m_LastTopicUpdateTime.Keys)
                            If DateTimeNowUtc > CDate(m_LastTopicUpdateTime(Key)) AndAlso m_AddressesAndDelegates.ContainsKey(Key) Then
                                Dim Timeout As Double = 0
                                For Each Mt As ClassDriverInterfaceMQTTRuntimeTopicUpdate_45 In CType(m_AddressesAndDelegates(Key), List(Of Object))
                                    Mt.UpdateValue(Nothing, TimeStampNow, False)
                                    If Timeout <= 0 Then Timeout = Mt.m_TopicTimeout
                                Next
                                m_LastTopicUpdateTime(Key) = DateTimeNowUtc.AddSeconds(Math.Max(Timeout, 1))
                                If OASLogs.m_LogTransactionsMQTT AndAlso m_LogDetails Then LogMessage.AppendLine("Topic timeout: " & Key)
                            End If
                        Next
                    End SyncLock
                End SyncLock
            End If

            ' Sparkplug B messages held for a missing sequence number: once the reorder timeout
            ' passes the gap is taken as lost and the node is asked for a rebirth.
            Step0 = 12
            If m_SpBNodeSeqReorderActivate Then
                Dim StillWaiting As Boolean = False
                Dim RebirthTopics As New List(Of String)
                SyncLock m_SpBNodeSeqs
                    For Each Entry As KeyValuePair(Of String, Object) In m_SpBNodeSeqs
                        Dim SeqQueue As SpBNodeSeqQueue = CType(Entry.Value, SpBNodeSeqQueue)
                        If SeqQueue.PrevSeqs.Count > 0 Then
                            If DateTimeNowUtc.Subtract(SeqQueue.LastCorrectSeqTime).TotalMilliseconds > m_SpBReorderTimeout Then
                                LogInvalidSeq(Entry.Key, SeqQueue.NextSeq)
                                SeqQueue.PrevSeqs.Clear()
                                RebirthTopics.Add(SeqQueue.RebirthTopicNode)
                            Else
                                StillWaiting = True
                            End If
                        End If
                    Next
                    m_SpBNodeSeqReorderActivate = StillWaiting
                End SyncLock
                For Each RebirthTopic As String In RebirthTopics
                    RequestSpBRebirth(RebirthTopic, True)
                Next
            End If

            ' Device reads have nothing to poll on a subscribing channel; the requests are
            ' taken off so the list does not grow.
            If m_DeviceReadItemsAvailable Then
                m_DeviceReadItemsAvailable = False
                SyncLock m_DeviceReadItems
                    m_DeviceReadItems.Clear()
                End SyncLock
            End If

            Dim Buffering As Boolean = m_EnableStoreAndForward AndAlso (m_checkForBufferFiles OrElse m_StoreAndForwardQueue.Count > 0)
            If Buffering <> m_LastBufferingState Then
                m_LastBufferingState = Buffering
                UpdateBufferingState(Buffering)
            End If

            If m_SystemErrorMQTTComm01 Then
                m_SystemErrorMQTTComm01 = False
                OASLogs.LogSystemError(0, False, "MQTT", m_Name, "Communications - 001", 1, "MQTTChannel: TimerRoutine: OK", False, False, "")
            End If
        Catch ex As Exception
            If OASLogs.m_LogTransactionsMQTT Then LogMessage.AppendLine("TimerRoutine Step: " & Step0.ToString & " Exception: " & ex.Message)
            If Not m_SystemErrorMQTTComm01 Then
                m_SystemErrorMQTTComm01 = True
                OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Communications - 001", 1, "MQTTChannel: TimerRoutine: Step: " & Step0.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        Finally
            If OASLogs.m_LogTransactionsMQTT AndAlso LogMessage.Length > 0 Then
                OASLogs.LogCustomString("Driver-" & m_Name, LogMessage.ToString)
            End If
            m_InTimerRoutine = False
        End Try
    End Sub

    ''' <summary>
    ''' Passes one received value to every tag reading the topic key and moves the key's timeout
    ''' deadline on. The caller holds PollingList and m_LastTopicUpdateTime.
    ''' </summary>
    Private Sub UpdateTopic(ByVal Key As String, ByVal MQTTValue As ClassMQTTValue_45, ByVal DateTimeNowUtc As Date)
        Dim Timeout As Double = 0
        For Each Mt As ClassDriverInterfaceMQTTRuntimeTopicUpdate_45 In CType(m_AddressesAndDelegates(Key), List(Of Object))
            If MQTTValue.Quality Then
                Mt.UpdateValue(MQTTValue.Value, MQTTValue.Timestamp, True)
            Else
                Mt.UpdateValue(Nothing, MQTTValue.Timestamp, False)
            End If
            If Timeout <= 0 Then Timeout = Mt.m_TopicTimeout
        Next
        If m_LastTopicUpdateTime.ContainsKey(Key) Then
            m_LastTopicUpdateTime(Key) = DateTimeNowUtc.AddSeconds(Timeout)
        End If
    End Sub

    ''' <summary>
    ''' Publishes one plain MQTT write row: the value on its topic, then topic/Quality and
    ''' topic/Timestamp when the row asks for them, at the QoS of the tags reading the topic.
    ''' A failure is logged once per topic (Item - 001) and the row is handed back as not sent.
    ''' </summary>
    Private Function PublishRow(ByVal Row As Object(), ByVal LogMessage As StringBuilder) As Boolean
        Dim Topic As String = CStr(Row(2))
        Try
            ' Rows from the publish step fill only topic and value; the other slots count only
            ' when they hold their type.
            Dim IncludeTimeStamp As Boolean = TypeOf Row(4) Is Boolean AndAlso CBool(Row(4))
            Dim IncludeQuality As Boolean = TypeOf Row(5) Is Boolean AndAlso CBool(Row(5))
            Dim QoS As MQTTnet.Protocol.MqttQualityOfServiceLevel = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtLeastOnce
            SyncLock PollingList
                If m_AddressesAndDelegates.ContainsKey(Topic) Then
                    Dim Topics As List(Of Object) = CType(m_AddressesAndDelegates(Topic), List(Of Object))
                    If Topics.Count > 0 Then
                        Select Case CType(CType(Topics(0), ClassDriverInterfaceMQTTRuntimeTopicUpdate_45).m_QoS, ClassParameterMQTTTag.QoSTypes)
                            Case ClassParameterMQTTTag.QoSTypes.AtMostOnce : QoS = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtMostOnce
                            Case ClassParameterMQTTTag.QoSTypes.ExactlyOnce : QoS = MQTTnet.Protocol.MqttQualityOfServiceLevel.ExactlyOnce
                        End Select
                    End If
                End If
            End SyncLock

            Publish(NewMessage(Topic, If(Row(6) Is Nothing, "", Row(6).ToString), QoS))
            If IncludeQuality Then Publish(NewMessage(Topic & "/Quality", (TypeOf Row(8) Is Boolean AndAlso CBool(Row(8))).ToString, QoS))
            If IncludeTimeStamp Then Publish(NewMessage(Topic & "/Timestamp", If(TypeOf Row(7) Is Date, CDate(Row(7)).ToString("o"), ""), QoS))

            If m_SystemErrorItem01List.ContainsKey(Topic) Then
                m_SystemErrorItem01List.Remove(Topic)
                OASLogs.LogSystemError(0, False, "MQTT", m_Name, "Item - 001", 1, Topic & ": Published", False, True, Topic)
            End If
            If OASLogs.m_LogTransactionsMQTT AndAlso m_LogDetails Then LogMessage.AppendLine("Publish: " & Topic)
            Return True
        Catch ex As Exception
            If Not m_SystemErrorItem01List.ContainsKey(Topic) Then
                m_SystemErrorItem01List.Add(Topic, Topic)
                OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Item - 001", 1, Topic & ": Error Publishing: " & ex.Message, False, True, Topic, New StackFrame(0, True))
            End If
            Return False
        End Try
    End Function

    Private Shared Function NewMessage(ByVal Topic As String, ByVal Payload As String, ByVal QoS As MQTTnet.Protocol.MqttQualityOfServiceLevel) As MqttApplicationMessage
        Dim Message As New MqttApplicationMessage
        Message.Topic = Topic
        Message.QualityOfServiceLevel = QoS
        Message.PayloadSegment = New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(If(Payload, "")))
        Return Message
    End Function

    ''' <summary>
    ''' Store and forward for plain MQTT. While connected, buffer files (MQTT_name_MQTT*.mqb) are
    ''' sent first, then the in-memory queue. While not connected, the in-memory queue is written
    ''' to a new buffer file at most once a minute when buffering to disk is on.
    ''' </summary>
    Private Sub SendStoreAndForward(ByVal LogMessage As StringBuilder)
        If m_ResetStoreAndForward Then m_CheckBufferedState = True
        If m_checkForBufferFiles AndAlso (BufferredFileNames.Count < 1 OrElse m_ResetStoreAndForward) Then
            GetAllBufferedFileNames(m_Name)
            If BufferredFileNames.Count < 1 Then m_checkForBufferFiles = False
        End If

        If m_ClientConnected AndAlso m_client IsNot Nothing Then
            Do While BufferredFileNames.Count > 0
                Dim FileName As String = CStr(BufferredFileNames(0))
                If System.IO.File.Exists(FileName) Then
                    Dim Rows() As Object
                    Try
                        Rows = ClassByteConvert.FromByte(System.IO.File.ReadAllBytes(FileName))
                    Catch
                        ' An unreadable buffer file is dropped, not retried.
                        Rows = Array.Empty(Of Object)()
                    End Try
                    For Each Row As Object In Rows
                        If Not PublishRow(CType(Row, Object()), LogMessage) Then Exit Sub
                    Next
                    Try
                        System.IO.File.Delete(FileName)
                    Catch
                    End Try
                End If
                BufferredFileNames.RemoveAt(0)
            Loop
            m_checkForBufferFiles = False

            Dim Item As Object = Nothing
            While m_StoreAndForwardQueue.TryPeek(Item)
                If Not PublishRow(CType(Item, Object()), LogMessage) Then Exit While
                m_StoreAndForwardQueue.TryDequeue(Item)
            End While
            m_LastWriteToBufferTime = Date.UtcNow

        ElseIf m_StoreAndForwardQueue.Count > 0 AndAlso OASStoreAndForward.StoreDataLogBufferToDisk AndAlso OASStoreAndForward.StoreDataLogBufferPathToUse <> "" Then
            Dim SinceLastWrite As TimeSpan = Date.UtcNow.Subtract(m_LastWriteToBufferTime)
            If SinceLastWrite.TotalSeconds > 60 OrElse SinceLastWrite.TotalSeconds < -60 Then
                Dim Rows As New List(Of Object)
                Dim Item As Object = Nothing
                While m_StoreAndForwardQueue.TryDequeue(Item)
                    Rows.Add(Item)
                End While
                Dim Directory As String = OASStoreAndForward.StoreDataLogBufferPathToUse
                ' The fixed-width UTC stamp makes name order write order, which the sort in
                ' GetAllBufferedFileNames relies on.
                Dim FileName As String = System.IO.Path.Combine(Directory, "MQTT_" & m_Name & "_MQTT" & Date.UtcNow.ToString("yyyyMMddHHmmss") & ".mqb")
                Try
                    System.IO.Directory.CreateDirectory(Directory)
                    System.IO.File.WriteAllBytes(FileName, ClassByteConvert.ToByte(Rows.ToArray))
                Catch
                    ' The file was not written, so the values go back to the queue for the next spill.
                    For Each Row As Object In Rows
                        m_StoreAndForwardQueue.Enqueue(Row)
                    Next
                    m_LastWriteToBufferTime = Date.UtcNow
                    Exit Sub
                End Try
                m_checkForBufferFiles = True
                m_CheckBufferedState = True
                If m_LastInFirstOut Then BufferredFileNames.Insert(0, FileName)
                m_LastWriteToBufferTime = Date.UtcNow
                If OASLogs.m_LogTransactionsMQTT Then LogMessage.AppendLine("Buffered " & Rows.Count.ToString & " value(s) to " & FileName)
            End If
        End If
    End Sub

#End Region

#Region "Received Messages"

    ''' <summary>
    ''' Handler of the managed client's received messages. Plain MQTT payloads are queued as text
    ''' values of their topic; Sparkplug B messages are decoded here (STATE, commands, births,
    ''' data and deaths). Tag values are passed on by TimerRoutine.
    ''' </summary>
    Private Function client_PublishArrived(ByVal e As MqttApplicationMessageReceivedEventArgs) As Task
        Try
            If e Is Nothing OrElse e.ApplicationMessage Is Nothing Then Return Task.CompletedTask
            Dim Message As MqttApplicationMessage = e.ApplicationMessage
            If OASLogs.m_LogTransactionsMQTT AndAlso m_LogDetails Then
                OASLogs.LogCustomString("Driver-" & m_Name, "Received topic: " & Message.Topic)
            End If

            If m_Driver = DriverTypes.SparkplugB Then
                ProcessSpBMessage(Message)
            Else
                Dim TimeStamp As Date = If(ModuleCommon.TimeStampIsUTC, Date.UtcNow, Date.Now)
                m_DataQueue.Enqueue(New ClassMQTTValue_45(Message.Topic, Message.ConvertPayloadToString(), TimeStamp, True))
            End If

            If m_SystemErrorClient_PublishArrived_Main Then
                m_SystemErrorClient_PublishArrived_Main = False
                OASLogs.LogSystemError(0, False, "MQTT", m_Name, "Client Publish Arrived Main", 1, "MQTTChannel: client_PublishArrived: OK", False, False, "")
            End If
        Catch ex As Exception
            If Not m_SystemErrorClient_PublishArrived_Main Then
                m_SystemErrorClient_PublishArrived_Main = True
                OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Client Publish Arrived Main", 1, "MQTTChannel: client_PublishArrived: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try
        Return Task.CompletedTask
    End Function

    Private Sub ProcessSpBMessage(ByVal Message As MqttApplicationMessage)
        Dim Elements() As String = Message.Topic.Split("/"c)

        ' STATE/<host> (2.2) or spBv1.0/STATE/<host> (3.0): only this channel's host counts.
        If (Elements.Length = 2 AndAlso Elements(0) = "STATE") OrElse (Elements.Length = 3 AndAlso Elements(0) = "spBv1.0" AndAlso Elements(1) = "STATE") Then
            If Elements(Elements.Length - 1) = m_SpBSCADAHostID AndAlso m_SpBMode = ClassOASProperties.SpBModes.Edge_x_Node Then
                ProcessSpBState(Message.ConvertPayloadToString())
            End If
            Exit Sub
        End If

        ' spBv1.0/<group>/<message type>/<edge node>[/<device>]
        If Elements.Length < 4 OrElse Elements(0) <> "spBv1.0" Then Exit Sub
        Dim ThePayload As Com.Cirruslink.Sparkplug.Protobuf.Payload = Com.Cirruslink.Sparkplug.Protobuf.Payload.Parser.ParseFrom(Message.Payload)
        Dim GroupID As String = Elements(1)
        Dim MessageType As String = Elements(2)
        Dim EdgeNodeID As String = Elements(3)
        Dim DeviceID As String = If(Elements.Length > 4, Elements(4), "")

        If m_SpBMode = ClassOASProperties.SpBModes.Edge_x_Node Then
            ' An edge node takes commands: rebirth requests and writes to its metrics.
            If MessageType <> "NCMD" AndAlso MessageType <> "DCMD" Then Exit Sub
            Dim NodeBirthTopic As String = "spBv1.0/" & GroupID & "/NBIRTH/" & EdgeNodeID
            Dim Writes As New List(Of Object)
            For Each Metric As Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric In ThePayload.Metrics
                If MessageType = "NCMD" AndAlso Metric.Name = "Node Control/Rebirth" Then
                    If Metric.BooleanValue Then m_ParentDriverInterfaceRuntime.ResendNodeBirth(NodeBirthTopic, NodeBirthTopic, "spBv1.0/" & GroupID & "/NDEATH/" & EdgeNodeID)
                ElseIf MessageType = "DCMD" AndAlso Metric.Name = "Device Control/Rebirth" Then
                    If Metric.BooleanValue Then m_ParentDriverInterfaceRuntime.ResendDeviceBirth("spBv1.0/" & GroupID & "/DBIRTH/" & EdgeNodeID & "/" & DeviceID, NodeBirthTopic, "spBv1.0/" & GroupID & "/DDEATH/" & EdgeNodeID & "/" & DeviceID)
                ElseIf Metric.Name <> "" Then
                    Dim ValSet As Boolean = False
                    Dim BadQuality As Boolean = False
                    Dim DataType As String = ""
                    Dim Value As Object = getSparkplugValue(Metric, ValSet, BadQuality, DataType)
                    ' The runtime maps "<command topic>/<metric name>" to the tag to write.
                    If ValSet AndAlso Not BadQuality Then Writes.Add(New SpBTopicAndValue(Message.Topic & "/" & Metric.Name, Value))
                End If
            Next
            If Writes.Count > 0 Then m_ParentDriverInterfaceRuntime.WriteSpBMetrics(Writes)
            Exit Sub
        End If

        ' Host application: the configured group, edge node and device filters apply.
        If m_SpBFilterGroupsList.Count > 0 AndAlso Not m_SpBFilterGroupsList.ContainsKey(GroupID) Then Exit Sub
        If m_SpBFilterEdgeNodesList.Count > 0 AndAlso Not m_SpBFilterEdgeNodesList.ContainsKey(EdgeNodeID) Then Exit Sub
        If DeviceID <> "" AndAlso m_SpBFilterDevicesList.Count > 0 AndAlso Not m_SpBFilterDevicesList.ContainsKey(DeviceID) Then Exit Sub

        Dim NodeKey As String = GroupID & "/" & EdgeNodeID
        Dim NodeCmdTopic As String = "spBv1.0/" & GroupID & "/NCMD/" & EdgeNodeID
        Select Case MessageType
            Case "NBIRTH"
                ' A birth starts the node's session: sequence, aliases and data follow from it.
                SyncLock m_SpBNTopicsRecieved
                    m_SpBNTopicsRecieved(NodeKey) = NodeKey
                End SyncLock
                SyncLock m_SpBNodeSeqs
                    Dim SeqQueue As New SpBNodeSeqQueue(Date.UtcNow, NodeCmdTopic)
                    SeqQueue.NextSeq = (ThePayload.Seq + 1UL) Mod 256UL
                    m_SpBNodeSeqs(NodeKey) = SeqQueue
                End SyncLock
                SyncLock m_spBAliasList
                    m_spBAliasList(NodeKey) = New Dictionary(Of String, Object)
                End SyncLock
                SyncLock m_SpBRebirthRequested
                    m_SpBRebirthRequested.Remove(NodeKey)
                End SyncLock
                If m_SystemErrorSpBInvalidSeq Then
                    m_SystemErrorSpBInvalidSeq = False
                    OASLogs.LogSystemError(0, False, "MQTT", m_Name, "InvalidSeq", 1, "Sparkplug B node " & NodeKey & " reborn", False, False, "")
                End If
                ProcessSpBData(Elements, ThePayload)

            Case "DBIRTH", "NDATA", "DDATA", "DDEATH"
                Dim BirthSeen As Boolean
                SyncLock m_SpBNTopicsRecieved
                    BirthSeen = m_SpBNTopicsRecieved.ContainsKey(NodeKey)
                End SyncLock
                SyncLock m_SpBNodeSeqs
                    BirthSeen = BirthSeen AndAlso m_SpBNodeSeqs.ContainsKey(NodeKey)
                End SyncLock
                If Not BirthSeen Then
                    ' Data from a node whose birth was not seen cannot be resolved: ask for one.
                    RequestSpBRebirth(NodeCmdTopic, False)
                    Exit Sub
                End If
                ' Messages are processed in sequence order. One that arrives early waits, up to
                ' the reorder timeout (see TimerRoutine), for the missing ones.
                Dim ToProcess As New List(Of SpBSeqAndPayload)
                Dim InvalidSeq As Boolean = False
                SyncLock m_SpBNodeSeqs
                    Dim SeqQueue As SpBNodeSeqQueue = CType(m_SpBNodeSeqs(NodeKey), SpBNodeSeqQueue)
                    If ThePayload.Seq = SeqQueue.NextSeq Then
                        ToProcess.Add(New SpBSeqAndPayload(ThePayload.Seq, ThePayload, Elements))
                        SeqQueue.NextSeq = (SeqQueue.NextSeq + 1UL) Mod 256UL
                        SeqQueue.LastCorrectSeqTime = Date.UtcNow
                        Do While SeqQueue.PrevSeqs.ContainsKey(SeqQueue.NextSeq)
                            ToProcess.Add(CType(SeqQueue.PrevSeqs(SeqQueue.NextSeq), SpBSeqAndPayload))
                            SeqQueue.PrevSeqs.Remove(SeqQueue.NextSeq)
                            SeqQueue.NextSeq = (SeqQueue.NextSeq + 1UL) Mod 256UL
                        Loop
                    ElseIf m_SpBReorderTimeout > 0 Then
                        If SeqQueue.PrevSeqs.Count = 0 Then SeqQueue.LastCorrectSeqTime = Date.UtcNow
                        SeqQueue.PrevSeqs(ThePayload.Seq) = New SpBSeqAndPayload(ThePayload.Seq, ThePayload, Elements)
                        m_SpBNodeSeqReorderActivate = True
                    Else
                        InvalidSeq = True
                        LogInvalidSeq(NodeKey, SeqQueue.NextSeq)
                    End If
                End SyncLock
                If InvalidSeq Then
                    RequestSpBRebirth(NodeCmdTopic, True)
                    Exit Sub
                End If
                For Each Held As SpBSeqAndPayload In ToProcess
                    ProcessSpBData(Held.TopicElements, Held.ThePayload)
                Next

            Case "NDEATH"
                SyncLock m_SpBNTopicsRecieved
                    m_SpBNTopicsRecieved.Remove(NodeKey)
                End SyncLock
                SyncLock m_SpBNodeSeqs
                    m_SpBNodeSeqs.Remove(NodeKey)
                End SyncLock
                SetSpBTopicsBad("spBv1.0/" & GroupID & "/NDATA/" & EdgeNodeID & "/", "spBv1.0/" & GroupID & "/DDATA/" & EdgeNodeID & "/")
        End Select
    End Sub

    ''' <summary>
    ''' Births, data and device deaths of one node, in sequence order. Each metric value is queued
    ''' under "spBv1.0/group/NDATA/node/metric" or "spBv1.0/group/DDATA/node/device/metric", the
    ''' address the Sparkplug B tags read.
    ''' </summary>
    Private Sub ProcessSpBData(ByVal Elements() As String, ByVal ThePayload As Com.Cirruslink.Sparkplug.Protobuf.Payload)
        Dim GroupID As String = Elements(1)
        Dim MessageType As String = Elements(2)
        Dim EdgeNodeID As String = Elements(3)
        Dim DeviceID As String = If(Elements.Length > 4, Elements(4), "")
        Dim NodeKey As String = GroupID & "/" & EdgeNodeID
        Dim DeviceKey As String = If(DeviceID = "", NodeKey, NodeKey & "/" & DeviceID)
        Dim BaseTopic As String = If(DeviceID = "", "spBv1.0/" & GroupID & "/NDATA/" & EdgeNodeID, "spBv1.0/" & GroupID & "/DDATA/" & EdgeNodeID & "/" & DeviceID)

        If MessageType = "DDEATH" Then
            SetSpBTopicsBad(BaseTopic & "/")
            Exit Sub
        End If
        Dim IsBirth As Boolean = (MessageType = "NBIRTH" OrElse MessageType = "DBIRTH")

        For Each Metric As Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric In ThePayload.Metrics
            Dim MetricName As String = ""
            If Metric.HasName AndAlso Metric.Name <> "" Then
                MetricName = Metric.Name
                ' Births give each metric's alias; aliases are unique within an edge node.
                If IsBirth AndAlso Metric.HasAlias Then
                    SyncLock m_spBAliasList
                        If Not m_spBAliasList.ContainsKey(NodeKey) Then m_spBAliasList(NodeKey) = New Dictionary(Of String, Object)
                        Dim NodeAliases As Dictionary(Of String, Object) = CType(m_spBAliasList(NodeKey), Dictionary(Of String, Object))
                        NodeAliases(Metric.Alias.ToString) = MetricName
                    End SyncLock
                    SyncLock m_spBNamesWithAlias
                        If Not m_spBNamesWithAlias.ContainsKey(DeviceKey) Then m_spBNamesWithAlias(DeviceKey) = New Dictionary(Of String, Object)
                        Dim DeviceAliases As Dictionary(Of String, Object) = CType(m_spBNamesWithAlias(DeviceKey), Dictionary(Of String, Object))
                        DeviceAliases(MetricName) = Metric.Alias
                    End SyncLock
                End If
            ElseIf Metric.HasAlias Then
                SyncLock m_spBAliasList
                    If m_spBAliasList.ContainsKey(NodeKey) Then
                        Dim Aliases As Dictionary(Of String, Object) = CType(m_spBAliasList(NodeKey), Dictionary(Of String, Object))
                        If Aliases.ContainsKey(Metric.Alias.ToString) Then MetricName = CStr(Aliases(Metric.Alias.ToString))
                    End If
                End SyncLock
            End If
            If MetricName = "" Then Continue For
            If m_SpBExcludeMetricsList.ContainsKey(MetricName) Then Continue For

            Dim ValSet As Boolean = False
            Dim BadQuality As Boolean = False
            Dim DataType As String = ""
            Dim Value As Object = getSparkplugValue(Metric, ValSet, BadQuality, DataType)
            ' Historical and transient metrics, and metrics without a value, change no tag.
            If Not ValSet AndAlso Not BadQuality Then Continue For

            Dim Milliseconds As ULong = If(Metric.HasTimestamp, Metric.Timestamp, ThePayload.Timestamp)
            Dim TimeStamp As Date = If(Milliseconds > 0UL, OASTime.dt1970.AddMilliseconds(Milliseconds), Date.UtcNow)
            If Not ModuleCommon.TimeStampIsUTC Then TimeStamp = TimeStamp.ToLocalTime

            Dim Topic As String = BaseTopic & "/" & MetricName
            m_DataQueue.Enqueue(New ClassMQTTValue_45(Topic, If(BadQuality, Nothing, Value), TimeStamp, Not BadQuality))
            If Not BadQuality Then
                SyncLock m_SpBTopicsPostedAsGood
                    m_SpBTopicsPostedAsGood(Topic) = Topic
                End SyncLock
            End If

            ' New metrics of a birth are offered as tags when tags are added automatically.
            If IsBirth AndAlso m_AddTagsAutomatically Then
                Dim Known As Boolean
                SyncLock PollingList
                    Known = m_AddressesAndDelegates.ContainsKey(Topic)
                End SyncLock
                If Not Known Then
                    SyncLock m_TagsPrevAdded
                        If Not m_TagsPrevAdded.ContainsKey(Topic) Then
                            m_TagsPrevAdded.Add(Topic, Topic)
                            Dim TagName As String = GroupID & "." & EdgeNodeID & If(DeviceID = "", "", "." & DeviceID) & "." & MetricName.Replace("/", ".")
                            SyncLock m_TagsToAdd
                                m_TagsToAdd.Add(New ClassMQTTSparkplugTag(TagName, DataType, GroupID, EdgeNodeID, DeviceID, MetricName))
                            End SyncLock
                        End If
                    End SyncLock
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every topic posted good under one of the prefixes goes bad, as the node or device that
    ''' published it has died.
    ''' </summary>
    Private Sub SetSpBTopicsBad(ByVal ParamArray Prefixes() As String)
        Dim TimeStamp As Date = If(ModuleCommon.TimeStampIsUTC, Date.UtcNow, Date.Now)
        SyncLock m_SpBTopicsPostedAsGood
            For Each Topic As String In New List(Of String)(m_SpBTopicsPostedAsGood.Keys)
                For Each Prefix As String In Prefixes
                    If Topic.StartsWith(Prefix, StringComparison.Ordinal) Then
                        m_DataQueue.Enqueue(New ClassMQTTValue_45(Topic, Nothing, TimeStamp, False))
                        m_SpBTopicsPostedAsGood.Remove(Topic)
                        Exit For
                    End If
                Next
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' A host STATE message seen by an edge node. 3.0 payloads are JSON {"online", "timestamp"}
    ''' and one older than the newest seen is ignored; 2.2 payloads are ONLINE or OFFLINE. The host
    ''' coming online asks the runtime for births; going offline takes the node offline.
    ''' </summary>
    Private Sub ProcessSpBState(ByVal PayloadText As String)
        Dim Online As Boolean
        Dim StateTimestamp As ULong = 0
        If m_SpBVersion = ClassOASProperties.SpBVersions.V3_0 Then
            Dim StateObject As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(PayloadText)
            Online = StateObject.Value(Of Boolean)("online")
            StateTimestamp = StateObject.Value(Of ULong)("timestamp")
            If m_OnlineTimestampSet AndAlso StateTimestamp < m_OnlineTimestamp Then Exit Sub
        Else
            Online = (PayloadText.Trim = "ONLINE")
        End If
        m_OnlineTimestamp = StateTimestamp
        m_OnlineTimestampSet = True

        If Online AndAlso Not SpBHostOnline Then
            SpBHostOnline = True
            NeedsSpBBirth = True
            If OASLogs.m_LogTransactionsMQTT Then OASLogs.LogCustomString("Driver-" & m_Name, "Sparkplug B host " & m_SpBSCADAHostID & " online")
        ElseIf Not Online AndAlso SpBHostOnline Then
            SpBHostOnline = False
            m_ParentDriverInterfaceRuntime.SendSpBTakeOffline()
            If OASLogs.m_LogTransactionsMQTT Then OASLogs.LogCustomString("Driver-" & m_Name, "Sparkplug B host " & m_SpBSCADAHostID & " offline")
        End If
    End Sub

    ''' <summary>
    ''' Publishes "Node Control/Rebirth" to a node's NCMD topic. Unless forced, a node is asked
    ''' at most once per reorder timeout (at least one second).
    ''' </summary>
    Private Sub RequestSpBRebirth(ByVal NodeCmdTopic As String, ByVal Force As Boolean)
        If Not m_ClientConnected OrElse m_client Is Nothing Then Exit Sub
        Dim Elements() As String = NodeCmdTopic.Split("/"c)
        Dim NodeKey As String = Elements(1) & "/" & Elements(3)
        SyncLock m_SpBRebirthRequested
            If Not Force AndAlso m_SpBRebirthRequested.ContainsKey(NodeKey) AndAlso
                Date.UtcNow.Subtract(CDate(m_SpBRebirthRequested(NodeKey))).TotalMilliseconds < Math.Max(m_SpBReorderTimeout, 1000) Then Exit Sub
            m_SpBRebirthRequested(NodeKey) = Date.UtcNow
        End SyncLock

        Dim Metric As New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
        Metric.Name = "Node Control/Rebirth"
        Metric.Datatype = MetricDataType.Boolean
        Metric.BooleanValue = True
        Dim RebirthPayload As New Com.Cirruslink.Sparkplug.Protobuf.Payload
        RebirthPayload.Timestamp = CULng(Date.UtcNow.Subtract(OASTime.dt1970).TotalMilliseconds)
        RebirthPayload.Metrics.Add(Metric)
        Dim Message As New MqttApplicationMessage
        Message.Topic = NodeCmdTopic
        Message.QualityOfServiceLevel = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtMostOnce
        Message.PayloadSegment = New ArraySegment(Of Byte)(Google.Protobuf.MessageExtensions.ToByteArray(RebirthPayload))
        If OASLogs.m_LogTransactionsMQTT Then OASLogs.LogCustomString("Driver-" & m_Name, "Sending CMD: " & NodeCmdTopic)
        Publish(Message)
    End Sub

    Private Sub LogInvalidSeq(ByVal NodeKey As String, ByVal ExpectedSeq As ULong)
        If Not m_SystemErrorSpBInvalidSeq Then
            m_SystemErrorSpBInvalidSeq = True
            OASLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "InvalidSeq", 1, "Sparkplug B node " & NodeKey & ": sequence " & ExpectedSeq.ToString & " missing, rebirth requested", False, False, "", New StackFrame(0, True))
        End If
    End Sub

#End Region

End Class
