' Recovers store-and-forward records whose delivery an outage left in doubt, classifies producer
' send failures, and tracks connection loss for this Kafka channel. ResolveQueuedInDoubt copies
' the queue and passes it to ResolveInDoubtEntries, which groups message ids by topic.
' ScanWantedIds then checks that the broker answers, may ask the caller to hold the drain, and
' spends a shared scan budget on FindMessageIdsOnBroker, which reads the tail of each partition
' for the message-id header. Ids found are returned, and topics that could not be checked go to
' ReportPossibleDuplicates. NoteSendFailure classifies send errors and, when the connection looks
' lost, calls NoteKafkaConnectionLost; a bounded window of delivered ids, producer flushing and a
' daily file for rejected records complete the set.
Imports System.Text
Imports Confluent.Kafka
Imports Confluent.Kafka.Admin
Imports Confluent.SchemaRegistry
Imports Newtonsoft.Json
Imports System.Net.Http

Partial Public Class ClassKafkaChannel_45
    Implements IDriverChannel


#Region "Structures/Classes"

#Enable Warning IDE0052



#End Region

#Region "Variables"
    'Kafka Client

    ' Header that carries a record's message id; it is read back from the topic to find
    ' records that are already there.
    Private Const MessageIdHeaderName As String = "fenrevel-message-id"

    ' Store and Forward queue, and whether it holds records left in doubt by an outage.

    ' Last broker reachability answer and when it was taken; an answer is reused for 5 seconds.

    ' Time already spent scanning the broker for in-doubt records, counted against a
    ' total budget of 60 seconds.

    ' Since when in-doubt records have been held while the broker does not answer; the
    ' hold ends after 5 minutes.

    'Monitoring for Store and Forward Error Connection.
    ' Whether the current connection-loss cause is a disconnect (a channel that had a
    ' client and lost it) rather than a failed (re)connect attempt.


    'Name

    'properties necessary to hold imported items and still remember original value

    ' A possible-duplicate report with the same cause as the last one logged within 5
    ' minutes is not logged to the error log again; the number of such reports is added
    ' to the next one that is logged.

    ' When the current run of failed sends began.

    ' Error codes whose first rejected send has already been reported.

    ' Message ids delivered this run, newest at the back, bounded to DeliveredIdWindowMax.
