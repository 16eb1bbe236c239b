Imports ZalreZo.ModuleCommon
Partial Public Class ClassKafkaChannel_45
    Implements IDriverChannel

#Region "Timer Routines"

    Private Sub ConsumerTimerRoutine(ByVal State As Object)

        ' Guard against re-entry; exit if the previous poll has not finished so calls never overlap.
        If System.Threading.Interlocked.CompareExchange(m_ConsumerPolling, 1, 0) <> 0 Then
            Exit Sub
        End If

        Try

            ' Report that the general errors are OK.
            If m_SystemErrorKafkaComm07 Then
                m_SystemErrorKafkaComm07 = False
                LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 007", 7, "KafkaChannel Consumer: TimerRoutine: OK", False, False, "")
            End If

            Try
                ' Local copy of the consumer reference to prevent concurrency related disposed errors.
                Dim localConsumer As Confluent.Kafka.IConsumer(Of String, Byte()) = m_consumer
                ' All three conditions are checked before polling. A missing token means the
                ' consumer has not finished starting.
                If localConsumer Is Nothing OrElse m_ConsumerClosing OrElse m_consumerToken Is Nothing Then Exit Try 'Consumer not ready.

                Dim localResult As Confluent.Kafka.ConsumeResult(Of String, Byte())
                ' One tick keeps consuming for as long as messages arrive. It stops on a Nothing
                ' result, on close, or on an exception. m_ConsumerPolling stays 1 for the whole
                ' drain, and CloseConsumer waits on that flag.
                While True
                    If m_ConsumerClosing OrElse m_consumer IsNot localConsumer Then Exit While
                    Try
                        localResult = localConsumer.Consume(ConsumerPollTimeout)

                        ' Consume returns Nothing when the timeout passes without a message, which
                        ' ends this tick.
                        If localResult Is Nothing Then Exit While
                        ' A result without a message, such as an end-of-partition notice, carries
                        ' no value and is skipped.
                        If localResult.Message IsNot Nothing Then
                            Dim localValue As String = DecodeConsumedValue(localResult.Message.Value)

                            ' Queue(Of T) is not thread-safe, so the enqueue happens under the
                            ' queue's own lock.
                            SyncLock m_DataQueue
                                If TimeStampIsUTC Then
                                    m_DataQueue.Enqueue(New ClassKafkaValue_45(localResult.Topic, localValue, localResult.Message.Timestamp.UtcDateTime, True))
                                Else
                                    ' The broker timestamp is taken as UTC and converted with the
                                    ' machine's time zone.
                                    m_DataQueue.Enqueue(New ClassKafkaValue_45(localResult.Topic, localValue, localResult.Message.Timestamp.UtcDateTime.ToLocalTime, True))
                                End If
                            End SyncLock
                        End If

                    Catch ex As Exception
                        ' The consumer was closed or disposed mid-poll, or this poll failed.
                        ' Stop this poll; the next poll tries again.
                        Exit While
                    End Try
                End While
            Catch ex As Exception
                ' Logged once. The flag stays set until a later tick clears it and logs OK.
                If m_SystemErrorKafkaComm07 = False Then
                    m_SystemErrorKafkaComm07 = True
                    LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 007", 7, "KafkaChannel Consumer: TimerRoutine: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                End If
            End Try
            ' Update the last step.
            m_LastStep = 63

        Finally
            ' The guard is reset in Finally so that any exit clears it. A guard stuck at 1 would
            ' skip every later poll and make CloseConsumer always wait out its full limit.
            System.Threading.Interlocked.Exchange(m_ConsumerPolling, 0)
        End Try

    End Sub

    Private Sub CloseConsumer()
        Dim localConsumer As Confluent.Kafka.IConsumer(Of String, Byte()) = m_consumer
        If localConsumer Is Nothing Then Exit Sub
        ' Set before waiting so a running poll leaves its loop at the next message boundary.
        m_ConsumerClosing = True
        Try
            ' Cancel on a disposed token source throws, and that must not stop the close.
            If m_consumerToken IsNot Nothing Then m_consumerToken.Cancel()
        Catch ex As Exception
        End Try
        Dim waited As Integer = 0
        ' Waits in 10 ms slices, so the wait ends at the first multiple of 10 at or past
        ' ConsumerCloseWaitMs, or sooner once the poll returns.
        While System.Threading.Interlocked.CompareExchange(m_ConsumerPolling, 0, 0) <> 0 AndAlso waited < ConsumerCloseWaitMs
            System.Threading.Thread.Sleep(10)
            waited += 10
        End While
        ' The field is cleared before the handle is disposed or orphaned, so the next tick sees
        ' Nothing and exits at once.
        m_consumer = Nothing
        ' The poll is still inside Consume after the wait, so the handle is not disposed under it.
        ' It goes to the orphan list, SweepOrphanedHandles disposes it on a later pass, and the
        ' closing flag is reset so a newly built consumer can poll.
        If System.Threading.Interlocked.CompareExchange(m_ConsumerPolling, 0, 0) <> 0 Then
            SyncLock m_OrphanedConsumers
                m_OrphanedConsumers.Add(New OrphanedConsumer() With {.Consumer = localConsumer, .AbandonedUtc = DateTime.UtcNow})
            End SyncLock
            m_ConsumerClosing = False
            If m_SystemErrorKafkaComm07 = False Then
                m_SystemErrorKafkaComm07 = True
                LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 007", 7, "KafkaChannel Consumer: poll did not return within " & ConsumerCloseWaitMs.ToString & "ms; consumer not disposed.", False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
            Exit Sub
        End If
        Try
            localConsumer.Dispose()
        Catch ex As Exception
        End Try
        m_ConsumerClosing = False
    End Sub

    ' Called once per publish pass, on the publish task, where nothing else touches these handles.
    ' Closes and disposes only handles that are safe to close; a consumer handle whose poll has not
    ' yet returned is left in the list because another thread is still using it, and a stuck one is
    ' reported once when it has waited past the limit.
    Friend Sub SweepOrphanedHandles()
        Try
            ' A disconnect that could not run while the consumer was busy is retried here once
            ' shutdown has begun and no timer is running.
            If m_PendingDisconnect AndAlso m_ShuttingDown AndAlso Threading.Interlocked.CompareExchange(m_InTimerRoutine, 0, 0) = 0 Then
                ' Cleared before the call so a Disconnect that throws is not retried on every
                ' pass.
                m_PendingDisconnect = False
                Try
                    Disconnect(True)
                Catch ex As Exception
                End Try
                LogError("Kafka: " & m_Name & ": connection closed on a later pass, after shutdown could not close it.")
            End If

            Dim localClosable As New List(Of OrphanedConsumer)
            SyncLock m_OrphanedConsumers
                If m_OrphanedConsumers.Count > 0 Then
                    ' The one shared polling flag decides for every orphan at once. All are
                    ' released together, and only while no poll is running.
                    If Threading.Interlocked.CompareExchange(m_ConsumerPolling, 0, 0) = 0 Then
                        localClosable.AddRange(m_OrphanedConsumers)
                        ' The list is emptied under the lock, but disposal happens after the lock
                        ' is released. A slow Dispose therefore does not block HasPendingClose.
                        m_OrphanedConsumers.Clear()
                    Else
                        For Each localOrphaned In m_OrphanedConsumers
                            If localOrphaned.Reported = False Then
                                Dim localWaitedMs As TimeSpan = DateTime.UtcNow.Subtract(localOrphaned.AbandonedUtc)
                                ' 60000 ms is one minute. Reported is set on the first log, so
                                ' each stuck handle is logged once.
                                If localWaitedMs.TotalMilliseconds > OrphanReportAfterMs Then
                                    localOrphaned.Reported = True
                                    LogError("Kafka: " & m_Name & ": a consumer connection has waited " & (OrphanReportAfterMs \ 1000).ToString & " seconds to close because its poll has not returned.")
                                End If
                            End If
                        Next
                    End If
                End If
            End SyncLock
            For Each localOrphaned In localClosable
                Try
                    localOrphaned.Consumer.Dispose()
                Catch ex As Exception
                End Try
                ' A handle that was logged as stuck gets a matching entry once it finally closes.
                If localOrphaned.Reported Then
                    LogError("Kafka: " & m_Name & ": the consumer connection that could not be closed has now been closed.")
                Else
                    If FENREVELLogs.m_LogTransactionsKafka Then FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " consumer closed on a later pass")
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ' Whether a consumer connection is waiting on a later publish pass to be closed - either by a
    ' disconnect that could not run yet, or by a consumer poll that ran slow at shutdown.
    Friend ReadOnly Property HasPendingClose As Boolean
        Get
            ' A pending disconnect answers True without taking the orphan lock.
            If m_PendingDisconnect Then Return True
            SyncLock m_OrphanedConsumers
                Return m_OrphanedConsumers.Count > 0
            End SyncLock
        End Get
    End Property

