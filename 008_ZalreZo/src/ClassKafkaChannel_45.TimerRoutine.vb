' Runs one periodic pass of a Kafka channel's work. It decides whether to reconnect and with which
' settings (primary or failover), rebuilds tag references after a reconnect, and drains Store and
' Forward data (buffer files on disk first, then the in-memory queue) before it publishes new
' writes. It then hands received values to the tag update objects. Most state is shared through
' fields: restart and change flags, queues guarded by SyncLock on themselves, and the
' BufferredFileNames list. The order of steps matters, because older buffered values must go out
' before newer ones. After the main work, the delivery log is flushed and the status mirrors are
' refreshed.
Imports System.IO
Imports System.Text
Imports System.Threading

Partial Public Class ClassKafkaChannel_45

#Region "Timer Routine"
    ''' <summary>
    ''' State is not read. A shutdown check and an Interlocked guard on m_InTimerRoutine mean that
    ''' at most one pass runs at a time, and an overlapping call returns at once instead of waiting.
    ''' </summary>
    Private Sub TimerRoutine(State As Object)

        ' Return if shutting down
        If m_ShuttingDown = True Then Exit Sub

        ' Check if the routine is already running
        If Interlocked.CompareExchange(m_InTimerRoutine, 1, 0) <> 0 Then Exit Sub

        ' The outer Try/Finally resets the reentrancy guard to 0 on every exit path, including
        ' errors raised outside the inner Catch. Without it, one failure would leave the guard at
        ' 1 and block every later pass.
        Try
            ' The m_LastStep values are checkpoints that mark where the pass has reached. They are
            ' not in numeric order (1, 2, 3, 35, 4, ...), so each value names a place in the code,
            ' not a sequence.
            m_LastStep = 1
            ' TimeStampNow follows the module's UTC setting and is used only for simulated values.
            ' DateTimeNowUtc is always UTC and drives every retry interval comparison below, so
            ' switching the timestamp mode does not change reconnect timing.
            Dim TimeStampNow As Date = If(ModuleCommon.TimeStampIsUTC = True, Date.UtcNow, Date.Now)
            Dim DateTimeNowUtc As DateTime = Date.UtcNow
            ' Transaction log text is gathered here across the whole pass and written in one call
            ' near the end, and only when Kafka transaction logging is on.
            Dim LogMessages As New StringBuilder
            Try

                ' The producer error flag clears only after a full minute with no new producer
                ' error. For example, with the last error at t, the first pass after t+60 s clears
                ' it. The flag makes the recovery entry log once.
                If m_SystemErrorKafkaComm05 = True AndAlso m_LastProducerErrorTime.AddMinutes(1) < DateTime.UtcNow Then
                    m_SystemErrorKafkaComm05 = False
                    FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Producer", 1, "No error received for 1 minute.", False, False, "")
                End If

                m_LastStep = 2

                ' The failover block runs only when a restart was requested. It only chooses
                ' settings and raises m_DriverInterfaceParameterHasChanged. The actual disconnect
                ' and reconnect happen in the block that tests that flag.
                If m_NeedsRestart = True Then
                    m_LastStep = 3
                    ' Skip the failover checks if the driver has been shutdown already
                    If m_HasBeenShutdown = False Then

                        ' With forced failover, a reconnect on failover settings is armed if the
                        ' channel is not yet in failover mode, or the last failover attempt is
                        ' older than m_CheckToReturnToOnlineRate seconds, or the stored time lies
                        ' in the future after a clock step back. With a rate of 30 and an attempt
                        ' at t, a restart request at t+10 is ignored and one at t+31 reconnects.
                        If m_ForceFailover = True AndAlso m_EnableFailover = True Then
                            ' Forced failover is enabled, do not attempt to return to the primary by checking comms. The force must be removed
                            ' from the tag
                            If m_LastFailoverMode <> FailOverState.Failover OrElse
                                DateTimeNowUtc < m_LastFailoverReconnectTime OrElse
                                DateTimeNowUtc > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                ' A restart request while already in forced failover means the
                                ' failover connection itself failed, so that failure is logged
                                ' before the retry.
                                If m_LastFailoverMode = FailOverState.Failover Then
                                    ForcedFailoverLog.LogForcedFailoverFailure("Kafka", m_Name, "not connected to the failover endpoint")
                                End If
                                m_UseFailoverSettings = True
                                m_DriverInterfaceParameterHasChanged = True
                                m_LastFailoverReconnectTime = DateTimeNowUtc
                                m_LastFailoverMode = FailOverState.Failover
                            End If
                        Else
                            ' Without forced failover, the mode moves between FirstConnect,
                            ' Primary and Failover. Every branch except FirstConnect is limited to
                            ' one attempt per m_CheckToReturnToOnlineRate seconds, measured from
                            ' the last attempt of the mode it would switch to.
                            Select Case m_LastFailoverMode
                                ' The first restart request connects on primary settings at once,
                                ' with no interval wait.
                                Case FailOverState.FirstConnect
                                    m_DriverInterfaceParameterHasChanged = True
                                    m_UseFailoverSettings = False
                                    m_LastReconnectTime = DateTimeNowUtc
                                    m_LastFailoverMode = FailOverState.Primary

                                ' A failure on primary switches to failover when FailoverAllowed
                                ' is true, and otherwise retries primary. Both paths respect the
                                ' retry interval.
                                Case FailOverState.Primary
                                    'Check if failover is enabled, if so, switch to failover setting
                                    If FailoverAllowed = True Then
                                        ' The interval is measured from
                                        ' m_LastFailoverReconnectTime, so a failing primary can
                                        ' switch to failover at most once per interval. A stored
                                        ' time in the future also allows the switch.
                                        If DateTimeNowUtc < m_LastFailoverReconnectTime _
                                        Or DateTimeNowUtc > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                            m_UseFailoverSettings = True
                                            m_DriverInterfaceParameterHasChanged = True
                                            m_LastFailoverReconnectTime = DateTimeNowUtc
                                            m_LastFailoverMode = FailOverState.Failover
                                        End If
                                    Else
                                        If DateTimeNowUtc < m_LastReconnectTime _
                                        Or DateTimeNowUtc > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                            m_UseFailoverSettings = False
                                            m_DriverInterfaceParameterHasChanged = True
                                            m_LastReconnectTime = DateTimeNowUtc
                                            m_LastFailoverMode = FailOverState.Primary
                                        End If
                                    End If

                                ' A failure on failover tries primary again, limited by the last
                                ' primary attempt time. A link that keeps failing therefore
                                ' alternates between the two endpoints, each tried at most once
                                ' per interval.
                                Case FailOverState.Failover
                                    If DateTimeNowUtc < m_LastReconnectTime _
                                    Or DateTimeNowUtc > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        m_UseFailoverSettings = False
                                        m_DriverInterfaceParameterHasChanged = True
                                        m_LastReconnectTime = DateTimeNowUtc
                                        m_LastFailoverMode = FailOverState.Primary
                                    End If
                            End Select
                        End If

                    End If
                End If

                m_LastStep = 35

                ' The Schema Registry is configured but was unreachable at connection establishment. Re-check reachability
                ' on the retry cadence and reconnect as soon as the registry is reachable again.
                If m_SchemaRetryPending AndAlso
                   m_NeedsRestart = False AndAlso m_DriverInterfaceParameterHasChanged = False AndAlso m_HasBeenShutdown = False Then
                    ' The registry check runs only when nothing else requested a reconnect in this
                    ' pass. It probes at most once per interval, or after the clock moved back. It
                    ' raises a reconnect only when the registry answers, so an unreachable
                    ' registry leaves the current connection alone.
                    If DateTimeNowUtc < m_LastSchemaRetryTime _
                    Or DateTimeNowUtc > m_LastSchemaRetryTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                        m_LastSchemaRetryTime = DateTimeNowUtc
                        If SchemaRegistryIsReachable() = True Then
                            m_DriverInterfaceParameterHasChanged = True
                        End If
                    End If
                End If

                m_LastStep = 4

                ' The reconnect block consumes both request flags. They are cleared before
                ' Disconnect and Connect run, so any restart request raised during those calls is
                ' kept for the next pass instead of being lost.
                If m_DriverInterfaceParameterHasChanged = True Then

                    m_LastStep = 5

                    ' A parameter change that arrives before any restart also leaves FirstConnect
                    ' here, so the first connection uses primary settings.
                    If m_LastFailoverMode = FailOverState.FirstConnect Then
                        m_UseFailoverSettings = False
                        m_LastReconnectTime = DateTimeNowUtc
                        m_LastFailoverMode = FailOverState.Primary
                    End If

                    ' Forced, enabled failover overrides the state-machine result. Even after the
                    ' step above chose primary, the connection is made on failover settings and
                    ' the failover attempt time is recorded.
                    If m_ForceFailover = True AndAlso m_EnableFailover = True AndAlso m_UseFailoverSettings = False Then
                        m_UseFailoverSettings = True
                        m_LastFailoverReconnectTime = Date.UtcNow
                        m_LastFailoverMode = FailOverState.Failover
                    End If

                    If FENREVELLogs.m_LogTransactionsKafka = True Then
                        LogMessages.AppendLine($"Driver Interface: {m_Name} Parameters have changed")
                    End If

                    ' When failover is not allowed, primary settings are used regardless of the
                    ' steps above, including forced failover. m_LastFailoverMode is not reset here
                    ' and may still read Failover.
                    If FailoverAllowed = False Then
                        m_UseFailoverSettings = False
                    End If

                    m_LastStep = 6

                    m_NeedsRestart = False
                    m_DriverInterfaceParameterHasChanged = False

                    m_LastStep = 7

                    ' Close the current connection
                    Disconnect(False)

                    m_LastStep = 8

                    ' Establish a new connection
                    Connect()

                    m_LastStep = 9
                    ' A new connection requires the tag references to be rebuilt, so the tag
                    ' change flag is raised and handled in the next block of this same pass.
                    m_TagsHaveChanged = True
                End If

                If m_TagsHaveChanged = True Then
                    m_LastStep = 10

                    ' The flag is cleared before the rebuild, so a tag change reported during the
                    ' rebuild triggers another rebuild on the next pass.
                    m_TagsHaveChanged = False

                    ' Rebuild the references to the tags
                    SetupTagDelegatesInGroupAsync()
                End If

                m_LastStep = 11

                ' An array with upper bound -1 is empty, so GetLength(0) is 0 further down when no
                ' writes were queued.
                Dim WriteValuesArray(-1) As Object

                ' Get a snapshot of all queued write values.
                SyncLock m_WriteValuesQueue
                    ' The queue is copied and cleared under one lock to take a snapshot. Writes
                    ' enqueued afterwards wait for the next pass. Each element is itself an array
                    ' of write entries.
                    If m_WriteValuesQueue.Count > 0 Then
                        ReDim WriteValuesArray(m_WriteValuesQueue.Count - 1)
                        m_WriteValuesQueue.CopyTo(WriteValuesArray, 0)
                        m_WriteValuesQueue.Clear()
                    End If
                End SyncLock

                m_LastStep = 12

                ' Drain recovered Store and Forward output before new values.
                ' First try to drain any of the buffer files saved since the last interval
                If m_EnableStoreAndForward Then

                    ' The list of buffer file names is read when buffer files are written, thereafter names are removed from the list
                    ' once they are drained, so the directory is not checked each time.
                    If m_checkForBufferFiles = True Then
                        ' The file list is reloaded from disk only when it is empty or when a
                        ' Store and Forward reset is pending. If the disk has no files either,
                        ' file checking stops until a spill writes a new buffer file.
                        If BufferredFileNames.Count < 1 Or m_ResetStoreAndForward Then
                            GetAllBufferedFileNames(m_Name)
                            If BufferredFileNames.Count < 1 Then
                                m_checkForBufferFiles = False
                            End If
                        End If

                        If BufferredFileNames.Count > 0 Then

                            ' These are buffered values from when we were disconnected.
                            ' They are older values which we want to deliver first.

                            If m_ClientConnected = False Then

                                ' A channel that has never connected connects now. One that was
                                ' connected before sets m_NeedsRestart instead, so the failover
                                ' logic on the next pass chooses the endpoint. The drain below
                                ' runs only if the client is connected.
                                If m_ConnectedCalledAtLeastOnce = False Then
                                    ' This is a brand new connection
                                    Connect()
                                Else
                                    ' Connection drop and reconnect
                                    m_NeedsRestart = True
                                End If

                            End If

                            If m_ClientConnected = True Then

                                ' Start of the drain for time checking
                                Dim StartDrainTime As DateTime = Date.UtcNow

                                ' Files are drained from the head of the list, one at a time. Each
                                ' iteration either deletes the file and drops it from the list, or
                                ' keeps it and ends the loop. Drain time is capped at 60 seconds,
                                ' checked in both directions to tolerate clock jumps.
                                Do While BufferredFileNames.Count > 0 ' Read files until all have been delivered.
                                    ' Each file gets its own bookkeeping. RemainingSends records
                                    ' the outcome of each record in file order, and DeliveredCount
                                    ' later becomes the number of leading records that need no
                                    ' further sending.
                                    Dim FileName As String = CStr(BufferredFileNames(0))
                                    Dim Remove As Boolean = False
                                    Dim DeliveredCount As Integer = 0
                                    Dim RemainingSends As New List(Of Object)
                                    Dim ToDeliverCount As Integer = 0
                                    Dim SkippedInDoubt As Boolean = False
                                    Dim BinaryRecords() As Object = Nothing

                                    ' Unexpected errors are swallowed by this outer Catch. What
                                    ' happens to the file is then decided by whether BinaryRecords
                                    ' was set.
                                    Try
                                        If File.Exists(FileName) Then
                                            Try

                                                ' Convert the byte array to object values.
                                                BinaryRecords = ClassByteConvert.FromByte(File.ReadAllBytes(FileName))

                                                ' Read the entries of this buffer that are still in doubt.
                                                Dim ReadInDoubt As Boolean = False
                                                ' The returned set holds the ids of records the
                                                ' broker already has. ReadInDoubt true means some
                                                ' doubt could not be settled. In that case no record
                                                ' of this file is sent, DeliveredCount stays 0, the
                                                ' file is kept unchanged and no stall is counted.
                                                Dim ReadInDoubtKeys As HashSet(Of String) =
                                                    ResolveInDoubtEntries(BinaryRecords, ReadInDoubt, True)
                                                SkippedInDoubt = ReadInDoubt

                                                ' Send each recovered value to its topic and record the message ids that were queued.
                                                SyncLock m_SystemErrorClientConnectedList
                                                    ' The loop adds one RemainingSends entry per record
                                                    ' it reaches. The entry is Nothing when the record
                                                    ' needs no confirmation (already on the topic,
                                                    ' already delivered, or not queued by the producer),
                                                    ' or the record's Guid when a send was queued. The
                                                    ' topic is the record's index 0 and the value its
                                                    ' index 1.
                                                    For Each ByteRecord As Object() In BinaryRecords
                                                        If ReadInDoubt = True Then Exit For
                                                        Dim Delivered As Boolean = False
                                                        Dim Topic As String = CStr(CType(ByteRecord, Object())(0))
                                                        Dim Val As String = CStr(CType(ByteRecord, Object())(1))
                                                        Dim PubId As String = BuildMessageId(Topic, Val)

                                                        ' Skip this entry if the broker already received it
                                                        If ReadInDoubtKeys.Count > 0 AndAlso ReadInDoubtKeys.Contains(PubId) Then
                                                            LogAlreadyOnTopicValue(Topic, Val)
                                                            RemainingSends.Add(Nothing)
                                                            Continue For
                                                        End If

                                                        ' Skip this entry if it was already delivered
                                                        Dim PubMessageId As Guid = MessageIdKey(PubId)
                                                        If WasDelivered(PubMessageId) = True Then
                                                            RemainingSends.Add(Nothing)
                                                            Continue For
                                                        End If

                                                        Try

                                                            If m_ClientConnected = True Then
                                                                ' If auto create missing topics, then check if the topic exists and create it if not.
                                                                If m_AutomaticallyCreateTopics = True AndAlso CheckIfNewTopic(Topic) = False Then
                                                                    ' If an automatically created topic cannot be
                                                                    ' confirmed, the loop ends here. This record and
                                                                    ' every later one stay in the file for a later pass.
                                                                    Exit For
                                                                End If
                                                                ' A zero result means the producer did not queue the send, so the value is not recorded.
                                                                If ProduceToKafka(Topic, Val, SendOrigin.FileDrain, PubId) = 0 Then
                                                                    RemainingSends.Add(Nothing)
                                                                Else
                                                                    RemainingSends.Add(PubMessageId)
                                                                    ToDeliverCount += 1
                                                                End If

                                                                ' The connection is now reestablished
                                                                If m_SystemErrorClientConnectedList.ContainsKey(Topic) Then
                                                                    m_SystemErrorClientConnectedList.Remove(Topic)
                                                                    FENREVELLogs.LogSystemError(0, False, "Kafka", "Client", m_Name & " " & Topic, 1, "Publishing Topic. Client connected", False, False, "")
                                                                End If

                                                                Delivered = True

                                                            Else

                                                                ' The client is not connected.
                                                                If m_SystemErrorClientConnectedList.ContainsKey(Topic) = False Then
                                                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", "Client", m_Name & " " & Topic, 1, "Error Publishing Topic. Client not connected", False, False, "", New StackFrame(0, True))
                                                                    m_SystemErrorClientConnectedList.Add(Topic, Topic)
                                                                End If

                                                            End If

                                                        Catch ex As Exception
                                                            ' The connection is lost at this point.
                                                            If m_SystemErrorClientConnectedList.ContainsKey(Topic) = False Then
                                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", "Client", m_Name & " " & Topic, 1, "Error Publishing Topic. Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                m_SystemErrorClientConnectedList.Add(Topic, Topic)
                                                            End If
                                                        End Try

                                                        ' The loop ends at the first record that was not
                                                        ' handed to the producer, so a later record is never
                                                        ' sent ahead of an earlier one that is still unsent.
                                                        If Delivered = False Then Exit For

                                                        ' Check how long in this subroutine
                                                        Dim CheckTime As DateTime = Date.UtcNow
                                                        Dim Duration As TimeSpan = CheckTime.Subtract(StartDrainTime)
                                                        ' The 60-second budget runs from StartDrainTime and
                                                        ' covers all files in this pass. A difference below
                                                        ' -60 s also stops the loop, which handles a clock
                                                        ' that stepped back.
                                                        If Duration.TotalSeconds > 60 _
                                                        Or Duration.TotalSeconds < -60 Then Exit For

                                                    Next
                                                End SyncLock

                                                ' Flush the producers so the queued values are confirmed before counting them.
                                                If ToDeliverCount > 0 Then FlushProducers(DrainFlushWaitSeconds())

                                                ' Count the leading entries that are delivered or skipped.
                                                For Each ConfirmedId As Object In RemainingSends

                                                    ' DeliveredCount counts the leading run of settled
                                                    ' records and stops at the first unconfirmed Guid.
                                                    ' For example, [Nothing, id1 confirmed, id2 not, id3
                                                    ' confirmed] gives 2. Records 3 and 4 stay in the
                                                    ' file, and record 4 is skipped later through
                                                    ' WasDelivered.
                                                    If ConfirmedId Is Nothing Then
                                                        DeliveredCount += 1
                                                        Continue For
                                                    End If
                                                    Dim ConfirmedRecord As Guid = CType(ConfirmedId, Guid)
                                                    If WasDelivered(ConfirmedRecord) = False Then Exit For
                                                    DeliveredCount += 1
                                                Next

                                            Catch ex As Exception
                                                ' A file that cannot be read now, or whose values could not be sent, is kept and the
                                                ' drain stops for this pass; it is offered again on a later run. A file that was read
                                                ' but does not decode is deleted below.
                                                If BinaryRecords IsNot Nothing OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException Then
                                                    CaptureKafkaClientDiagnostic("Buffer file " & FileName & " could not be read or drained: " & ex.Message, True)
                                                    Exit Do
                                                End If
                                                ' Clearing BinaryRecords routes the file to deletion
                                                ' and removal from the list, because Remove stays
                                                ' False.
                                                BinaryRecords = Nothing
                                                DeliveredCount = 0
                                            End Try
                                        End If
                                    Catch ex As Exception
                                    End Try

                                    ' Only a decoded file reaches the keep or rewrite logic. When
                                    ' BinaryRecords is Nothing, because the file was missing or
                                    ' does not decode, Remove stays False and the file is deleted
                                    ' and dropped from the list below.
                                    If BinaryRecords IsNot Nothing Then
                                        ' Progress on any file clears the stall tracking, so only
                                        ' passes with no advance in between count toward parking a
                                        ' value.
                                        If DeliveredCount > 0 Then

                                            ' The drain has advanced, so any earlier stall on this file is over.
                                            m_DrainStallFile = ""
                                            m_DrainStallCount = 0

                                        ElseIf BinaryRecords.GetLength(0) > 0 AndAlso m_ClientConnected = True AndAlso SkippedInDoubt = False Then
                                            ' Nothing advanced on a live connection, so count the stall against the file.
                                            If FileName = m_DrainStallFile Then
                                                m_DrainStallCount += 1
                                            Else
                                                ' A new file is leading the drain, so any prior stall is over.
                                                m_DrainStallFile = FileName
                                                m_DrainStallCount = 1
                                            End If

                                            ' Once the stall count reaches DrainStallPassLimit,
                                            ' record 0 is parked and DeliveredCount becomes 1, so
                                            ' the rewrite drops exactly that record. If parking
                                            ' throws, DeliveredCount stays 0 and the file is kept
                                            ' unchanged. The counter resets in both cases.
                                            If m_DrainStallCount >= DrainStallPassLimit Then
                                                ' Park the leading refused value so the rest of the file can drain.
                                                Try
                                                    Dim LeadPair As Object() = CType(BinaryRecords(0), Object())
                                                    ParkPoisonRecord(CStr(LeadPair(0)), CStr(LeadPair(1)),
                                                                     "Refused on " & 10.ToString() & " drain passes")
                                                    CaptureKafkaClientDiagnostic("A value in " & FileName & " was refused on " & 10.ToString() & " drain passes and was parked so the rest of the file could drain.", True)
                                                    DeliveredCount = 1
                                                Catch
                                                End Try
                                                m_DrainStallCount = 0
                                            End If
                                        End If

                                        ' Remove means only part of the file was settled. With 5
                                        ' records and DeliveredCount 3, the file is kept and
                                        ' rewritten with records 4 and 5. With DeliveredCount 5,
                                        ' the code falls through and the file is deleted.
                                        If DeliveredCount < BinaryRecords.GetLength(0) Then
                                            Remove = True
                                        End If

                                    End If

                                    ' With nothing settled, the file is kept as it is. Otherwise
                                    ' the records from index DeliveredCount onward are written
                                    ' back. Every path through this block ends the drain for this
                                    ' pass.
                                    If Remove = True Then
                                        ' Not all values of the file were delivered, keep the file and stop the drain for this pass.
                                        If DeliveredCount <= 0 OrElse
                                                RewriteBufferFileRemainder(FileName, BinaryRecords, DeliveredCount) = True Then
                                            Exit Do
                                        End If
                                        ' The remainder could not be rewritten, report it once per file.
                                        Try
                                            SyncLock m_RewriteFailureReported
                                                ' HashSet.Add returns False for a name already
                                                ' present, so the rewrite diagnostic appears at most
                                                ' once per file name. A failed rewrite leaves the
                                                ' delivered records in the file, and they are
                                                ' skipped on later passes.
                                                If m_RewriteFailureReported.Add(FileName) Then
                                                    CaptureKafkaClientDiagnostic("Buffer file " & FileName & " could not be rewritten after a partial drain, so its published values will be offered again and skipped.", True)
                                                End If
                                            End SyncLock
                                            Exit Do
                                        Catch
                                            Exit Do
                                        End Try
                                    End If

                                    ' All values of the file are delivered
                                    Try
                                        ' This is reached when every record was settled or the
                                        ' file was missing or undecodable. Delete errors are
                                        ' ignored, but the name is still dropped from the list, so
                                        ' a file that could not be deleted comes back only when
                                        ' the list is reloaded from disk.
                                        File.Delete(FileName)
                                    Catch ex As Exception
                                    End Try

                                    ' The drain always works on the head of the list, so index 0
                                    ' is the file just handled.
                                    BufferredFileNames.RemoveAt(0)

                                    ' Check how long in this subroutine
                                    Dim CheckTime2 As DateTime = Date.UtcNow
                                    Dim Duration2 As TimeSpan = CheckTime2.Subtract(StartDrainTime)
                                    ' Time is checked again between files, so a run of small files
                                    ' cannot exceed the 60-second budget by more than one file.
                                    If Duration2.TotalSeconds > 60 _
                                    Or Duration2.TotalSeconds < -60 Then Exit Do

                                Loop

                            End If

                        End If

                        ' Set the buffered condition to false only when there are no buffered files available
                        If BufferredFileNames.Count < 1 Then
                            ' When the list empties, the disk is rescanned once so that files
                            ' written since the last scan are found. Only an empty directory ends
                            ' file checking.
                            GetAllBufferedFileNames(m_Name)
                            If BufferredFileNames.Count < 1 Then
                                m_checkForBufferFiles = False
                            End If
                        End If

                    End If

                    ' The in-memory queue drains only after all files are gone, because the files
                    ' hold older values that must reach the broker first.
                    If m_StoreAndForwardQueue.Count > 0 Then

                        ' Only drain the Store and Forward queue when there are no buffer files to deliver first.
                        If m_checkForBufferFiles = False Then

                            If m_ClientConnected = False Then
                                If m_ConnectedCalledAtLeastOnce = False Then
                                    ' This is a brand new connection
                                    Connect()
                                Else
                                    ' Connection drop and reconnect
                                    m_NeedsRestart = True
                                End If
                            End If

                            If m_ClientConnected = True Then

                                Dim DrainValueArray() As Object

                                ' Values still in doubt are resolved first, the queue is drained only when none remain unresolved.
                                Dim QueueInDoubtUnresolved As Boolean = False
                                ' The returned set holds the ids already on the broker. If any
                                ' doubt remains unresolved, the queue is not drained in this pass
                                ' and can only be spilled to disk below.
                                Dim QueueInDoubtKeys As HashSet(Of String) = ResolveQueuedInDoubt(QueueInDoubtUnresolved)
                                Do While m_StoreAndForwardQueue.Count > 0 AndAlso QueueInDoubtUnresolved = False

                                    SyncLock m_StoreAndForwardQueue
                                        ' The front entry is peeked under the lock and dequeued
                                        ' only after a successful send. A failed send leaves it at
                                        ' the front and the queue order is kept.
                                        DrainValueArray = CType(m_StoreAndForwardQueue.Peek(), Object())
                                    End SyncLock

                                    Dim FrontRemoved As Boolean = False
                                    Dim FrontTopic As String = CStr(DrainValueArray(0))
                                    Dim FrontValue As String = CStr(DrainValueArray(1))

                                    ' Remove the front entry when it is in doubt and the broker already received it, rather than send it again.
                                    If QueueInDoubtKeys.Count > 0 AndAlso EntryIsInDoubt(DrainValueArray) _
                                    AndAlso QueueInDoubtKeys.Contains(BuildMessageId(FrontTopic, FrontValue)) Then
                                        LogAlreadyOnTopicValue(FrontTopic, FrontValue)
                                        SyncLock m_StoreAndForwardQueue
                                            m_StoreAndForwardQueue.Dequeue()
                                        End SyncLock
                                        Continue Do
                                    End If

                                    Try

                                        If m_ClientConnected = True Then

                                            ' If auto create missing topics, then check if the topic exists and create it if not.
                                            If m_AutomaticallyCreateTopics = True AndAlso CheckIfNewTopic(FrontTopic) = False Then
                                                Exit Do ' Hold the value and try again next cycle
                                            End If

                                            ' The entry counts as sent once ProduceToKafka returns
                                            ' without throwing. Its result is not checked here and
                                            ' no message id is passed, unlike in the file drain.
                                            ProduceToKafka(FrontTopic, FrontValue, SendOrigin.QueueDrain,
                                               Nothing)

                                            'The connection is now reestablished
                                            If m_SystemErrorClientConnectedList.ContainsKey(FrontTopic) Then
                                                m_SystemErrorClientConnectedList.Remove(FrontTopic)
                                                FENREVELLogs.LogSystemError(0, False, "Kafka", "Client", m_Name & " " & FrontTopic, 1, "Publishing Topic. Client connected", False, False, "")
                                            End If

                                            FrontRemoved = True

                                        Else

                                            'The connection is lost
                                            If m_SystemErrorClientConnectedList.ContainsKey(FrontTopic) = False Then
                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", "Client", m_Name & " " & FrontTopic, 1, "Error Publishing Topic. Client not connected", False, False, "", New StackFrame(0, True))
                                                m_SystemErrorClientConnectedList.Add(FrontTopic, FrontTopic)
                                            End If

                                            ' Leave the value in the queue and stop draining
                                            Exit Do

                                        End If

                                    Catch ex As Exception
                                        ' The connection is lost at this point.
                                        If m_SystemErrorClientConnectedList.ContainsKey(FrontTopic) = False Then
                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", "Client", m_Name & " " & FrontTopic, 1, "Error Publishing Topic. Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                            m_SystemErrorClientConnectedList.Add(FrontTopic, FrontTopic)
                                        End If
                                        ' Stop the drain so the entries stay queued in order and are retried later.
                                        Exit Do
                                    End Try

                                    ' The front entry is removed only after a successful send
                                    If FrontRemoved = True Then
                                        SyncLock m_StoreAndForwardQueue
                                            m_StoreAndForwardQueue.Dequeue()
                                        End SyncLock
                                    End If

                                Loop

                            End If

                        End If

                        ' Now write what might have remained to buffer file(s)
                        If FENREVELStoreAndForward.StoreDataLogBufferToDisk = True AndAlso m_StoreAndForwardQueue.Count > 0 Then
                            If FENREVELStoreAndForward.StoreDataLogBufferPathToUse <> "" Then
                                Dim CheckTime2 As DateTime = Date.UtcNow
                                Dim Duration2 As TimeSpan = CheckTime2.Subtract(m_LastWriteToBufferTime)
                                If Duration2.TotalSeconds > 60 _
                                Or Duration2.TotalSeconds < -60 Then
                                    ' The name joins the channel name with the UTC time to the
                                    ' second and ends in .kab. The 60-second spacing normally
                                    ' gives two spills from one channel different names.
                                    Dim FileName As String = "Kafka" & "_" & m_Name & "_" & "Kafka" & Date.UtcNow.ToString("yyyyMMddHHmmss") & ".kab"
                                    Dim MyByteArrayList As New List(Of Object)
                                    ' The in-doubt flag is saved so it can be restored if writing
                                    ' the file fails.
                                    Dim HadInDoubt As Boolean = m_StoreAndForwardHasInDoubt
                                    SyncLock m_StoreAndForwardQueue
                                        Try
                                            ' Set flag to look for newly saved buffer files
                                            m_checkForBufferFiles = True
                                            Do While m_StoreAndForwardQueue.Count > 0
                                                MyByteArrayList.Add(CType(m_StoreAndForwardQueue.Dequeue(), Object()))
                                            Loop

                                            'This flag is set to false because everything in the queue is being saved to a file
                                            m_StoreAndForwardHasInDoubt = False

                                        Catch ex As Exception

                                        End Try
                                    End SyncLock

                                    If MyByteArrayList.Count > 0 Then
                                        Try

                                            ' Make sure the buffer directory exists.
                                            If FENREVELStoreAndForward.StoreDataLogBufferPathToUse.Contains(Path.DirectorySeparatorChar) Then
                                                Dim LastSeparator As Integer = FENREVELStoreAndForward.StoreDataLogBufferPathToUse.LastIndexOf(Path.DirectorySeparatorChar)
                                                Dim DirectoryOnlyName As String = FENREVELStoreAndForward.StoreDataLogBufferPathToUse.Substring(0, LastSeparator + 1)
                                                Dim DirectoryInfo As New IO.DirectoryInfo(DirectoryOnlyName)
                                                If DirectoryInfo.Exists = False Then
                                                    DirectoryInfo.Create()
                                                End If

                                            End If

                                            File.WriteAllBytes(FENREVELStoreAndForward.StoreDataLogBufferPathToUse & FileName, ClassByteConvert.ToByte(MyByteArrayList.ToArray))
                                            m_CheckBufferedState = True

                                            ' Only in last-in-first-out mode is the new file put
                                            ' at the head of the list. Otherwise the list is left
                                            ' alone, and the file is picked up when the list is
                                            ' next reloaded from disk.
                                            If m_LastInFirstOut = True Then
                                                BufferredFileNames.Insert(0, FENREVELStoreAndForward.StoreDataLogBufferPathToUse & FileName)
                                            End If

                                        Catch ex As Exception
                                            ' The file was not written, so remove any partial file and put the values back at the front of the queue in order.
                                            Try
                                                File.Delete(FENREVELStoreAndForward.StoreDataLogBufferPathToUse & FileName)
                                            Catch
                                            End Try
                                            SyncLock m_StoreAndForwardQueue
                                                ' After a failed write, the spilled values go back
                                                ' ahead of anything enqueued in the meantime, which
                                                ' restores the original order. Spilled A and B plus
                                                ' a newly queued C give A, B, C.
                                                Dim NewerValues As Object() = m_StoreAndForwardQueue.ToArray()
                                                m_StoreAndForwardQueue.Clear()
                                                For Each Item As Object() In MyByteArrayList
                                                    m_StoreAndForwardQueue.Enqueue(Item)
                                                Next
                                                For Each Item As Object() In NewerValues
                                                    m_StoreAndForwardQueue.Enqueue(Item)
                                                Next
                                                If HadInDoubt = True Then m_StoreAndForwardHasInDoubt = True
                                            End SyncLock
                                            CaptureKafkaClientDiagnostic("Store and Forward values could not be written to a buffer file and were kept in the queue: " & ex.Message, True)
                                        End Try
                                    End If
                                    ' The spill time is updated whether the write succeeded or
                                    ' failed, so a failing disk is retried at most once every 60
                                    ' seconds.
                                    m_LastWriteToBufferTime = Date.UtcNow
                                End If
                            End If
                        End If
                    Else
                        ' No Kafka messages were queued during this time period.
                        ' The prior messages have been sent
                        If m_FirstSendFailureUtc = Nothing Then m_LastWriteToBufferTime = Date.UtcNow
                        ' No pending values remain, later checks will skip the in doubt scan until a new value is enqueued.
                        m_StoreAndForwardHasInDoubt = False

                        ' Avoid id accumulation when nothing is sending.
                        If m_checkForBufferFiles = False Then
                            ' Delivered id tracking is cleared only when no buffer files remain,
                            ' because the file drain relies on WasDelivered to skip records it has
                            ' already sent.
                            ClearDeliveredIds()
                        End If

                    End If
                Else
                    ' The Store and Forward is off, discard the data.
                    If BufferredFileNames.Count <= 0 AndAlso m_checkForBufferFiles = True Then
                        GetAllBufferedFileNames(m_Name)
                        If BufferredFileNames.Count < 1 Then
                            m_checkForBufferFiles = False
                        End If
                    End If

                    If BufferredFileNames.Count > 0 Then
                        ' Buffer files exist, so Store and Forward has just been turned off, delete the buffer files
                        m_checkForBufferFiles = True
                        ' Delete errors are ignored. The list is then cleared and rescanned, so a
                        ' file that could not be deleted keeps m_checkForBufferFiles True and is
                        ' tried again on the next pass.
                        For Each FiD As String In BufferredFileNames
                            Try
                                File.Delete(FiD)
                            Catch

                            End Try
                        Next
                        BufferredFileNames.Clear()

                        ' Set the buffered condition to false only when there are no buffered files available

                        If BufferredFileNames.Count < 1 Then
                            GetAllBufferedFileNames(m_Name)
                            If BufferredFileNames.Count < 1 Then
                                m_checkForBufferFiles = False
                            End If
                        End If

                    End If

                    If m_StoreAndForwardQueue.Count > 0 Then
                        ' Clear the Store and Forward queue
                        SyncLock m_StoreAndForwardQueue
                            m_StoreAndForwardQueue.Clear()
                        End SyncLock
                    End If
                    ' Nothing in doubt remains once the store is off
                    m_StoreAndForwardHasInDoubt = False

                End If

                If WriteValuesArray.GetLength(0) > 0 Then
                    m_LastStep = 44

                    If m_Driver = DriverTypes.Kafka Then

                        ' This uses the same connection handling as the drains: a channel that
                        ' never connected connects now, and one that was connected before requests
                        ' a restart.
                        If m_ClientConnected = False Then
                            If m_ConnectedCalledAtLeastOnce = False Then
                                m_LastStep = 45
                                ' This is a brand new connection
                                Connect()
                            Else
                                ' Connection drop and reconnect
                                m_NeedsRestart = True
                            End If
                        End If

                        m_LastStep = 46
                        ' Without a license, nothing from the snapshot is sent or buffered. The
                        ' not-licensed error is logged once, until the license returns.
                        If FENREVELLicense.Kafka_License = True Then
                            Dim WriteArray() As Object
                            Dim WriteValuesToStoreAndForward As New List(Of Object)
                            Dim WriteFailureCount As Integer = 0
                            m_LastStep = 47
                            ' Each WriteRequest holds entries with the topic at index 2 and the
                            ' value at index 3. WriteFailed is reset for each request.
                            For Each WriteRequest As Object() In WriteValuesArray
                                If FENREVELLogs.m_LogTransactionsKafka = True Then
                                    FENREVELLogs.LogTransaction("Number of Kafka Values to Publish: " & m_Name & " " & WriteRequest.GetLength(0).ToString)
                                End If
                                Dim WriteFailed As Boolean = False
                                SyncLock m_SystemErrorClientConnectedList
                                    For Each WriteArray In WriteRequest
                                        Dim Topic As String = CStr(WriteArray(2))
                                        Dim Value As Object = WriteArray(3)

                                        ' Respect write ordering, if there are buffer files or queued Store and Forward
                                        ' values in line, then add to the StoreAndForwardQueue
                                        If m_checkForBufferFiles = False And m_StoreAndForwardQueue.Count <= 0 And WriteFailed = False Then

                                            Try

                                                If m_ClientConnected = True And m_NeedsRestart = False And WriteFailed = False Then
                                                    m_LastStep = 48
                                                    ' A pending restart also blocks direct sends,
                                                    ' because the reconnect logic above will replace the
                                                    ' connection on a later pass.
                                                    WriteValueToKafka(Topic, Value.ToString)
                                                    m_LastStep = 49

                                                    'The connection is now reestablished
                                                    If m_SystemErrorClientConnectedList.ContainsKey(Topic) Then
                                                        m_SystemErrorClientConnectedList.Remove(Topic)
                                                        FENREVELLogs.LogSystemError(0, False, "Kafka", "Client", m_Name & " " & Topic, 1, "Publishing Topic. Client connected", False, False, "")
                                                    End If

                                                Else
                                                    WriteFailed = True

                                                    ' It is faster to check if the topic is in the error list first, than to log a system error.
                                                    If m_SystemErrorClientConnectedList.ContainsKey(Topic) = False Then
                                                        'The connection is lost
                                                        FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", "Client", m_Name & " " & Topic, 1, "Error Publishing Topic. Client not connected", False, False, "", New StackFrame(0, True))
                                                        m_SystemErrorClientConnectedList.Add(Topic, Topic)
                                                    End If

                                                End If
                                            Catch ex As Exception
                                                WriteFailed = True
                                                'The connection is lost at this point.
                                                If m_SystemErrorClientConnectedList.ContainsKey(Topic) = False Then
                                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", "Client", m_Name & " " & Topic, 1, "Error Publishing Topic. Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                    m_SystemErrorClientConnectedList.Add(Topic, Topic)
                                                End If
                                            End Try

                                        Else
                                            ' The value goes to the Store and Forward buffer.
                                            WriteFailed = True
                                        End If

                                        If WriteFailed = True Then
                                            WriteFailureCount += 1

                                            ' With Store and Forward off, a failed value is only
                                            ' counted for the log and is discarded.
                                            If m_EnableStoreAndForward = True Then
                                                Dim values(1) As Object
                                                values(0) = Topic
                                                values(1) = Value.ToString
                                                WriteValuesToStoreAndForward.Add(values)
                                            End If
                                        End If
                                    Next
                                End SyncLock
                            Next

                            m_LastStep = 50

                            m_LastStep = 51

                            m_LastStep = 53

                            If WriteFailureCount > 0 AndAlso FENREVELLogs.m_LogTransactionsKafka = True Then
                                If m_EnableStoreAndForward = True Then
                                    LogMessages.AppendLine($"Driver Interface: {m_Name} {WriteFailureCount.ToString} value(s) NOT sent to Kafka. Buffered for Store and Forward.")
                                Else
                                    LogMessages.AppendLine($"Driver Interface: {m_Name} {WriteFailureCount.ToString} value(s) NOT sent to Kafka. Discarded, Store and Forward is off.")
                                End If
                            End If

                            ' Failed values are enqueued after the queue drain above, so they line
                            ' up behind entries that were already waiting and keep their own
                            ' order.
                            If m_EnableStoreAndForward = True AndAlso WriteValuesToStoreAndForward.Count > 0 Then
                                SyncLock m_StoreAndForwardQueue
                                    For Each WriteArray In WriteValuesToStoreAndForward
                                        m_StoreAndForwardQueue.Enqueue(WriteArray)
                                    Next
                                End SyncLock
                            End If

                            m_LastStep = 55

                            ' The license error flag makes each change between licensed and not
                            ' licensed log once.
                            If m_SystemErrorKafkaLicense01 = True Then
                                m_SystemErrorKafkaLicense01 = False
                                FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "License - 001", 1, "Kafka Licensed", False, False, "")
                            End If
                        Else
                            If m_SystemErrorKafkaLicense01 = False Then
                                m_SystemErrorKafkaLicense01 = True
                                FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", m_Name, "License - 001", 1, "Kafka Not Licensed", False, False, "", New StackFrame(0, True))
                            End If

                        End If
                    End If
                End If

                '  Add simulated data to the data queue for each value declared as simulated in the configuration.
                If m_Simulate = True Then
                    ' The locks are taken in the order m_SimulationTags, then m_DataQueue. Any
                    ' other code that holds both must use the same order to avoid deadlock.
                    SyncLock m_SimulationTags
                        SyncLock m_DataQueue
                            For Each SimTag As KeyValuePair(Of String, Object) In m_SimulationTags
                                ' The simulated value is the milliseconds since midnight of
                                ' TimeStampNow. For example, 01:00:00.500 gives 3600500, so the
                                ' value rises through the day and drops back at midnight.
                                Dim ValueTicks As Double = TimeStampNow.TimeOfDay.TotalMilliseconds
                                m_DataQueue.Enqueue(New ClassKafkaValue_45(SimTag.Key, ValueTicks, TimeStampNow, True))
                            Next
                        End SyncLock
                    End SyncLock
                End If

                ' This mirrors the producer check at the top: the consumer error flag clears after
                ' one minute with no new consumer error and logs once.
                If m_SystemErrorKafkaComm06 = True AndAlso m_LastConsumerErrorTime.AddMinutes(1) < DateTime.UtcNow Then
                    m_SystemErrorKafkaComm06 = False
                    FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Consumer", 1, "No error received for 1 minute.", False, False, "")
                End If

                ' Check if all values need to be set to bad
                If m_SetAllAsBad = True Then
                    Dim TimeStamp As Date = If(ModuleCommon.TimeStampIsUTC = True, Date.UtcNow, Date.Now)
                    m_SetAllAsBad = False
                    For Each Adr As List(Of Object) In m_AddressesAndDelegates.Values
                        For Each mt As ClassDriverInterfaceKafkaRuntimeTopicUpdate_45 In Adr
                            mt.UpdateValue(Nothing, TimeStamp, False)
                        Next
                    Next
                End If

                If m_Driver = DriverTypes.Kafka Then

                    ' Received values are taken with the same copy-and-clear pattern as the write
                    ' queue. Simulated values enqueued just above are delivered in this same pass.
                    Dim DataValues() As Object = Array.Empty(Of Object)()
                    SyncLock m_DataQueue ' Get all previously unprocessed data values.
                        If m_DataQueue.Count > 0 Then
                            ReDim DataValues(m_DataQueue.Count - 1)
                            m_DataQueue.CopyTo(DataValues, 0)
                            m_DataQueue.Clear()
                        End If
                    End SyncLock

                    If FENREVELLicense.Kafka_License = True Then
                        If DataValues.GetLength(0) > 0 Then

                            For Each kafkaData As ClassKafkaValue_45 In DataValues

                                ' A good value for a topic listed in m_SystemErrorItem01List logs
                                ' a good-quality entry for that topic.
                                If kafkaData.Quality = True AndAlso m_SystemErrorItem01List.Count > 0 _
                                            AndAlso m_SystemErrorItem01List.ContainsKey(kafkaData.Topic) Then
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Item - 001", 1, kafkaData.Topic & ": Good Quality", False, True, kafkaData.Topic)
                                End If

                                ' Log the transaction information, if enabled
                                If FENREVELLogs.m_LogTransactionsKafka = True Then
                                    LogMessages.Append($"Driver Interface: {m_Name} Kafka.Topic: {kafkaData.Topic} Kafka.Quality: {kafkaData.Quality.ToString}")
                                    If kafkaData.Quality Then
                                        Try
                                            LogMessages.AppendLine($" Kafka.Value : {kafkaData.Value.ToString}")
                                        Catch

                                            LogMessages.AppendLine(" Kafka.Value : Cannot convert to string")

                                        End Try
                                    Else
                                        'Cannot convert bad value
                                        LogMessages.AppendLine(" Kafka.Value : Bad Quality")
                                    End If

                                End If

                                ' Topics with no tag references are ignored. Every tag that
                                ' references the topic gets the value, and a bad-quality value is
                                ' passed as Nothing with good set to False.
                                If m_AddressesAndDelegates.ContainsKey(kafkaData.Topic) Then
                                    ' Update each tag that references this topic
                                    For Each Mt As ClassDriverInterfaceKafkaRuntimeTopicUpdate_45 In CType(m_AddressesAndDelegates(kafkaData.Topic), List(Of Object))
                                        ' The conversion changes kafkaData.Timestamp itself inside
                                        ' the per-tag loop. After the first tag the timestamp is
                                        ' UTC kind, and ToUniversalTime leaves a UTC-kind Date
                                        ' unchanged.
                                        If ModuleCommon.TimeStampIsUTC = True Then
                                            kafkaData.Timestamp = kafkaData.Timestamp.ToUniversalTime
                                        End If
                                        If kafkaData.Quality = True Then
                                            Dim V As Object = kafkaData.Value
                                            Mt.UpdateValue(V, kafkaData.Timestamp, True)
                                        Else
                                            Mt.UpdateValue(Nothing, kafkaData.Timestamp, False)
                                        End If
                                    Next

                                End If
                            Next
                        End If
                        If m_SystemErrorKafkaLicense01 = True Then
                            m_SystemErrorKafkaLicense01 = False
                            FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "License - 001", 1, "Kafka Licensed", False, False, "")
                        End If
                    Else
                        If m_SystemErrorKafkaLicense01 = False Then
                            m_SystemErrorKafkaLicense01 = True
                            FENREVELLogs.LogSystemErrorWithStack(0, True, "Kafka", m_Name, "License - 001", 1, "Kafka Not Licensed", False, False, "", New StackFrame(0, True))
                        End If

                    End If
                End If


                If m_DeviceReadItemsAvailable = True Then
                    m_DeviceReadItemsAvailable = False
                    Dim ItemCount As Integer = 0
                    SyncLock m_DeviceReadItems ' Get all previously unprocessed data values.
                        ItemCount = m_DeviceReadItems.Count
                        If ItemCount > 0 Then
                            Dim DeviceItemsArray(ItemCount - 1) As ClassDriverInterfaceTagAndDelegate_45
                            m_DeviceReadItems.CopyTo(DeviceItemsArray, 0)
                            m_DeviceReadItems.Clear()
                        End If
                    End SyncLock
                End If

                ' The consumer is refreshed only when a refresh was requested.
                If m_RefreshConsumer = True Then RefreshConsumer()

                ' The log text gathered during the pass is written in a single call.
                If FENREVELLogs.m_LogTransactionsKafka = True AndAlso LogMessages.Length > 0 Then
                    FENREVELLogs.LogTransaction(LogMessages.ToString)
                End If

                ' The communications error set by the Catch below is cleared by the first pass
                ' that completes without an exception, with a single OK entry.
                If m_SystemErrorKafkaComm01 = True Then
                    m_SystemErrorKafkaComm01 = False
                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "KafkaChannel: TimerRoutine: OK", False, False, "")
                End If

                m_LastStep = 61

            Catch ex As Exception

                ' Any exception ends the main work early and skips the remaining steps until the
                ' next run. Only the first failure in a row is logged, through the flag.
                m_LastStep = 62
                If m_SystemErrorKafkaComm01 = False Then
                    m_SystemErrorKafkaComm01 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, $"KafkaChannel: TimerRoutine: Exception: {ex.Message}", False, False, "", New StackFrame(0, True))
                End If
            End Try

            ' Confirm any pending records and trim entries past their expiry, regardless of whether a
            ' value was sent this cycle.
            m_LastStep = 63

            ' This runs outside the inner Try, so pending records are confirmed and expired
            ' entries trimmed even after a failed pass.
            FlushDeliveryLog()

            ' Mirror connection, buffering, and readiness for non polling callers.
            m_CommStatusConnected = m_ClientConnected
            ' Buffering is reported when Store and Forward is on and either buffer files may still
            ' exist or the queue holds values.
            m_CommStatusBuffering = m_EnableStoreAndForward AndAlso (m_checkForBufferFiles OrElse m_StoreAndForwardQueue.Count > 0)
            m_CommStatusReady = m_ConnectAttempted AndAlso Not m_Simulate

        Finally
            ' Release the reentrancy guard for the next scheduled run.
            Interlocked.Exchange(m_InTimerRoutine, 0)
        End Try
    End Sub
#End Region

End Class
