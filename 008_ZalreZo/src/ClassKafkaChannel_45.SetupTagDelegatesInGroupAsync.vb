' Rebuilds the Kafka channel's topic tables from PollingList and then points the Kafka consumer at
' the resulting topic set. PollingList maps each poll-group key to a dictionary of topic names,
' and each topic maps to a list of tag objects. The rebuild clears and refills the simulation
' tags, the topic-to-tag-list map and the subscription list while holding their locks. Only after
' those locks are released does RefreshConsumer subscribe. Writes do not go through this path:
' WriteValue only queues them.
Imports System.Text
Imports System.Threading
Imports Confluent.Kafka


Partial Public Class ClassKafkaChannel_45
    Implements IDriverChannel

#Region "Kafka Data"

#End Region


#Region "SetupTagDelegatesInGroup"
    ''' <summary>
    ''' Error flags 003, 004 and 005 are logged only when they change state, so a fault that repeats
    ''' on every rebuild is reported once, and an "OK" line is written when it clears.
    ''' </summary>
    Private Sub SetupTagDelegatesInGroupAsync()
        ' Holds the most recent checkpoint reached, so that each exception message can tell which
        ' stage failed.
        Dim Step_Renamed As Integer
        Try
            '<Step - 001>
            Step_Renamed = 1
            Dim LogMessage As New System.Text.StringBuilder
            ' The builder is filled only when Kafka transaction logging is on, which keeps the log
            ' call at the end from firing for an empty message.
            If FENREVELLogs.m_LogTransactionsKafka = True Then
                LogMessage.AppendLine($"Driver Interface: {m_Name} SetupTagDelegatesInGroup")
            End If
            '<Step - 002>
            '<Step - 003>
            Step_Renamed = 2
            Step_Renamed = 5
            '<Step - 004>
            Dim TimeNow As DateTime
            TimeNow = DateTime.UtcNow
            '<Step - 005>
            Step_Renamed = 6
            '<Step - 006>
            SyncLock PollingList
                '<Step - 007>
                SyncLock m_SimulationTags
                    m_SimulationTags.Clear()
                    '<Step - 008>
                    Step_Renamed = 8
                    '<Step - 009>
                    Step_Renamed = 9
                    m_AddressesAndDelegates.Clear()
                    '<Step - 010>
                    Step_Renamed = 10
                    ' Locks are taken in the nested order PollingList, m_SimulationTags,
                    ' m_TopicConsumerList. Any other code that holds more than one of them should
                    ' take them in this order to avoid a deadlock between threads.
                    SyncLock m_TopicConsumerList
                        m_TopicConsumerList.Clear()

                        Dim TopicsAndTags As Dictionary(Of String, Object)
                        ' Each poll group has its own Try block, so a bad group is logged under
                        ' Configuration - 005 and the loop moves on to the next group.
                        For Each PollingListKVP As KeyValuePair(Of String, Object) In PollingList
                            Try
                                '<Step - 011>
                                Step_Renamed = 11
                                ' The key must parse as a number. If it does not, CDbl throws and
                                ' the whole group is skipped through the 005 handler. For example,
                                ' a key of "0.5" becomes 500.
                                Dim PollGroup As Integer = CInt(CDbl(PollingListKVP.Key) * 1000)
                                TopicsAndTags = CType(PollingListKVP.Value, Dictionary(Of String, Object))
                                '<Step - 012>
                                Step_Renamed = 12
                                ' Each topic has its own Try block, so one malformed topic is
                                ' reported as 004 and does not stop its siblings.
                                For Each Topic As KeyValuePair(Of String, Object) In TopicsAndTags
                                    Try
                                        '<Step - 013>
                                        Step_Renamed = 13
                                        Dim Irtu As ClassDriverInterfaceKafkaRuntimeTopicUpdate_45
                                        Dim Topic_Renamed As String = Topic.Key
                                        Dim TagList As List(Of Object) = CType(Topic.Value, List(Of Object))
                                        '<Step - 014>
                                        Step_Renamed = 14
                                        If m_Driver = DriverTypes.Kafka Then
                                            ' The ContainsKey check lets a topic that appears in
                                            ' several poll groups be subscribed only once.
                                            If Not m_TopicConsumerList.ContainsKey(Topic_Renamed) Then
                                                m_TopicConsumerList.Add(Topic_Renamed, Topic_Renamed)
                                            End If
                                            ' Only the first tag decides whether the topic is
                                            ' read. An empty tag list throws here, and the topic
                                            ' is then skipped before it reaches
                                            ' m_AddressesAndDelegates, although it has already
                                            ' been added to the subscription list.
                                            Irtu = CType(TagList(0), ClassDriverInterfaceKafkaRuntimeTopicUpdate_45)
                                            If Irtu.m_WriteOnly = False Then
                                                If m_Simulate Then
                                                    ' In simulation mode a readable topic gets a
                                                    ' simulation entry that starts at 0, and no
                                                    ' connection check is made.
                                                    If Not m_SimulationTags.ContainsKey(Topic_Renamed) Then m_SimulationTags.Add(Topic_Renamed, 0)
                                                Else
                                                    If m_ClientConnected = False Then
                                                        ' When the client is not yet connected, the flag
                                                        ' named after this routine is raised so that the
                                                        ' setup can be run again later.
                                                        RunSetupTagDelegatesInGroupAsync = True
                                                    End If

                                                End If
                                            End If
                                        End If
                                        '<Step - 015>
                                        '<Step - 016>
                                        '<Step - 017>
                                        '<Step - 018>
                                        '<Step - 019>
                                        '<Step - 020>
                                        '<Step - 021>
                                        '<Step - 022>
                                        '<Step - 023>
                                        '<Step - 024>
                                        '<Step - 025>
                                        '<Step - 026>
                                        Step_Renamed = 25
                                        ' A topic that is already present, from an earlier poll
                                        ' group, keeps that first tag list. The later copy only
                                        ' raises error 006.
                                        If m_AddressesAndDelegates.ContainsKey(Topic_Renamed) Then
                                            m_SystemErrorConfig06 = True
                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 006", 6, "The " & m_Driver.ToString & " Topic " & Topic_Renamed & " is duplicated", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                        Else
                                            '<Step - 027>
                                            Step_Renamed = 27
                                            ' The whole tag list is stored under the topic name,
                                            ' so a lookup by topic returns every tag configured
                                            ' for it.
                                            m_AddressesAndDelegates.Add(Topic_Renamed, Topic.Value)
                                            ' Adding any topic successfully clears a 006 that is
                                            ' outstanding. The "was added" message therefore names
                                            ' this topic, which need not be the one that was
                                            ' duplicated.
                                            If m_SystemErrorConfig06 = True Then
                                                m_SystemErrorConfig06 = False
                                                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 006", 6, "The " & m_Driver.ToString & " Topic " & Topic_Renamed & " was added", False, False, "")
                                            End If
                                        End If
                                        If m_SystemErrorConfig04 = True Then
                                            m_SystemErrorConfig04 = False
                                            FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")
                                        End If
                                    Catch ex As Exception
                                        If m_SystemErrorConfig04 = False Then
                                            m_SystemErrorConfig04 = True
                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 004", 4, "Channel: SetupTagDelegatesInGroup: Step: " & Step_Renamed.ToString & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                        End If
                                    End Try
                                Next
                                '<Step - 028>
                                '<Step - 029>
                                Step_Renamed = 28
                                Step_Renamed = 29
                                If m_SystemErrorConfig05 = True Then
                                    m_SystemErrorConfig05 = False
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")
                                End If
                            Catch ex As Exception
                                If m_SystemErrorConfig05 = False Then
                                    m_SystemErrorConfig05 = True
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 005", 5, "Channel: SetupTagDelegatesInGroup: Step: " & Step_Renamed.ToString & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                End If
                            End Try
                        Next
                    End SyncLock
                End SyncLock
            End SyncLock
            ' Runs after all locks are released. It re-subscribes using the topic list that has
            ' just been rebuilt.
            RefreshConsumer()
            If FENREVELLogs.m_LogTransactionsKafka = True AndAlso LogMessage.Length > 0 Then
                FENREVELLogs.LogTransaction(LogMessage.ToString)
            End If
            ' Reaching this point without an exception clears an outstanding 003. Faults inside
            ' groups or topics are caught lower down and never reach the outer handler.
            If m_SystemErrorABConfig03 = True Then
                m_SystemErrorABConfig03 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: OK", False, False, "")
            End If
        Catch ex As Exception
            If m_SystemErrorABConfig03 = False Then
                m_SystemErrorABConfig03 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 003", 3, "Channel: SetupTagDelegatesInGroup: Step: " & Step_Renamed.ToString & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
        End Try
    End Sub

    Private Sub RefreshConsumer()
        ' The refresh request is cleared first, even when no consumer exists yet.
        m_RefreshConsumer = False
        If m_consumer Is Nothing Then Exit Sub
        ' An empty topic set does not subscribe. It cancels the current token instead, if there is
        ' one.
        If m_TopicConsumerList.Count > 0 Then
            Dim Topics() As String = {}
            SyncLock m_TopicConsumerList
                ' ReDim takes an upper bound, so two topics "a" and "b" give Count - 1 = 1, which
                ' is an array of two slots for CopyTo to fill.
                ReDim Topics(m_TopicConsumerList.Count - 1)
                m_TopicConsumerList.Keys.CopyTo(Topics, 0)
            End SyncLock
            ' In Confluent.Kafka, Subscribe replaces the consumer's previous subscription rather
            ' than adding to it.
            m_consumer.Subscribe(Topics)
            ' A fresh token source is created for every new subscription.
            m_consumerToken = New CancellationTokenSource
        Else
            If m_consumerToken IsNot Nothing Then
                m_consumerToken.Cancel()
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Only queues the write under the queue's lock. Nothing is sent to Kafka in this method.
    ''' </summary>
    Friend Sub WriteValue(ByVal DriverSpecificInfo() As Object) Implements IDriverChannel.WriteValue
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
        End SyncLock
    End Sub
End Class