#End Region

#Region "Kafka Communication"


    ' This subroutine writes a message to a specific Kafka topic.
    Private Sub WriteValueToKafka(ByVal topic As String, ByVal strVal As String)

        ' Exit if the topic is not specified.
        If topic = "" Then Exit Sub

        ' A topic that cannot be created raises an exception, and nothing is produced for it.
        If m_AutomaticallyCreateTopics Then
            Dim localRtn As Boolean = CheckIfNewTopic(topic) ' Check if the topic is an active topic.
            If Not localRtn Then
                ' Throw an exception if the topic could not be created.
                Throw New InvalidOperationException("Topic " & topic & " could not be created.")
            End If
        End If

        ProduceToKafka(topic, strVal)
    End Sub

    ' Builds a deterministic message identifier. The same topic and message always produce the same
    ' identifier, which is what lets a retried send be recognised as a duplicate.
    Private Shared Function BuildMessageId(ByVal topic As String, ByVal message As String) As String
        Try
            ' Created on first use and reused by every later call.
            If m_MessageIdHash Is Nothing Then m_MessageIdHash = System.Security.Cryptography.SHA256.Create
            ' The line feed separates topic from message. Topic "ab" with message "c" and topic
            ' "a" with message "bc" therefore hash different inputs.
            Dim localBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(topic & ControlChars.Lf & message)
            Dim localHash() As Byte = m_MessageIdHash.ComputeHash(localBytes)
            ' SHA-256 gives 32 bytes, which becomes 64 hex characters.
            Dim localBuilder As New System.Text.StringBuilder(localHash.Length * 2)
            For Each localByte As Byte In localHash
                ' Lowercase, two digits per byte, e.g. byte 10 becomes "0a".
                localBuilder.Append(localByte.ToString("x2"))
            Next
            Return localBuilder.ToString
        Catch ex As Exception
            ' On failure the identifier is empty, so BuildMessageIdHeaders returns Nothing and the
            ' message goes without a header.
            Return ""
        End Try
    End Function

    ' Header that carries the message identifier alongside the value.
    Private Shared Function BuildMessageIdHeaders(ByVal messageId As String) As Confluent.Kafka.Headers
        ' An empty identifier yields no header collection at all.
        If messageId = "" Then Return Nothing
        Dim localHeaders As New Confluent.Kafka.Headers
        localHeaders.Add(MessageIdHeaderName, System.Text.Encoding.UTF8.GetBytes(messageId))
        Return localHeaders
    End Function

    ' This function writes a message to a Kafka topic and returns a send identifier.
    Private Function ProduceToKafka(ByVal topic As String, ByVal message As String) As Long
        Return ProduceToKafka(topic, message, SendOrigin.Live, Nothing)
    End Function

    ' Writes a message to a Kafka topic and returns the send identifier the delivery report answers to.
    ' The message identifier is built once (and may be supplied by the caller so that an artefact can
    ' carry the same identifier across a restart), and travels beside the value as a header; on the
    ' file-drained path its key is also kept with the send.
    Private Function ProduceToKafka(ByVal topic As String, ByVal message As String, ByVal origin As SendOrigin, ByVal messageId As String) As Long

        Dim localValueBytes() As Byte = EncodeAvroPayload(message)
        ' With no Avro rendering while Avro binary is forced, nothing is produced or recorded in
        ' flight, and 0 is returned.
        If localValueBytes Is Nothing AndAlso ForcedAvroBinary() Then Return 0

        Dim localMessageId As String = messageId
        ' An identifier that is Nothing or empty is replaced by the hash, so every send carries
        ' one unless hashing fails.
        If localMessageId Is Nothing OrElse localMessageId = "" Then localMessageId = BuildMessageId(topic, message)

        ' The identifier key is kept with the send only on the file-drained path, where a later
        ' pass uses it to test whether the record is already on the broker.
        Dim localKey As Guid = Guid.Empty
        ' Other origins keep Guid.Empty, which NoteRecordOnBroker ignores because it acts only on
        ' FileDrain.
        If origin = SendOrigin.FileDrain Then localKey = MessageIdKey(localMessageId)
        Dim localHeaders As Confluent.Kafka.Headers = BuildMessageIdHeaders(localMessageId)

        ' An Avro rendering, where the schema applies, goes out as encoded binary on the byte
        ' producer; otherwise the value goes as a UTF-8 string on the string producer.
        If localValueBytes IsNot Nothing Then
            If m_producerBytes Is Nothing Then
                Throw New InvalidOperationException("Kafka byte producer is not available.")
            End If
            ' Recorded before Produce so a delivery report arriving right after the call finds the
            ' entry.
            Dim localSendId As Long = NoteSendInFlight(topic, message, origin, localKey)
            ' Produce the message to the Kafka topic. If the local queue is full, wait for the
            ' library to drain it and try again until the queue has had time to clear.
            Dim localByteDeliveryHandler As Action(Of Confluent.Kafka.DeliveryReport(Of String, Byte())) = Sub(report As Confluent.Kafka.DeliveryReport(Of String, Byte()))
                                                                                                                  NoteDeliveryReport(localSendId, topic, message, report.Error, report.Status)
                                                                                                              End Sub
            ' The deadline is fixed once before the loop. Queue-full retries stop after 10 s in
            ' total, each retry sleeping QueueFullPollSliceMs.
            Dim localQueueFullByteDeadline As DateTime = DateTime.UtcNow.AddMilliseconds(QueueFullWaitMs)
            While True
                Try
                    m_producerBytes.Produce(topic, New Confluent.Kafka.Message(Of String, Byte()) With {.Value = localValueBytes, .Headers = localHeaders}, localByteDeliveryHandler)
                    Exit While
                Catch ex As Exception
                    ' Only a local queue-full error is retried. Any other error, or queue-full
                    ' past the deadline, falls through to release and rethrow.
                    If IsLocalQueueFull(ex) AndAlso DateTime.UtcNow < localQueueFullByteDeadline Then
                        Threading.Thread.Sleep(QueueFullPollSliceMs)
                        Continue While
                    End If
                    ' The message was not accepted by Kafka, so it will not be reported to the callback. Release the in flight entry immediately instead of waiting for a later recovery pass.
                    ClaimInFlight(localSendId)
                    Throw
                End Try
            End While
            Return localSendId
        End If

        If m_producer Is Nothing Then
            Throw New InvalidOperationException("Kafka producer is not available.")
        End If

        ' Record the send as in flight so the delivery report, or a later reconnect, can put a message at risk back onto the Store and Forward queue. The key rides only when this send came from the file, where it lets a startup pass test broker presence.
        Dim localStringSendId As Long = NoteSendInFlight(topic, message, origin, localKey)

        ' Produce the message to the Kafka topic. If the local queue is full, wait for the library
        ' to drain it and try again until the queue has had time to clear.
        Dim localDeliveryHandler As Action(Of Confluent.Kafka.DeliveryReport(Of String, String)) = Sub(report As Confluent.Kafka.DeliveryReport(Of String, String))
                                                                                                        NoteDeliveryReport(localStringSendId, topic, message, report.Error, report.Status)
                                                                                                    End Sub
        ' Same 10 s queue-full retry window as the byte path.
        Dim localQueueFullDeadline As DateTime = DateTime.UtcNow.AddMilliseconds(QueueFullWaitMs)
        While True
            Try
                m_producer.Produce(topic, New Confluent.Kafka.Message(Of String, String) With {.Value = message, .Headers = localHeaders}, localDeliveryHandler)
                Exit While
            Catch ex As Exception
                If IsLocalQueueFull(ex) AndAlso DateTime.UtcNow < localQueueFullDeadline Then
                    Threading.Thread.Sleep(QueueFullPollSliceMs)
                    Continue While
                End If
                ' The message was not accepted by Kafka, so it will not be reported to the callback. Release the in flight entry immediately instead of waiting for a later recovery pass.
                ClaimInFlight(localStringSendId)
                Throw
            End Try
        End While
        Return localStringSendId
    End Function

    ' Whether the up front delivery check finds the local sending queue full, as distinct from a fault
    ' against the cluster.
    Private Shared Function IsLocalQueueFull(ByVal localException As Exception) As Boolean
        Dim localKafkaException As Confluent.Kafka.KafkaException = TryCast(localException, Confluent.Kafka.KafkaException)
        ' A non-Kafka exception, or one without an error, is never treated as queue-full.
        If localKafkaException Is Nothing OrElse localKafkaException.Error Is Nothing Then Return False
        Return localKafkaException.Error.Code = Confluent.Kafka.ErrorCode.Local_QueueFull
    End Function

    ' Whether this connection runs with idempotent publishing. Idempotence is used unless the broker
    ' has rejected it or no acknowledgement is required, a combination that the client would reject.
    Private Function UseIdempotence() As Boolean
        If m_IdempotenceRejected Then Return False
        If m_Acks = Confluent.Kafka.Acks.None Then Return False
        Return True
    End Function

    ' A fingerprint of the producer settings, so a change to them between two reconnects can be
    ' noticed. It walks the client config directly and keeps its values in a stable order, instead
    ' of depending on whether the config class overrides its printed form.
    Private Shared Function BuildProducerConfigSignature(ByVal localConfig As Confluent.Kafka.ProducerConfig) As String
        Dim localEntries As New List(Of String)
        For Each localPair As KeyValuePair(Of String, String) In localConfig
            localEntries.Add(localPair.Key & "=" & localPair.Value)
        Next
        ' Sorting makes the signature independent of enumeration order. Keys b=1 and a=2 always
        ' yield "a=2" then "b=1".
        localEntries.Sort()
        Return String.Join(ControlChars.Lf, localEntries)
    End Function

    ' Watches the error callback for a fatal producer error and notes it. When the fatal fault is an
    ' idempotence rejection, the connection is taken down so a later reconnect does without idempotence.
    Private Sub NoteProducerFatal(ByVal localError As Confluent.Kafka.Error)
        Try
            ' Non-fatal errors are ignored here.
            If localError Is Nothing OrElse localError.IsFatal = False Then Exit Sub
            m_ProducerFatal = True
            ' A rejection of idempotent publishing is read off the error code. With idempotence
            ' already switched off there is nothing more to do.
            If UseIdempotence() = False Then Exit Sub
            Select Case localError.Code
                Case Confluent.Kafka.ErrorCode.Local_UnsupportedFeature, _
                     Confluent.Kafka.ErrorCode.ClusterAuthorizationFailed, _
                     Confluent.Kafka.ErrorCode.UnsupportedVersion
                    m_IdempotenceRejected = True
                    ' Close the connection so the next reconnect builds the producer without
                    ' idempotence.
                    m_DriverInterfaceParameterHasChanged = True
                    CaptureKafkaClientDiagnostic("Idempotent publishing is not available on this cluster (" & localError.Reason & "). Reconnecting without it; a retried send can duplicate a record.", True)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ' Records that a send was accepted by the producer so a delivery report for it can be matched, and
    ' returns the send identifier carried onto the producer. The origin and the file-drained message
    ' key are kept with the send.
    Private Function NoteSendInFlight(ByVal topic As String, ByVal message As String, ByVal origin As SendOrigin, ByVal idKey As Guid) As Long
        ' Positional layout is 0 topic, 1 message, 2 origin, 3 key. Readers index by position and
        ' check the length first.
        Dim localEntry() As Object = {topic, message, origin, idKey}
        SyncLock m_InFlightSends
            ' The increment and the insert share one lock, so ids are unique and increasing.
            ' RequeueInFlightSends relies on this ordering.
            m_InFlightNextId += 1
            m_InFlightSends.Add(m_InFlightNextId, localEntry)
            Return m_InFlightNextId
        End SyncLock
    End Function

    ' Removes a pending send so it cannot be requeued a second time. Returns False when the send has
    ' already been claimed, which stops a brief race between a delivery report and a reconnect. A
    ' caller that does not need the entry itself can use this directly.
    Private Function ClaimInFlight(ByVal sendId As Long) As Boolean
        Return ClaimInFlightEntry(sendId) IsNot Nothing
    End Function

    ' Removes a pending send and returns its entry, or Nothing when the send is not pending. A
    ' delivery report uses the entry to know whether the send came from a file and carries a key.
    Private Function ClaimInFlightEntry(ByVal sendId As Long) As Object()
        SyncLock m_InFlightSends
            Dim localEntry() As Object = Nothing
            ' Lookup and removal happen under one lock, so of two concurrent claimants exactly one
            ' receives the entry.
            If m_InFlightSends.TryGetValue(sendId, localEntry) Then
                m_InFlightSends.Remove(sendId)
                Return localEntry
            End If
            Return Nothing
        End SyncLock
    End Function

    ' Recovers sends that were accepted by the client but will never be reported on this connection.
    ' A send that did not come from the file goes back onto the Store and Forward queue, marked in
    ' doubt; a file-drained send still has its row in the file. The kept entries return in send order.
    ' Called when the connection is closed.
    Private Sub RequeueInFlightSends()
        Dim localRescued As New List(Of Object())
        Dim localRescuedCount As Integer = 0
        SyncLock m_InFlightSends
            ' Exit Sub inside SyncLock still releases the lock.
            If m_InFlightSends.Count <= 0 Then Exit Sub
            Dim localIds As New List(Of Long)(m_InFlightSends.Keys)
            ' Ids only grow under the lock, so sorting them restores send order.
            localIds.Sort()
            For Each localId As Long In localIds
                localRescued.Add(m_InFlightSends(localId))
            Next
            ' Once cleared, any later delivery report for these ids finds no entry and stops at
            ' the pending check, so a send is never requeued twice.
            m_InFlightSends.Clear()
        End SyncLock

        ' The rescued sends go back only when Store and Forward is enabled; otherwise they are dropped.
        If m_EnableStoreAndForward Then
            SyncLock m_StoreAndForwardQueue
                For Each localSend In localRescued
                    ' A send that did not come from the file carries its value nowhere else, and an outage is not proof
                    ' it stayed off the broker, so it goes back marked in doubt.
                    If localSend.GetLength(0) <= 2 OrElse CType(localSend(2), SendOrigin) <> SendOrigin.FileDrain Then
                        m_StoreAndForwardQueue.Enqueue(BuildStoreEntry(CType(localSend(0), String), CType(localSend(1), String), True))
                        localRescuedCount += 1
                    End If
                Next
            End SyncLock
            If localRescuedCount > 0 Then
                m_StoreAndForwardHasInDoubt = True
                CaptureKafkaClientDiagnostic("Reconnect returned " & localRescuedCount.ToString & " unreported send(s) to the Store and Forward queue.", True)
            End If
        End If
    End Sub

    ' Records that a delivery left the value on the broker. Only a record that came from the file
    ' carries a key, which is remembered so a later startup pass can tell the record is already handled.
    Private Sub NoteRecordOnBroker(ByVal origin As SendOrigin, ByVal idKey As Guid)
        If origin <> SendOrigin.FileDrain Then Exit Sub
        RecordDeliveredId(idKey)
    End Sub

    ' Handles the delivery report for a produced message. On a failure the transport class decides
    ' what happens next: a retryable send goes back to the Store and Forward queue, and a poison send
    ' is parked in the rejected file because no retry can land it. When the broker had already
    ' written the record the send is counted as delivered and is not requeued.
    Private Sub NoteDeliveryReport(ByVal sendId As Long, ByVal topic As String, ByVal message As String, ByVal localError As Confluent.Kafka.Error, ByVal localPersistence As Confluent.Kafka.PersistenceStatus)
        Try
            ' Claiming first means only one of this report and RequeueInFlightSends acts on the
            ' send. Whichever claims second gets Nothing.
            Dim localEntry() As Object = ClaimInFlightEntry(sendId)
            ' A send that is no longer pending (released across a reconnect) is not requeued again.
            Dim localWasInFlight As Boolean = (localEntry IsNot Nothing)
            Dim localOrigin As SendOrigin = SendOrigin.Live
            Dim localIdKey As Guid = Guid.Empty
            ' The origin and key are read only from a four-element entry. Otherwise the defaults
            ' of Live and an empty key apply, so nothing is recorded as on the broker.
            If localWasInFlight AndAlso localEntry.GetLength(0) > 3 Then
                localOrigin = CType(localEntry(2), SendOrigin)
                localIdKey = CType(localEntry(3), Guid)
            End If

            ' A missing error or one with IsError False counts as a success.
            If localError Is Nothing OrElse localError.IsError = False Then
                ' The broker has acknowledged the message.
                NoteSendSucceeded()
                NoteRecordOnBroker(localOrigin, localIdKey)
                LogDeliveredValue(topic, message)
                Exit Sub
            End If

            ' When the broker had written the record before the failure, a requeue would write it
            ' twice; count it as delivered.
            If localPersistence = Confluent.Kafka.PersistenceStatus.Persisted Then
                CaptureKafkaClientDiagnostic("Delivery reported an error for topic " & topic & " after the broker had written the record (" & localError.Reason & "), so it was not queued for Store and Forward.", True)
                NoteRecordOnBroker(localOrigin, localIdKey)
                LogDeliveredValue(topic, message)
                Exit Sub
            End If

            ' A duplicate sequence means the broker had already written the record, so it is not
            ' requeued.
            If localError.Code = Confluent.Kafka.ErrorCode.DuplicateSequenceNumber Then
                ReportSendFailureOnce(localError, "Topic " & topic & " reported a duplicate sequence, so the record was already written and was not queued for Store and Forward.")
                NoteRecordOnBroker(localOrigin, localIdKey)
                LogDeliveredValue(topic, message)
                Exit Sub
            End If

            ' The transport class decides what happens next.
            Dim localFailure As SendFailureClass = NoteSendFailure(localError, "Delivery failed for topic " & topic & ": " & localError.Reason)
            ReportSendFailureOnce(localError, "Delivery failed for topic " & topic & " (" & localFailure.ToString & "): " & localError.Reason)
            ' A send that is no longer pending has already been handled.
            If localWasInFlight = False Then Exit Sub
            If localFailure = SendFailureClass.Poison Then
                ' No retry of this record can land it, so it is parked in the rejected file instead of
                ' going back.
                ParkPoisonRecord(topic, message, localError.Reason)
                LogUndeliveredValue(topic, message, localError.Reason, "Parked in the rejected file, it will not be retried.")
                ' The marker keeps a file-drained record from being re-read and parked again on a later run.
                NoteRecordOnBroker(localOrigin, localIdKey)
            ElseIf localOrigin <> SendOrigin.FileDrain Then
                ' Any status other than NotPersisted, such as PossiblyPersisted, marks the
                ' requeued entry in doubt.
                RequeueFailedSend(topic, message, localPersistence <> Confluent.Kafka.PersistenceStatus.NotPersisted)
                ' Log the outcome for a live send; a file-drained record stays in the file.
                If localOrigin = SendOrigin.Live Then
                    If m_EnableStoreAndForward Then
                        LogUndeliveredValue(topic, message, localError.Reason, "Buffered for Store and Forward.")
                    Else
                        LogUndeliveredValue(topic, message, localError.Reason, "Discarded, Store and Forward is off.")
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' Logs a value that was delivered to the topic.
    Private Sub LogDeliveredValue(ByVal topic As String, ByVal message As String)
        If m_LogTransactionsKafka Then
            AppendDeliveryLog("Driver Interface: " & m_Name & " Write to Kafka Topic: " & topic & " Value: " & message)
        End If
    End Sub

    ' Logs an undelivered value, together with where it goes from here: returned to the Store and
    ' Forward queue for another attempt, dropped because Store and Forward is off, or left in the
    ' rejected file for inspection.
    Private Sub LogUndeliveredValue(ByVal topic As String, ByVal message As String, ByVal reason As String, ByVal disposition As String)
        If m_LogTransactionsKafka Then
            AppendDeliveryLog("Driver Interface: " & m_Name & " NOT delivered to Kafka Topic: " & topic & " (" & reason & "). " & disposition & " Value: " & message)
        End If
    End Sub

    ' Logs a value the startup read-back found already on the topic, so the file drain did not send it
    ' again.
    Private Sub LogAlreadyOnTopicValue(ByVal topic As String, ByVal message As String)
        If m_LogTransactionsKafka Then
            AppendDeliveryLog("Driver Interface: " & m_Name & " Found already on Kafka Topic: " & topic & " during recovery, not sent again. Value: " & message)
        End If
    End Sub

    ' Appends a line to the pending delivery log. The lock keeps concurrent appends from several sending
    ' threads from interleaving.
    Private Sub AppendDeliveryLog(ByVal localLine As String)
        SyncLock m_DeliveryLoggingLock
            m_DeliveryLogging.AppendLine(localLine)
        End SyncLock
    End Sub

    ' Writes any pending delivery log lines to the transaction log. The filled builder is swapped out
    ' under the lock and written with the lock free, so a slow write does not stall delivery
    ' acknowledgements.
    Private Sub FlushDeliveryLog()
        Dim localDrained As System.Text.StringBuilder
        SyncLock m_DeliveryLoggingLock
            ' Exit Sub inside SyncLock still releases the lock.
            If m_DeliveryLogging.Length <= 0 Then Exit Sub
            ' The filled builder is handed off and a new one installed, so appends continue during
            ' the write.
            localDrained = m_DeliveryLogging
            m_DeliveryLogging = New System.Text.StringBuilder
        End SyncLock
        ' The flag is read again at flush, so lines pending when logging is switched off are
        ' discarded.
        If m_LogTransactionsKafka Then FENREVELLogs.LogTransaction(localDrained.ToString)
    End Sub


    ' Puts a message that was not written because of an outage back onto the Store and Forward queue,
    ' so the value catches up once the connection is restored. The message is buffered only when the
    ' Store and Forward feature is enabled; with it off the message is simply dropped, which is the
    ' required behaviour. A message whose write may already have landed is marked in doubt.
    Private Sub RequeueFailedSend(ByVal topic As String, ByVal message As String, ByVal inDoubt As Boolean)
        ' An entry with an empty topic is dropped even with Store and Forward on.
        If m_EnableStoreAndForward = False OrElse topic = "" Then Exit Sub
        SyncLock m_StoreAndForwardQueue
            m_StoreAndForwardQueue.Enqueue(BuildStoreEntry(topic, message, inDoubt))
        End SyncLock
        ' The in-doubt flag is only ever raised here, never cleared.
        If inDoubt Then m_StoreAndForwardHasInDoubt = True
    End Sub

    ' Builds the entry held on the Store and Forward queue: the topic, the value, and a flag for
    ' whether its write may already have landed.
    Private Shared Function BuildStoreEntry(ByVal topic As String, ByVal message As String, ByVal inDoubt As Boolean) As Object()
        ' Index 2 holds the in-doubt flag, which EntryIsInDoubt reads.
        Return New Object() {topic, message, inDoubt}
    End Function

    ' Whether a Store and Forward entry may have already landed before an outage, so a drain should
    ' check the topic for it before sending it again. A plain entry is not in doubt.
    Private Shared Function EntryIsInDoubt(ByVal entry() As Object) As Boolean
        Try
            If entry Is Nothing Then Return False
            ' An entry with fewer than three elements counts as plain.
            If entry.GetLength(0) < 3 Then Return False
            Return CType(entry(2), Boolean)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Reads a topic and reports whether the connection can read from it. It opens a short lived
    ' consumer and asks the cluster for the watermarks of the first partition of the topic.
    ' The verdict is recorded in the cache and also returned, with the cause of a failure reported.
    Private Function ProbeTopicRead(ByVal topic As String) As Boolean
        Dim localReadable As Boolean = False
        ' This text stands when BuildVerifyConsumer returns Nothing and no exception occurs.
        Dim localFailure As String = "no consumer settings are available"
        Dim localConsumer As Confluent.Kafka.IConsumer(Of String, Byte()) = Nothing
        Try
            localConsumer = BuildVerifyConsumer()
            If localConsumer IsNot Nothing Then
                ' Only partition 0 is queried, with a 5 s timeout. The offsets are discarded, and
                ' success alone marks the topic readable.
                localConsumer.QueryWatermarkOffsets(New Confluent.Kafka.TopicPartition(topic, New Confluent.Kafka.Partition(0)), TimeSpan.FromMilliseconds(VerifyProbeTimeoutMs))
                localReadable = True
            End If
        Catch ex As Exception
            localFailure = ex.Message
        Finally
            ' Closed in Finally so a failed query does not leave a consumer open.
            CloseVerifyConsumer(localConsumer)
        End Try

        SyncLock m_TopicReadable
            ' Both verdicts are cached. BeginRecovery removes only the False ones.
            m_TopicReadable(topic) = localReadable
        End SyncLock

        If localReadable Then
            CaptureKafkaClientDiagnostic("Topic " & topic & " can be read back, so a send left in doubt by an outage can be checked before Store and Forward publishes it again.", False)
        Else
            CaptureKafkaClientDiagnostic("Topic " & topic & " cannot be read back (" & localFailure & "). A send left in doubt by an outage will be published again without that check, which can duplicate one record.", False)
        End If
        Return localReadable
    End Function

    ' Tells whether the connection can read a topic back. The answer is cached per topic so the
    ' cluster is asked only once until the cache is cleared.
    Private Function TopicReadIsAvailable(ByVal topic As String) As Boolean
        SyncLock m_TopicReadable
            If m_TopicReadable.ContainsKey(topic) Then Return m_TopicReadable(topic)
        End SyncLock
        ' The probe runs outside the lock, so two callers can probe the same topic and the later
        ' write stands.
        Return ProbeTopicRead(topic)
    End Function

    ' Starts a fresh recovery. The broker answer is cleared, and only a topic whose read back ability
    ' has not been confirmed is removed from the cache so it is checked again; a positive verdict
    ' already reached holds.
    Private Sub BeginRecovery()
        If m_EnableStoreAndForward = False Then Exit Sub
        m_BrokerAnsweredUtc = Date.MinValue
        m_BrokerAnswered = False
        ' A fresh recovery starts its time count over, so neither the spent time nor an earlier hold
        ' start survives into it.
        m_InDoubtScanSpentMs = 0
        m_InDoubtHoldSinceUtc = Date.MinValue
        SyncLock m_TopicReadable
            Dim localUnconfirmed As New List(Of String)
            For Each localEntry In m_TopicReadable
                ' Removal is done from a separate list because the dictionary cannot change while
                ' it is being enumerated.
                If localEntry.Value = False Then localUnconfirmed.Add(localEntry.Key)
            Next
            For Each localTopic In localUnconfirmed
                m_TopicReadable.Remove(localTopic)
            Next
        End SyncLock
    End Sub

    ' Opens a short lived consumer used for the read back check, separate from the live poll
    ' consumer so the two never conflict. It returns no consumer when the connection has no consumer
    ' settings, which the caller treats as the topic being unavailable.
    Private Function BuildVerifyConsumer() As Confluent.Kafka.IConsumer(Of String, Byte())
        Dim localConfig As Confluent.Kafka.ConsumerConfig = m_VerifyConsumerConfig
        If localConfig Is Nothing Then Return Nothing
        ' Empty log and error handlers drop the probe client's messages. A failed probe shows only
        ' through the exception.
        Return New Confluent.Kafka.ConsumerBuilder(Of String, Byte())(localConfig).SetLogHandler(Sub(localClient As Confluent.Kafka.IConsumer(Of String, Byte()), localLogMessage As Confluent.Kafka.LogMessage)
                                                                                                 End Sub).SetErrorHandler(Sub(localClient As Confluent.Kafka.IConsumer(Of String, Byte()), localClientError As Confluent.Kafka.Error)
                                                                                                                          End Sub).Build
    End Function

    ' Closes the verification consumer. It unassigns and disposes the consumer and swallows any error.
    Private Shared Sub CloseVerifyConsumer(ByVal localConsumer As Confluent.Kafka.IConsumer(Of String, Byte()))
        Try
            If localConsumer Is Nothing Then Exit Sub
            Try
                ' A failed Unassign does not skip Dispose.
                localConsumer.Unassign()
            Catch ex As Exception
            End Try
            localConsumer.Dispose()
        Catch ex As Exception
        End Try
    End Sub


#End Region

End Class