#End Region

    ''' <summary>
    ''' Lists the partition numbers of one topic from admin-client metadata. An empty list means the
    ''' partitions could not be learned: there is no admin client, no metadata came back, or any
    ''' call threw. Callers treat an empty list as "cannot check".
    ''' </summary>
    Private Function GetTopicPartitionIds(topic As String) As List(Of Integer)
        Dim partitionIds As New List(Of Integer)
        Try
            If m_adminClient Is Nothing Then
                Return partitionIds
            End If
            ' The metadata request waits at most 5000 ms, so a silent broker holds the caller for
            ' about that long before the exception path returns an empty list.
            Dim topicMetadata As Confluent.Kafka.Metadata = m_adminClient.GetMetadata(topic, TimeSpan.FromMilliseconds(5000))
            If topicMetadata Is Nothing Then
                Return partitionIds
            End If
            ' Matching on the topic name keeps only partitions of the requested topic, in case the
            ' metadata answer carries entries for other topics.
            For Each topicInfo As TopicMetadata In topicMetadata.Topics
                If topicInfo.Topic = topic Then
                    For Each partitionInfo As PartitionMetadata In topicInfo.Partitions
                        partitionIds.Add(partitionInfo.PartitionId)
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
        Return partitionIds
    End Function

    ''' <summary>
    ''' Returns the message id stored in the record's header as UTF-8 text, or "" when the record
    ''' has no message, no headers, no such header, a null value, or undecodable bytes. Callers
    ''' treat "" as "no id" and skip the record.
    ''' </summary>
    Private Shared Function ReadMessageIdHeader(localResult As ConsumeResult(Of String, Byte())) As String
        Try
            If localResult.Message Is Nothing Then
                Return ""
            End If
            If localResult.Message.Headers Is Nothing Then
                Return ""
            End If
            Dim idBytes As Byte() = Nothing
            ' TryGetLastBytes takes the last header with this name, so if a record carries the
            ' header twice the later value is used.
            If Not localResult.Message.Headers.TryGetLastBytes(MessageIdHeaderName, idBytes) Then
                Return ""
            End If
            If idBytes Is Nothing Then
                Return ""
            End If
            Return Encoding.UTF8.GetString(idBytes)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True when every partition in the map has been read to its end mark. An empty map also gives
    ''' True, so a scan with nothing to read stops at once.
    ''' </summary>
    Private Shared Function AllPartitionsCovered(covered As Dictionary(Of Integer, Boolean)) As Boolean
        For Each partitionEntry As KeyValuePair(Of Integer, Boolean) In covered
            If Not partitionEntry.Value Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Searches the newest records of a topic for the wanted message ids and returns those it saw.
    ''' Nothing means the topic could not be checked: the topic cannot be read, no verify consumer
    ''' could be built, no partitions were found, the budget ran out, or an exception was thrown. An
    ''' empty set means the scan finished without finding any id. The verify consumer is always
    ''' closed in Finally.
    ''' </summary>
    Private Function FindMessageIdsOnBroker(topic As String, wantedIds As HashSet(Of String), budgetMs As Long) As HashSet(Of String)
        If Not TopicReadIsAvailable(topic) Then
            Return Nothing
        End If
        Dim verifyConsumer As IConsumer(Of String, Byte()) = Nothing
        Try
            verifyConsumer = BuildVerifyConsumer()
            If verifyConsumer Is Nothing Then
                Return Nothing
            End If
            Dim partitionIds As List(Of Integer) = GetTopicPartitionIds(topic)
            If partitionIds.Count < 1 Then
                Return Nothing
            End If
            ' The total scan depth is split evenly across partitions, with at least one record
            ' each. For example, a cap of 1000 over 3 partitions reads the last 333 records of
            ' each partition.
            Dim perPartitionDepth As Long = VerifyScanMaxRecords \ partitionIds.Count
            If perPartitionDepth < 1 Then
                perPartitionDepth = 1
            End If
            Dim startOffsets As New List(Of TopicPartitionOffset)
            Dim highWatermarks As New Dictionary(Of Integer, Long)
            Dim covered As New Dictionary(Of Integer, Boolean)
            Dim foundIds As HashSet(Of String)
            For Each partitionId As Integer In partitionIds
                Dim topicPartition As New TopicPartition(topic, New Partition(partitionId))
                Dim watermarks As WatermarkOffsets = verifyConsumer.QueryWatermarkOffsets(topicPartition, TimeSpan.FromMilliseconds(VerifyProbeTimeoutMs))
                Dim highOffset As Long = watermarks.High.Value
                ' The scan starts a fixed depth below the high watermark but never below the low
                ' watermark. For example, with high 1000, low 950 and depth 100, the start of 900
                ' is raised to 950, so offsets 950 to 999 are read.
                Dim startOffset As Long = highOffset - perPartitionDepth
                If startOffset < watermarks.Low.Value Then
                    startOffset = watermarks.Low.Value
                End If
                highWatermarks(partitionId) = highOffset
                ' An empty partition has high equal to low, so its start equals its high
                ' watermark; it is marked covered at once and never assigned to the consumer.
                If highOffset > startOffset Then
                    startOffsets.Add(New TopicPartitionOffset(topicPartition, New Offset(startOffset)))
                    covered(partitionId) = False
                Else
                    covered(partitionId) = True
                End If
            Next
            foundIds = New HashSet(Of String)
            If startOffsets.Count > 0 Then
                verifyConsumer.Assign(startOffsets)
                Dim deadline As DateTime = DateTime.UtcNow.AddMilliseconds(budgetMs)
                Do While True
                    ' The loop stops as soon as every wanted id is found, even if partitions
                    ' remain unread, or when every partition has reached its end.
                    If foundIds.Count >= wantedIds.Count OrElse AllPartitionsCovered(covered) Then
                        Exit Do
                    End If
                    ' Running out of budget returns Nothing rather than the partial set, so ids
                    ' not yet seen count as unchecked instead of absent.
                    If DateTime.UtcNow > deadline Then
                        Return Nothing
                    End If
                    Dim consumeResult As ConsumeResult(Of String, Byte()) = verifyConsumer.Consume(TimeSpan.FromMilliseconds(500))
                    If consumeResult IsNot Nothing Then
                        Dim resultPartition As Integer = consumeResult.Partition.Value
                        Dim messageId As String
                        ' A partition counts as fully read either on an end-of-partition event or
                        ' on reaching the record just below the high watermark taken at the start.
                        ' For example, with high 1000, offset 999 ends it. Records written after
                        ' the watermark was taken are not waited for.
                        If consumeResult.IsPartitionEOF Then
                            covered(resultPartition) = True
                        Else
                            If highWatermarks.ContainsKey(resultPartition) Then
                                If consumeResult.Offset.Value >= highWatermarks(resultPartition) - 1 Then
                                    covered(resultPartition) = True
                                End If
                            End If
                            messageId = ReadMessageIdHeader(consumeResult)
                            If messageId <> "" Then
                                If wantedIds.Contains(messageId) Then
                                    foundIds.Add(messageId)
                                End If
                            End If
                        End If
                    End If
                Loop
            End If
            ' The found set can be empty, which tells the caller that the scan finished but none
            ' of the ids are on the topic.
            Return foundIds
        Catch ex As Exception
            Return Nothing
        Finally
            CloseVerifyConsumer(verifyConsumer)
        End Try
    End Function

    ''' <summary>
    ''' Gathers message ids of queued entries, grouped by topic, and asks ScanWantedIds which are
    ''' already on the broker. Each entry is an Object array with the topic in slot 0; its id is
    ''' built from the topic and slot 1. If everyEntry is False, only entries EntryIsInDoubt accepts
    ''' are checked. Without store and forward, without a connected client, or on any exception, the
    ''' result is an empty set.
    ''' </summary>
    Private Function ResolveInDoubtEntries(entries As Object(), ByRef holdDrain As Boolean, everyEntry As Boolean) As HashSet(Of String)
        Dim foundIds As New HashSet(Of String)
        ' holdDrain is cleared first, so every early return reports that the drain need not be
        ' held.
        holdDrain = False
        Try
            If entries Is Nothing Then
                Return foundIds
            End If
            If Not m_EnableStoreAndForward Then
                Return foundIds
            End If
            If Not m_ClientConnected Then
                Return foundIds
            End If
            Dim wanted As New Dictionary(Of String, HashSet(Of String))
            For Each entry As Object() In entries
                If everyEntry OrElse EntryIsInDoubt(entry) Then
                    Dim topic As String = CStr(entry(0))
                    Dim messageId As String = BuildMessageId(topic, CStr(entry(1)))
                    ' Entries with an empty topic or an empty built id are left out, since they
                    ' cannot be searched for. Entries with the same id collapse into one entry of
                    ' the topic's set.
                    If topic <> "" AndAlso messageId <> "" Then
                        If Not wanted.ContainsKey(topic) Then
                            wanted.Add(topic, New HashSet(Of String))
                        End If
                        wanted(topic).Add(messageId)
                    End If
                End If
            Next
            If wanted.Count < 1 Then
                Return foundIds
            End If
            ' holdDrain comes back from ScanWantedIds unchanged, so the caller learns whether the
            ' broker was silent and the hold is still running.
            Return ScanWantedIds(wanted, holdDrain)
        Catch ex As Exception
        End Try
        Return foundIds
    End Function

    ''' <summary>
    ''' Entry point for draining: skips all work when the flag says the queue holds no in-doubt
    ''' records, and otherwise checks only the entries marked in doubt.
    ''' </summary>
    Private Function ResolveQueuedInDoubt(ByRef holdDrain As Boolean) As HashSet(Of String)
        holdDrain = False
        If Not m_StoreAndForwardHasInDoubt Then
            Return New HashSet(Of String)
        End If
        Dim entries As Object()
        ' The queue lock is held only while copying. The slow broker scan then runs on the copy
        ' without blocking other users of the queue.
        SyncLock m_StoreAndForwardQueue
            entries = m_StoreAndForwardQueue.ToArray()
        End SyncLock
        Return ResolveInDoubtEntries(entries, holdDrain, False)
    End Function

    ''' <summary>
    ''' Checks each topic's wanted ids against the broker and returns every id found. If the broker
    ''' is silent, holdDrain is set and nothing is scanned until the hold time, counted from
    ''' m_InDoubtHoldSinceUtc, has passed. After that the scan runs anyway, and topics it cannot
    ''' check are reported as possible duplicates.
    ''' </summary>
    Private Function ScanWantedIds(wanted As Dictionary(Of String, HashSet(Of String)), ByRef holdDrain As Boolean) As HashSet(Of String)
        Dim foundIds As New HashSet(Of String)
        Dim firstTopic As String = ""
        Dim unresolved As Dictionary(Of String, Integer)
        Dim unresolvedTopic As String
        Dim budgetGone As Boolean
        Dim unreadableTopic As String
        ' Only the first topic in dictionary order is used for the liveness probe, so one silent
        ' probe holds the checks for all topics.
        For Each topicEntry As KeyValuePair(Of String, HashSet(Of String)) In wanted
            If firstTopic = "" Then
                firstTopic = topicEntry.Key
            End If
        Next
        If Not BrokerIsAnswering(firstTopic) Then
            If m_InDoubtHoldSinceUtc = DateTime.MinValue Then
                m_InDoubtHoldSinceUtc = DateTime.UtcNow
            End If
            ' The hold clock starts at the first silent probe and is not reset by later silent
            ' probes. Once the hold time has passed, the code falls through and scans even though
            ' the broker may still be down.
            If DateTime.UtcNow.Subtract(m_InDoubtHoldSinceUtc).TotalMilliseconds < VerifyHoldMaxMs Then
                holdDrain = True
                Return foundIds
            End If
        End If
        ' Clearing the hold start means the next silent period gets a fresh full hold.
        m_InDoubtHoldSinceUtc = DateTime.MinValue
        unresolved = New Dictionary(Of String, Integer)
        unresolvedTopic = ""
        budgetGone = False
        unreadableTopic = ""
        For Each topicEntry As KeyValuePair(Of String, HashSet(Of String)) In wanted
            Dim onBroker As HashSet(Of String) = Nothing
            Dim scanned As Boolean = False
            ' The scan budget is shared by all topics and carried across calls in
            ' m_InDoubtScanSpentMs. Once it is spent, later topics are not scanned at all. For
            ' example, with 60000 ms and 58000 already spent, the next topic gets only 2000 ms.
            Dim remainingMs As Long = VerifyRecoveryBudgetMs - m_InDoubtScanSpentMs
            If remainingMs > 0 Then
                scanned = True
                Dim scanStart As DateTime = DateTime.UtcNow
                onBroker = FindMessageIdsOnBroker(topicEntry.Key, topicEntry.Value, remainingMs)
                Dim spentMs As Double = DateTime.UtcNow.Subtract(scanStart).TotalMilliseconds
                If spentMs > 0 Then
                    m_InDoubtScanSpentMs += CLng(spentMs)
                End If
            End If
            ' A topic that was scanned but returned Nothing is recorded as unreadable, and only
            ' the first such topic is named. A topic skipped for lack of budget sets budgetGone.
            ' Both kinds are counted as unresolved under their full wanted-id count.
            If onBroker Is Nothing Then
                If scanned Then
                    If unreadableTopic = "" Then
                        unreadableTopic = topicEntry.Key
                    End If
                Else
                    budgetGone = True
                End If
                If unresolvedTopic = "" Then
                    unresolvedTopic = topicEntry.Key
                End If
                unresolved(topicEntry.Key) = topicEntry.Value.Count
            Else
                For Each foundId As String In onBroker
                    foundIds.Add(foundId)
                Next
            End If
        Next
        ' The found count is logged once for the whole call, summed over all topics.
        If foundIds.Count > 0 Then
            FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Store and Forward", 1, "Store and Forward: " & foundIds.Count.ToString() & " record(s) left in doubt by the outage were found already on the topic and were not published again.", False, False, "")
        End If
        If unresolved.Count > 0 Then
            ReportPossibleDuplicates(unresolved, unresolvedTopic, budgetGone, unreadableTopic)
        End If
        Return foundIds
    End Function

    ''' <summary>
    ''' Returns whether the broker answered a metadata request, reusing a recent answer. A failed
    ''' request counts as not answering. Without an admin client the answer is False and nothing is
    ''' cached.
    ''' </summary>
    Private Function BrokerIsAnswering(topic As String) As Boolean
        Try
            If m_adminClient Is Nothing Then
                Return False
            End If
            Dim sinceAnsweredMs As Double = DateTime.UtcNow.Subtract(m_BrokerAnsweredUtc).TotalMilliseconds
            ' The non-negative check forces a fresh probe if the clock has moved back behind the
            ' cached time.
            If sinceAnsweredMs >= 0 AndAlso sinceAnsweredMs < BrokerLivenessRetryMs Then
                Return m_BrokerAnswered
            End If
            Dim answered As Boolean = False
            Try
                ' An empty topic asks for cluster-wide metadata instead of one topic's metadata.
                If topic = "" Then
                    m_adminClient.GetMetadata(TimeSpan.FromMilliseconds(BrokerLivenessTimeoutMs))
                Else
                    m_adminClient.GetMetadata(topic, TimeSpan.FromMilliseconds(BrokerLivenessTimeoutMs))
                End If
                answered = True
            Catch metadataEx As Exception
                answered = False
            End Try
            m_BrokerAnswered = answered
            m_BrokerAnsweredUtc = DateTime.UtcNow
            Return answered
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs the unchecked, republished records. The system error is logged on every call. The
    ''' error-log entry is subject to the cause-based suppression, so it lists the records by topic
    ''' and adds the count of suppressed reports.
    ''' </summary>
    Private Sub ReportPossibleDuplicates(unresolved As Dictionary(Of String, Integer), topic As String, budgetGone As Boolean, unreadableTopic As String)
        Dim totalRecords As Long
        Dim topicList As StringBuilder
        Dim listedTopics As Integer
        Dim cause As String
        Dim suppressedBefore As Integer
        Dim suppressedNote As String
        Try
            totalRecords = 0
            topicList = New StringBuilder()
            listedTopics = 0
            For Each topicEntry As KeyValuePair(Of String, Integer) In unresolved
                totalRecords += topicEntry.Value
                ' Only the first PossibleDuplicateTopicsListed topics are named, but every topic's
                ' count goes into the total. For example, with a limit of 3 and 5 topics, the list
                ' reads "a: 2, b: 1, c: 4, and 2 more topic(s)".
                If listedTopics < PossibleDuplicateTopicsListed Then
                    If listedTopics > 0 Then
                        topicList.Append(", ")
                    End If
                    topicList.Append(topicEntry.Key & ": " & topicEntry.Value.ToString())
                    listedTopics += 1
                End If
            Next
            If unresolved.Count > listedTopics Then
                topicList.Append(", and " & (unresolved.Count - listedTopics).ToString() & " more topic(s)")
            End If
            cause = ""
            If budgetGone Then
                cause = cause & " The recovery had spent its whole " & VerifyRecoveryBudgetMs.ToString() & " ms scanning budget before reaching them, which is bounded by design and errs toward a duplicate rather than a loss."
            End If
            If unreadableTopic <> "" Then
                cause = cause & " Topic " & unreadableTopic & " could not be read back, so the driver's consume rights on it are worth checking: until it can be read, every recovery republishes unchecked."
            End If
            FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Store and Forward", 1, "Store and Forward: " & totalRecords.ToString() & " record(s) left in doubt by the outage could not be checked against the topic and were published again, which may duplicate them." & cause & " Each carries its original fenrevel-message-id header. To clean up, group topic " & topic & " by that header and keep one of each.", False, False, "")
            ' Suppression keys on the cause text alone. Reports with the same cause but different
            ' topics or counts inside the interval are only counted. The non-negative check lets a
            ' backward clock jump end the suppression.
            suppressedBefore = 0
            SyncLock m_PossibleDuplicateLogLock
                Dim sinceLoggedMs As Double = DateTime.UtcNow.Subtract(m_PossibleDuplicateLoggedUtc).TotalMilliseconds
                If cause = m_PossibleDuplicateLoggedCause AndAlso sinceLoggedMs >= 0 AndAlso sinceLoggedMs < PossibleDuplicateLogIntervalMs Then
                    m_PossibleDuplicateSuppressed += 1
                    ' Returning from inside SyncLock releases the lock, so a suppressed report
                    ' only bumps the counter.
                    Return
                End If
                suppressedBefore = m_PossibleDuplicateSuppressed
                m_PossibleDuplicateSuppressed = 0
                m_PossibleDuplicateLoggedCause = cause
                m_PossibleDuplicateLoggedUtc = DateTime.UtcNow
            End SyncLock
            suppressedNote = ""
            If suppressedBefore > 0 Then
                suppressedNote = " " & suppressedBefore.ToString() & " earlier report(s) with the same cause were not logged."
            End If
            FENREVELLogs.LogError("Kafka: " & m_Name & ": " & totalRecords.ToString() & " possible duplicate(s) published on recovery, records by topic: " & topicList.ToString() & "." & cause & " Each carries its original fenrevel-message-id header; group the topic by it and keep one of each." & suppressedNote)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Treats fatal errors, all brokers down, and authentication failures as a lost connection. Any
    ''' other code, and a null error, are not.
    ''' </summary>
    Private Function IsConnectionLostError(localError As Confluent.Kafka.Error) As Boolean
        If localError Is Nothing Then
            Return False
        End If
        If localError.IsFatal Then
            Return True
        End If
        Dim code As Confluent.Kafka.ErrorCode = localError.Code
        If code = Confluent.Kafka.ErrorCode.Local_AllBrokersDown OrElse code = Confluent.Kafka.ErrorCode.Local_Authentication OrElse code = Confluent.Kafka.ErrorCode.SaslAuthenticationFailed Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sorts a send error into three classes. Poison means this record itself was rejected:
    ''' serialization, size, format or timestamp. Persistent means configuration, security or
    ''' permission problems that retrying will not fix; any fatal error also counts as Persistent.
    ''' Everything else, including a null error, is Transient.
    ''' </summary>
    Private Shared Function ClassifySendFailure(localError As Confluent.Kafka.Error) As SendFailureClass
        If localError Is Nothing Then
            Return SendFailureClass.Transient
        End If
        If localError.IsFatal Then
            Return SendFailureClass.Persistent
        End If
        Select Case localError.Code
            Case Confluent.Kafka.ErrorCode.Local_BadMsg,
                 Confluent.Kafka.ErrorCode.Local_KeySerialization,
                 Confluent.Kafka.ErrorCode.Local_ValueSerialization,
                 Confluent.Kafka.ErrorCode.InvalidMsg,
                 Confluent.Kafka.ErrorCode.InvalidMsgSize,
                 Confluent.Kafka.ErrorCode.MsgSizeTooLarge,
                 Confluent.Kafka.ErrorCode.RecordListTooLarge,
                 Confluent.Kafka.ErrorCode.InvalidTimestamp,
                 Confluent.Kafka.ErrorCode.UnsupportedForMessageFormat,
                 Confluent.Kafka.ErrorCode.InvalidRecord
                Return SendFailureClass.Poison
            Case Confluent.Kafka.ErrorCode.Local_Resolve,
                 Confluent.Kafka.ErrorCode.Local_Ssl,
                 Confluent.Kafka.ErrorCode.Local_Authentication,
                 Confluent.Kafka.ErrorCode.Local_UnsupportedFeature,
                 Confluent.Kafka.ErrorCode.Local_Fatal,
                 Confluent.Kafka.ErrorCode.Local_NotConfigured,
                 Confluent.Kafka.ErrorCode.TopicException,
                 Confluent.Kafka.ErrorCode.InvalidRequiredAcks,
                 Confluent.Kafka.ErrorCode.TopicAuthorizationFailed,
                 Confluent.Kafka.ErrorCode.GroupAuthorizationFailed,
                 Confluent.Kafka.ErrorCode.ClusterAuthorizationFailed,
                 Confluent.Kafka.ErrorCode.UnsupportedSaslMechanism,
                 Confluent.Kafka.ErrorCode.IllegalSaslState,
                 Confluent.Kafka.ErrorCode.UnsupportedVersion,
                 Confluent.Kafka.ErrorCode.InvalidConfig,
                 Confluent.Kafka.ErrorCode.PolicyViolation,
                 Confluent.Kafka.ErrorCode.TransactionalIdAuthorizationFailed,
                 Confluent.Kafka.ErrorCode.SecurityDisabled,
                 Confluent.Kafka.ErrorCode.SaslAuthenticationFailed,
                 Confluent.Kafka.ErrorCode.UnsupportedCompressionType
                Return SendFailureClass.Persistent
            Case Confluent.Kafka.ErrorCode.NotController,
                 Confluent.Kafka.ErrorCode.InvalidRequest
                Return SendFailureClass.Transient
            Case Else
                Return SendFailureClass.Transient
        End Select
    End Function

    ''' <summary>
    ''' Ends the current run of failed sends, so the 120-second clock in NoteSendFailure starts
    ''' again at the next failure.
    ''' </summary>
    Private Sub NoteSendSucceeded()
        If m_FirstSendFailureUtc <> DateTime.MinValue Then
            m_FirstSendFailureUtc = DateTime.MinValue
        End If
    End Sub

    ''' <summary>
    ''' Classifies a send error and decides whether it marks the connection as lost. Poison errors
    ''' never touch connection state. Persistent and connection-loss errors mark it lost at once.
    ''' Other errors start a timer at the first failure and mark the connection lost only when
    ''' failures go on for more than 120 seconds. A backward clock jump also marks it lost.
    ''' </summary>
    Private Function NoteSendFailure(localError As Confluent.Kafka.Error, context As String) As SendFailureClass
        Dim failureClass As SendFailureClass = ClassifySendFailure(localError)
        If failureClass = SendFailureClass.Poison Then
            Return failureClass
        End If
        If failureClass = SendFailureClass.Persistent Then
            NoteKafkaConnectionLost(context)
            Return failureClass
        End If
        If IsConnectionLostError(localError) Then
            NoteKafkaConnectionLost(context)
            Return failureClass
        End If
        ' The first transient failure only records its time. For example, failures at 0 s and 90 s
        ' leave the client connected, while one at 121 s calls NoteKafkaConnectionLost.
        If m_FirstSendFailureUtc = DateTime.MinValue Then
            m_FirstSendFailureUtc = DateTime.UtcNow
            Return failureClass
        End If
        Dim failingSeconds As Double = DateTime.UtcNow.Subtract(m_FirstSendFailureUtc).TotalSeconds
        If failingSeconds > 120 Or failingSeconds < 0 Then
            NoteKafkaConnectionLost(context)
        End If
        Return failureClass
    End Function

    ''' <summary>
    ''' Captures a client diagnostic the first time each error code is seen; later sends rejected
    ''' with the same code are not captured again. Null errors are ignored.
    ''' </summary>
    Private Sub ReportSendFailureOnce(localError As Confluent.Kafka.Error, text As String)
        Try
            If localError Is Nothing Then
                Return
            End If
            SyncLock m_SendFailureReported
                ' HashSet.Add returns False for a code already present, and the set itself is used
                ' as the lock.
                If Not m_SendFailureReported.Add(CInt(localError.Code)) Then
                    Return
                End If
            End SyncLock
            CaptureKafkaClientDiagnostic(text, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends a rejected record to a daily file in the store-and-forward buffer folder. Each line
    ''' holds the UTC time, the reason, the topic and the message, separated by tabs. Nothing is
    ''' written when no buffer path is set, and write errors are ignored.
    ''' </summary>
    Private Sub ParkPoisonRecord(topic As String, message As String, reason As String)
        Try
            Dim bufferPath As String = FENREVELStoreAndForward.StoreDataLogBufferPathToUse
            If bufferPath Is Nothing OrElse bufferPath = "" Then
                Return
            End If
            ' The buffer path is joined by plain concatenation, so it must already end with a
            ' directory separator. Invalid file-name characters in the channel name become
            ' underscores; for example, "Line/1" gives "Kafka_Line_1_Rejected_<yyyyMMdd>.kad".
            System.IO.File.AppendAllText(bufferPath & "Kafka_" & String.Join("_", m_Name.Split(System.IO.Path.GetInvalidFileNameChars())) & "_Rejected_" & DateTime.UtcNow.ToString("yyyyMMdd") & ".kad", DateTime.UtcNow.ToString("o") & vbTab & reason & vbTab & topic & vbTab & message & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns the first 32 characters of a message id into a Guid for the delivered-id window. Ids
    ''' shorter than 32 characters, or not parsable as 32 hex digits, give Guid.Empty, which the
    ''' window treats as "no key".
    ''' </summary>
    Private Shared Function MessageIdKey(messageId As String) As Guid
        If messageId Is Nothing OrElse messageId.Length < 32 Then
            Return Guid.Empty
        End If
        Try
            Return New Guid(messageId.Substring(0, 32))
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Adds a key to the delivered-id window, evicting the oldest keys first once the window holds
    ''' more than DeliveredIdWindowMax. Guid.Empty is never stored.
    ''' </summary>
    Private Sub RecordDeliveredId(idKey As Guid)
        If idKey <> Guid.Empty Then
            SyncLock m_DeliveredIds
                ' A key already present is not queued again, which keeps the queue and the set
                ' holding the same keys, one entry each.
                If Not m_DeliveredIds.Add(idKey) Then
                    Return
                End If
                m_DeliveredIdOrder.Enqueue(idKey)
                ' For example, with a window of 3 and keys A, B, C held, adding D removes A from
                ' both the queue and the set.
                Do While m_DeliveredIdOrder.Count > DeliveredIdWindowMax
                    m_DeliveredIds.Remove(m_DeliveredIdOrder.Dequeue())
                Loop
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' True only when the key is in the current window. Keys evicted or cleared, and Guid.Empty,
    ''' give False.
    ''' </summary>
    Private Function WasDelivered(idKey As Guid) As Boolean
        If idKey = Guid.Empty Then
            Return False
        End If
        SyncLock m_DeliveredIds
            If m_DeliveredIds.Count <= 0 Then
                Return False
            End If
            Return m_DeliveredIds.Contains(idKey)
        End SyncLock
    End Function

    ''' <summary>
    ''' Empties the set and the queue together under the same lock, so the two never disagree.
    ''' </summary>
    Private Sub ClearDeliveredIds()
        SyncLock m_DeliveredIds
            If m_DeliveredIds.Count <= 0 Then
                Return
            End If
            m_DeliveredIds.Clear()
            m_DeliveredIdOrder.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets how long a drain waits for producers to flush: the message timeout in whole seconds
    ''' plus 2, clamped to 5–45 seconds. For example, 30000 ms gives 32, 300000 ms gives 45, and 0
    ''' gives 5.
    ''' </summary>
    Private Function DrainFlushWaitSeconds() As Integer
        Dim waitSeconds As Integer = CInt(Math.Ceiling(m_MessageTimeoutMs / 1000)) + 2
        If waitSeconds < 5 Then
            waitSeconds = 5
        End If
        If waitSeconds > 45 Then
            waitSeconds = 45
        End If
        Return waitSeconds
    End Function

    ''' <summary>
    ''' Flushes both producers and returns the number of messages still queued. A flush that throws
    ''' counts as one pending message, so the caller never mistakes a failure for a clean flush.
    ''' Each producer may wait up to waitSeconds, so the call can take twice that.
    ''' </summary>
    Private Function FlushProducers(waitSeconds As Integer) As Integer
        Dim pending As Integer = 0
        Try
            If m_producer IsNot Nothing Then
                pending += m_producer.Flush(TimeSpan.FromSeconds(waitSeconds))
            End If
        Catch ex As Exception
            pending += 1
        End Try
        Try
            If m_producerBytes IsNot Nothing Then
                pending += m_producerBytes.Flush(TimeSpan.FromSeconds(waitSeconds))
            End If
        Catch ex As Exception
            pending += 1
        End Try
        Return pending
    End Function

    ''' <summary>
    ''' Marks the client as disconnected, and acts only on the change from connected. Repeated
    ''' reports of the same outage therefore log once and switch the failover choice once.
    ''' </summary>
    Private Sub NoteKafkaConnectionLost(reason As String)
        If m_ClientConnected Then
            m_ClientConnected = False
            ' The failover choice is made only when no restart is already pending. A forced
            ' failover with failover enabled pins the failover settings; otherwise, where failover
            ' is allowed, the next connect switches between the primary and failover settings.
            If Not m_NeedsRestart Then
                If m_ForceFailover AndAlso m_EnableFailover Then
                    m_UseFailoverSettings = True
                ElseIf FailoverAllowed Then
                    m_UseFailoverSettings = Not m_UseFailoverSettings
                End If
            End If
            m_NeedsRestart = True
            SetAllAsBadQuality()
            ' After shutdown, the disconnect is not logged as a system error, and the cause,
            ' reason and time are not recorded.
            If Not m_HasBeenShutdown Then
                m_SystemErrorKafkaComm03 = True
                m_SystemError003IsDisconnect = True
                m_LastConnectFailureLogged = reason
                m_LastConnectFailureLogTime = DateTime.UtcNow
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 003", 3, "Kafka Client Disconnected: " & reason, False, False, "", New StackFrame(0, True))
            End If
            If FENREVELLogs.m_LogTransactionsKafka Then
                FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " Disconnected: " & reason)
            End If
        End If
    End Sub

End Class
