Imports System.Globalization

Namespace oBIXDriver
    ''' <summary>
    ''' The oBIX alarm merge-tree and delivery state machine (§7). The source of a
    ''' record is its oBIX device; the merge key is (alarm type, device).
    ''' </summary>
    ''' <remarks>
    ''' oBIX exposes alarm instances, not the state of a source. Currently active
    ''' means the source carries an open record, no matter how many: a further
    ''' record for the same source while it is active does not reset it. The source
    ''' owns the active and time properties, the top level owns the ack properties.
    ''' An alarm cleared and acked in the engine is never re-posted.
    ''' An acknowledgment the operator takes in the engine is queued here, applied
    ''' to the source's open records, and re-sent until the server no longer reports
    ''' a matching open record.
    ''' <para>
    ''' A record the mapping recognises as an echo of this engine's own oBIX server
    ''' is not taken back in: re-posting would loop the record between the two
    ''' import trees without ever clearing.
    ''' </para>
    ''' </remarks>
    Friend NotInheritable Class ObixAlarmTracker

        ' §12 limits.
        Friend Const MaxRecords As Integer = 100_000
        ''' <summary>
        ''' Finished keys beyond this are kept only while within 60 seconds of the newest record,
        ''' and never beyond MaxRecords.
        ''' </summary>
        Friend Const MaxFinished As Integer = 10_000
        Friend Const MaxSources As Integer = 100_000
        ''' <summary>
        ''' The unacked AlarmTimes of one alarm are bounded. See Posted.
        ''' </summary>
        Friend Const MaxUnackedTimes As Integer = 64

        Private Const StoppedReason As String = "the alarm import stopped"

        Private ReadOnly m_Lock As New Object
        Private ReadOnly m_Sink As IObixAlarmSink
        Private ReadOnly m_Log As ObixSessionLog

        Private ReadOnly m_Counters As ObixDriverCounters
        Private ReadOnly m_WriteLog As ObixWriteLog

        Private ReadOnly m_Alarms As New Dictionary(Of String, Merged)(StringComparer.Ordinal)
        Private ReadOnly m_Finished As New Dictionary(Of String, DateTimeOffset)(StringComparer.Ordinal)
        Private ReadOnly m_FinishedOrder As New Queue(Of KeyValuePair(Of String, DateTimeOffset))
        Private m_FinishedFloor As DateTimeOffset?
        Private ReadOnly m_PendingAcks As New Dictionary(Of String, PendingAck)(StringComparer.Ordinal)

        ' §6 latest record per source, for the record directory tag. m_Latest maps a
        ' source to its node in the order list; the node holds the record, its open
        ' record count and the last rendered tag value. m_RecordVersion changes when
        ' the directory does - a source appears, disappears or carries a new record.
        ' m_LastRecordTime is the newest time of any record taken in, unmerged records
        ' included.
        Private ReadOnly m_Latest As New Dictionary(Of String, LinkedListNode(Of SourceRecord))(StringComparer.Ordinal)
        Private ReadOnly m_LatestOrder As New LinkedList(Of SourceRecord)
        Private m_RecordVersion As Long
        Private m_Mapping As ObixAlarmMapping
        Private m_RecordCount As Integer
        Private m_DroppedRecords As Long
        Private m_FullLogged As Boolean
        Private m_LastRecordTime As DateTimeOffset?

        ' §7.4 boot reconciliation guard.
        Private m_Reconciled As Boolean
        Private m_Reconciling As Boolean
        Private m_Mark As Long
        Private m_Closed As Boolean

        ''' <summary>
        ''' One open record kept under the key of the alarm instance URI, in the
        ''' arrival order of a merge tree node.
        ''' </summary>
        Private NotInheritable Class Kept

            ''' <summary>Creates the kept record.</summary>
            ''' <param name="keptRecord">The record.</param>
            ''' <param name="keptMark">The boot reconciliation pass that kept it.</param>
            Friend Sub New(keptRecord As ObixAlarmRecord, keptMark As Long)
                Me.Record = keptRecord
                Me.Mark = keptMark
            End Sub

            ''' <summary>The record.</summary>
            Friend ReadOnly Property Record As ObixAlarmRecord

            ''' <summary>The boot reconciliation pass that kept the record.</summary>
            Friend ReadOnly Property Mark As Long

        End Class

        ''' <summary>
        ''' An acknowledgment still to reach the source. The records are named by the
        ''' key of their open record, deduplicated, so a cycle sends each an
        ''' acknowledgment once and counts it once.
        ''' </summary>
        Private NotInheritable Class PendingAck

            ''' <summary>The keys of the open records the acknowledgment names.</summary>
            Friend ReadOnly Property Keys As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)

            ''' <summary>The operator's user name, for the source's audit trail.</summary>
            Friend Property User As String = ""

        End Class

        ''' <summary>
        ''' The merge tree node of one alarm source and alarm type.
        ''' </summary>
        Private NotInheritable Class Merged

            ''' <summary>Creates the merge tree node.</summary>
            ''' <param name="id">The alarm ID.</param>
            ''' <param name="devicePath">The oBIX device path.</param>
            Friend Sub New(id As String, devicePath As String)
                Me.AlarmId = id
                Me.Source = devicePath
            End Sub

            ''' <summary>The alarm ID.</summary>
            Friend ReadOnly Property AlarmId As String

            ''' <summary>The oBIX device path of the alarm source.</summary>
            Friend ReadOnly Property Source As String

            ''' <summary>The open records kept in arrival order, for delivery.</summary>
            Friend ReadOnly Property Records As New Dictionary(Of String, Kept)(StringComparer.Ordinal)

            ''' <summary>The open record count.</summary>
            Friend Property OpenRecords As Integer

            ''' <summary>The count of records not yet acknowledged within oBIX.</summary>
            Friend Property UnackedRecords As Integer

            ''' <summary>The latest record of the source.</summary>
            Friend Property Latest As ObixAlarmRecord

            ''' <summary>The key the latest record is kept under.</summary>
            Friend Property LatestKey As String

            ''' <summary>The latest activity time of the source or the acknowledgments.</summary>
            Friend Property ChangeTime As DateTimeOffset

            ''' <summary>True when the alarm is still to reach the acknowledgment-held state.</summary>
            Friend Property Held As Boolean

            ''' <summary>
            ''' True when an operator acknowledged the alarm in the engine. It returns
            ''' only when the source next reports it, as a new alarm instance.
            ''' </summary>
            Friend Property AckedInOas As Boolean

            ''' <summary>True when the next publication must not be deduplicated.</summary>
            Friend Property ForceNew As Boolean

            ''' <summary>True when a transient alarm still owes its active publication.</summary>
            Friend Property Pulse As Boolean

            ''' <summary>The last published state.</summary>
            Friend Property Last As ObixAlarmPost

            ''' <summary>The AlarmTimes left unacknowledged for §6.2.</summary>
            Friend ReadOnly Property UnackedTimes As New HashSet(Of DateTimeOffset)

            ''' <summary>
            ''' Puts a record under a key, the counts kept.
            ''' </summary>
            ''' <param name="key">The alarm record key.</param>
            ''' <param name="entry">The record.</param>
            Friend Sub Put(key As String, entry As Kept)

                ' Replacing a key first removes the old record's counts, so OpenRecords and
                ' UnackedRecords always match Records.
                Dim existing As Kept = Nothing
                If Records.TryGetValue(key, existing) Then Count(existing.Record, -1)
                Records(key) = entry
                Count(entry.Record, +1)

            End Sub

            ''' <summary>
            ''' Takes a record out of a key, the counts kept.
            ''' </summary>
            ''' <param name="key">The alarm record key.</param>
            Friend Sub Take(key As String)

                Count(Records(key).Record, -1)
                Records.Remove(key)

            End Sub

            Private Sub Count(record As ObixAlarmRecord, by As Integer)

                If IsOpen(record) Then OpenRecords += by
                If record.AckTimestamp Is Nothing Then UnackedRecords += by

            End Sub

        End Class

        ''' <summary>
        ''' Creates the tracker.
        ''' </summary>
        ''' <param name="sink">Where posted state goes.</param>
        ''' <param name="mapping">The mapping.</param>
        ''' <param name="log">The session log.</param>
        ''' <param name="counters">The counters, or <see langword="Nothing"/> for a private set.</param>
        ''' <param name="writeLog">The tracked write log, or <see langword="Nothing"/> for a private one.</param>
        Friend Sub New(sink As IObixAlarmSink, mapping As ObixAlarmMapping,
                       log As ObixSessionLog, Optional counters As ObixDriverCounters = Nothing, Optional writeLog As ObixWriteLog = Nothing)

            ArgumentNullException.ThrowIfNull(sink, NameOf(sink))
            ArgumentNullException.ThrowIfNull(mapping, NameOf(mapping))
            ArgumentNullException.ThrowIfNull(log, NameOf(log))

            m_Sink = sink
            m_Mapping = mapping
            m_Log = log

            ' Without shared counters or a write log, the tracker keeps its own, and its totals
            ' are not seen elsewhere.
            m_Counters = If(counters, New ObixDriverCounters)
            m_WriteLog = If(writeLog, New ObixWriteLog(log, Function() Environment.TickCount64))

        End Sub

        ''' <summary>The counters for the ObixDeviceTotals tags.</summary>
        Friend ReadOnly Property Counters As ObixDriverCounters
            Get
                Return m_Counters
            End Get
        End Property

        ''' <summary>The log of write tracking tags and the transaction log.</summary>
        Friend ReadOnly Property WriteLog As ObixWriteLog
            Get
                Return m_WriteLog
            End Get
        End Property

        ''' <summary>The mapping the tracker merges by, used by reference.</summary>
        Friend Property Mapping As ObixAlarmMapping
            Get
                SyncLock m_Lock
                    Return m_Mapping
                End SyncLock
            End Get
            Set(value As ObixAlarmMapping)
                ArgumentNullException.ThrowIfNull(value, NameOf(value))
                SyncLock m_Lock
                    ' A new mapping affects only records merged after it. Alarms already kept keep
                    ' their IDs and sources.
                    m_Mapping = value
                End SyncLock
            End Set
        End Property

        ''' <summary>The alarm IDs currently posted.</summary>
        Friend ReadOnly Property PostedAlarmIds As IReadOnlyList(Of String)
            Get
                SyncLock m_Lock
                    ' This returns a snapshot array, safe to enumerate outside the lock.
                    Return m_Alarms.Keys.ToArray()
                End SyncLock
            End Get
        End Property

        ''' <summary>The count of records held.</summary>
        Friend ReadOnly Property RecordCount As Integer
            Get
                SyncLock m_Lock
                    Return m_RecordCount
                End SyncLock
            End Get
        End Property

        ''' <summary>The count of new records dropped at the record limit.</summary>
        Friend ReadOnly Property DroppedRecords As Long
            Get
                SyncLock m_Lock
                    Return m_DroppedRecords
                End SyncLock
            End Get
        End Property

        ''' <summary>The newest time of any record taken in - Record_Time. Nothing until the first record.</summary>
        Friend ReadOnly Property LastRecordTime As DateTimeOffset?
            Get
                SyncLock m_Lock
                    Return m_LastRecordTime
                End SyncLock
            End Get
        End Property

        ''' <summary>The version of the record directory - advances when it changes.</summary>
        Friend ReadOnly Property RecordVersion As Long
            Get
                SyncLock m_Lock
                    Return m_RecordVersion
                End SyncLock
            End Get
        End Property

        ''' <summary>The sources the record directory carries.</summary>
        Friend ReadOnly Property RecordSourceCount As Integer
            Get
                SyncLock m_Lock
                    Return m_Latest.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' The record directory tag JSON of one source's latest record, the open
        ''' record count of the source attached.
        ''' </summary>
        ''' <param name="source">The oBIX device path.</param>
        ''' <returns>The tag JSON, "{}" when the source carries no record.</returns>
        Friend Function RecordJson(source As String) As String

            SyncLock m_Lock

                Dim node As LinkedListNode(Of SourceRecord) = Nothing
                If source Is Nothing OrElse Not m_Latest.TryGetValue(source, node) Then Return "{}"

                Dim entry = node.Value
                ' Rendered once per directory entry and cached on it. KeepLatest replaces the
                ' entry on any change.
                If entry.Json Is Nothing Then entry.Json = ObixAlarmRecordTag.Render(entry.Record, entry.Source, entry.ActiveCount)
                Return entry.Json

            End SyncLock

        End Function

        ''' <summary>
        ''' The sources the record directory carries, in no order.
        ''' </summary>
        Friend Function RecordSources() As IReadOnlyList(Of ObixAlarmSourceSeen)

            SyncLock m_Lock
                Return m_LatestOrder.Select(Function(kept) New ObixAlarmSourceSeen(
                    kept.Source, kept.Record.SourceDisplayName, kept.Record.Timestamp, kept.ActiveCount)).ToArray()
            End SyncLock

        End Function

        ''' <summary>True for an open record - stateful, no <c>normaltime</c>.</summary>
        Private Shared Function IsOpen(record As ObixAlarmRecord) As Boolean

            Return record.IsStateful AndAlso record.NormalTimestamp Is Nothing

        End Function

        ''' <summary>True for an open record, or an ack-capable one not yet acknowledged.</summary>
        Private Shared Function IsOutstanding(record As ObixAlarmRecord) As Boolean

            ' A stateless record that can still be acked is kept so its acknowledgment can be
            ' delivered.
            Return IsOpen(record) OrElse (record.CanAck AndAlso record.AckTimestamp Is Nothing)

        End Function

        ''' <summary>The source of a record - the record's own, else the subject's.</summary>
        Private Shared Function SourceOf(record As ObixAlarmRecord, subjectSource As String) As String
            ' An empty record source counts as none.
            Return If(String.IsNullOrEmpty(record.Source), subjectSource, record.Source)
        End Function

        ''' <summary>The key a record is kept under - the alarm instance URI.</summary>
        Private Shared Function KeyOf(record As ObixAlarmRecord, source As String) As String

            ' Only the path, query and fragment form the key, so the same instance read through a
            ' different scheme or host merges. Without a URI the key is the source, "@" and the
            ' UTC ticks, so two URI-less records of one source at the same instant share a key.
            Return If(record.Uri IsNot Nothing,
                record.Uri.PathAndQuery & record.Uri.Fragment,
                source & "@" & record.Timestamp.UtcTicks.ToString(CultureInfo.InvariantCulture))

        End Function

        ''' <summary>Same as KeyOf for a record, under a source.</summary>
        Friend Shared Function RecordKey(record As ObixAlarmRecord, subjectSource As String) As String
            Return KeyOf(record, SourceOf(record, subjectSource))
        End Function

        ''' <summary>
        ''' Records a record read from an alarm poll - §7.3.
        ''' </summary>
        ''' <param name="record">The record.</param>
        ''' <param name="subjectSource">The oBIX device path the record belongs to.</param>
        Friend Sub Apply(record As ObixAlarmRecord, subjectSource As String)

            ArgumentNullException.ThrowIfNull(record, NameOf(record))
            ArgumentException.ThrowIfNullOrEmpty(subjectSource, NameOf(subjectSource))

            SyncLock m_Lock

                m_Counters.AlarmRecordReceived()

                If m_Closed Then

                    ' After Close, every read record is still counted as received and discarded,
                    ' and logged.
                    Took(record, subjectSource, False, StoppedReason)

                    Return

                End If

                Dim reason As String = Nothing
                Dim changed = Merge(record, subjectSource, False, False, Nothing, reason)

                Took(record, subjectSource, changed IsNot Nothing, reason)

                If changed IsNot Nothing Then Publish(changed)

            End SyncLock

        End Sub

        ''' <summary>
        ''' Counts an unreadable poll response - §9.4: it counts as discarded, never stored.
        ''' </summary>
        Friend Sub Unreadable(reason As String)

            ' Only counters and the write log are touched here, so no lock is taken. InterfaceName
            ' takes it itself.
            m_Counters.AlarmRecordReceived()
            m_Counters.AlarmRecordDiscarded()

            If m_WriteLog.TransactionsOn Then m_WriteLog.Transaction(InterfaceName, "an alarm record could not be read, " & reason & ": discarded")

        End Sub

        ''' <summary>The interface name the tracking tags carry.</summary>
        Private ReadOnly Property InterfaceName As String
            Get
                SyncLock m_Lock
                    Return m_Mapping.InterfaceName
                End SyncLock
            End Get
        End Property

        ''' <summary>Counts a read record taken in or discarded and logs its transaction - §11.3.</summary>
        Private Sub Took(record As ObixAlarmRecord, subjectSource As String, taken As Boolean, reason As String)

            If taken Then

                m_Counters.AlarmRecordTaken()

            Else

                m_Counters.AlarmRecordDiscarded()

            End If

            If m_WriteLog.TransactionsOn Then

                Dim source = SourceOf(record, subjectSource)

                ' Took runs under m_Lock, so m_Mapping is read directly.
                m_WriteLog.Transaction(m_Mapping.InterfaceName,
                    "alarm record " & KeyOf(record, source) & " from " & source & If(taken, ": taken", ": discarded, " & reason))

            End If

        End Sub

        ''' <summary>Logs one acknowledgment transaction - §12: disposition, record, user.</summary>
        Friend Sub LogAck(alarmId As String, key As String, user As String, ending As String)

            If m_WriteLog.TransactionsOn Then m_WriteLog.Transaction(InterfaceName, "ack of " & alarmId & " record " & key & " by " & user & ": " & ending)

        End Sub

        ''' <summary>Drops one acknowledgment - §12: counted and logged.</summary>
        Private Sub Dropped(alarmId As String, key As String, user As String, reason As String)

            m_Counters.AckDropped()

            LogAck(alarmId, key, user, "dropped, " & reason)

        End Sub

        ''' <summary>
        ''' Starts a boot reconciliation - §7.4.
        ''' </summary>
        Friend Sub BeginReconcile()

            SyncLock m_Lock

                m_Mark += 1
                m_Reconciling = True

            End SyncLock

        End Sub

        ''' <summary>
        ''' Merges an alarm query response window into the model - §7.4.
        ''' </summary>
        ''' <param name="records">The window's records.</param>
        ''' <param name="subjectSource">The oBIX device path the alarms belong to.</param>
        ''' <param name="complete">True when the read of this node's alarm instances completed - the window covers every record the server has now.</param>
        ''' <param name="windowStart">The start of the window - an open record older than it is spared.</param>
        ''' <param name="now">The time any finish of an alarm is stamped with.</param>
        Friend Sub Reconcile(records As IEnumerable(Of ObixAlarmRecord), subjectSource As String, complete As Boolean, windowStart As DateTimeOffset, now As DateTimeOffset)

            ArgumentNullException.ThrowIfNull(records, NameOf(records))
            ArgumentException.ThrowIfNullOrEmpty(subjectSource, NameOf(subjectSource))

            SyncLock m_Lock

                If m_Closed Then

                    For Each record In records

                        m_Counters.AlarmRecordReceived()
                        Took(record, subjectSource, False, StoppedReason)

                    Next

                    Return

                End If

                ' The finished records taken in since the last answer to this source
                ' carry a Record_Time newer than the window to be told of the clears.
                Dim since = m_LastRecordTime
                ' since is read before this window is merged. Merge advances m_LastRecordTime, so
                ' reading it afterwards would make every closed record in the window look already
                ' seen.
                Dim firstQuery = Not m_Reconciled

                Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
                Dim changed As New HashSet(Of Merged)
                Dim anyRecord As Boolean

                For Each record In records

                    anyRecord = True

                    m_Counters.AlarmRecordReceived()
                    seen.Add(KeyOf(record, SourceOf(record, subjectSource)))

                    Dim reason As String = Nothing
                    Dim alarm = Merge(record, subjectSource, True, firstQuery, since, reason)

                    Took(record, subjectSource, alarm IsNot Nothing, reason)

                    If alarm IsNot Nothing Then changed.Add(alarm)

                Next

                ' §7.4: a clear while down, an instance the server pruned, or an
                ' acknowledgment lost with the engine - an alarm open here is over
                ' once the read completes and no longer answered.
                If complete Then

                    For Each alarm In m_Alarms.Values

                        ' ToArray takes a snapshot, because Take removes from Records during the
                        ' loop. Publishing waits until after both loops, because Publish can
                        ' remove alarms from m_Alarms.
                        For Each entry In alarm.Records.ToArray

                            ' Records stamped before windowStart lie outside what the window could
                            ' return, so their absence proves nothing and they stay.
                            If Not seen.Contains(entry.Key) AndAlso Not (entry.Value.Record.Timestamp < windowStart) Then

                                ' A record kept by a live record during this
                                ' reconciliation is spared.
                                If Not m_Reconciling OrElse entry.Value.Mark <> m_Mark Then

                                    alarm.Take(entry.Key)
                                    m_RecordCount -= 1

                                    ' The finish carries the record's own timestamp, so a late
                                    ' copy of the same record is dropped but a newer instance
                                    ' under the key reopens it.
                                    Finish(entry.Key, entry.Value.Record.Timestamp)

                                    ' A record that cannot be acknowledged at the source holds the
                                    ' alarm for an acknowledgment in the engine.
                                    If Not entry.Value.Record.CanAck Then alarm.Held = True

                                    alarm.ChangeTime = Later(alarm.ChangeTime, now)

                                    changed.Add(alarm)

                                End If

                            End If

                        Next

                    Next

                End If

                For Each alarm In changed

                    Publish(alarm)

                Next

                ' An empty, incomplete window leaves m_Reconciled false, so the next query is
                ' still treated as the first read.
                If complete OrElse anyRecord Then m_Reconciled = True

                ' Marks are compared only in the first Reconcile after BeginReconcile. Later
                ' windows clear without sparing.
                m_Reconciling = False

            End SyncLock

        End Sub

        ''' <summary>
        ''' Records that an operator acknowledged an alarm in the engine - §8.
        ''' </summary>
        ''' <param name="alarmId">The alarm ID.</param>
        Friend Sub AckInOas(alarmId As String)
            AckInOas(alarmId, "", False)
        End Sub

        ''' <summary>
        ''' Records that an operator acknowledged an alarm in the engine, and queues
        ''' the delivery of the acknowledgment to the source - §6.5 and §8.
        ''' </summary>
        ''' <param name="alarmId">The alarm ID.</param>
        ''' <param name="user">The operator's user name, for the source's audit trail.</param>
        ''' <param name="ackRemote">True when the acknowledgment is to be delivered to the source.</param>
        ''' <returns>True when open records at the source were queued for acknowledgment.</returns>
        Friend Function AckInOas(alarmId As String, user As String, ackRemote As Boolean) As Boolean

            SyncLock m_Lock

                If m_Closed Then Return False

                Dim alarm As Merged = Nothing
                If Not m_Alarms.TryGetValue(alarmId, alarm) Then Return False

                ' An acknowledgment in the engine releases the hold and forgets every
                ' unacknowledged AlarmTime, even when the source is not told.
                alarm.AckedInOas = True
                alarm.Held = False
                alarm.UnackedTimes.Clear()

                ' An alarm with no kept records is removed here at once. The loop below then finds
                ' nothing to queue.
                If alarm.Records.Count = 0 Then m_Alarms.Remove(alarmId)

                If Not ackRemote Then Return False

                Dim queuedAny As Boolean

                For Each entry In alarm.Records

                    If Ackable(entry.Value.Record) Then

                        Dim pending As PendingAck = Nothing
                        If Not m_PendingAcks.TryGetValue(alarmId, pending) Then

                            pending = New PendingAck()
                            m_PendingAcks.Add(alarmId, pending)

                        End If

                        ' The latest operator to acknowledge becomes the user sent for every
                        ' queued record of the alarm.
                        pending.User = If(user, "")

                        ' A key already queued is neither counted nor logged again, but still
                        ' makes the call return True.
                        If pending.Keys.Add(entry.Key) Then

                            m_Counters.AckQueued()
                            LogAck(alarmId, entry.Key, pending.User, "queued")

                        End If

                        queuedAny = True

                    End If

                Next

                Return queuedAny

            End SyncLock

        End Function

        ''' <summary>
        ''' Takes the acknowledgments to send this cycle, each naming the open record
        ''' it closes.
        ''' </summary>
        Friend Function TakeAcks() As IReadOnlyList(Of ObixAckItem)

            Dim items As New List(Of ObixAckItem)

            SyncLock m_Lock

                For Each pending In m_PendingAcks

                    Dim alarm As Merged = Nothing
                    m_Alarms.TryGetValue(pending.Key, alarm)

                    For Each key In pending.Value.Keys

                        Dim entry As Kept = Nothing
                        ' Each queued key is checked again against the current records. One whose
                        ' alarm, record or ackable state has gone is counted as dropped, not sent.
                        If alarm Is Nothing OrElse Not alarm.Records.TryGetValue(key, entry) OrElse Not Ackable(entry.Record) Then

                            ' The record ended or was acknowledged since.
                            Dropped(pending.Key, key, pending.Value.User, "the record ended or was acked since")

                        Else

                            items.Add(New ObixAckItem(pending.Key, key, entry.Record, pending.Value.User, alarm.Source))

                        End If

                    Next

                Next

                ' Every queued acknowledgment leaves the queue. The caller must hand failed ones
                ' to PutBack, or they are lost.
                m_PendingAcks.Clear()

            End SyncLock

            Return items

        End Function

        ''' <summary>Puts back the acknowledgments of a failed write.</summary>
        ''' <param name="items">The acknowledgments.</param>
        Friend Sub PutBack(items As IEnumerable(Of ObixAckItem))

            ArgumentNullException.ThrowIfNull(items, NameOf(items))

            SyncLock m_Lock

                For Each item In items

                    If m_Closed Then

                        Dropped(item.AlarmId, item.Key, item.User, StoppedReason)
                        Continue For

                    End If

                    Dim pending As PendingAck = Nothing
                    If Not m_PendingAcks.TryGetValue(item.AlarmId, pending) Then

                        ' A key put back under an alarm that was re-acknowledged meanwhile keeps
                        ' the newer user.
                        pending = New PendingAck With {.User = item.User}
                        m_PendingAcks.Add(item.AlarmId, pending)

                    End If

                    ' When a fresh acknowledgment already queued the key, the put-back copy is
                    ' counted dropped. The record is still sent once.
                    If Not pending.Keys.Add(item.Key) Then Dropped(item.AlarmId, item.Key, item.User, "it was queued again")

                Next

            End SyncLock

        End Sub

        ''' <summary>
        ''' True when the alarm is posted as not acknowledged.
        ''' </summary>
        ''' <param name="alarmId">The alarm ID.</param>
        ''' <param name="alarmTime">The AlarmTime to look up among the unacknowledged times, or Nothing for the last posted state.</param>
        Friend Function HoldsUnacked(alarmId As String, alarmTime As DateTimeOffset?) As Boolean

            SyncLock m_Lock

                Dim alarm As Merged = Nothing
                If m_Closed OrElse Not m_Alarms.TryGetValue(alarmId, alarm) OrElse alarm.Last Is Nothing Then Return False

                ' With a time given, only the bounded set of unacked AlarmTimes is consulted.
                ' Without one, only the last posted state is.
                If alarmTime.HasValue Then Return alarm.UnackedTimes.Contains(alarmTime.Value)

                Return Not alarm.Last.Acked

            End SyncLock

        End Function

        ''' <summary>The count of acknowledgments queued, the oBIX driver total.</summary>
        Friend ReadOnly Property PendingAckCount As Integer
            Get
                SyncLock m_Lock
                    ' This is the number of record keys queued, not of alarms.
                    Return m_PendingAcks.Values.Sum(Function(p) p.Keys.Count)
                End SyncLock
            End Get
        End Property

        ''' <summary>A record that can be acknowledged and is not yet acknowledged within oBIX.</summary>
        Private Shared Function Ackable(record As ObixAlarmRecord) As Boolean
            Return record.CanAck AndAlso record.AckTimestamp Is Nothing
        End Function

        ''' <summary>
        ''' Moves every alarm to inactive, acknowledged - the Clear State command, §9.4.1.
        ''' </summary>
        ''' <param name="now">The time the clears are stamped with.</param>
        Friend Sub ClearAll(now As DateTimeOffset)

            SyncLock m_Lock

                If m_Closed Then Return

                For Each alarm In m_Alarms.Values

                    Dim post = Compose(alarm)

                    post.Active = False
                    post.Acked = True
                    ' Later keeps the clear from stamping a change time before the alarm's last
                    ' change.
                    post.ChangeTime = Later(alarm.ChangeTime, now)

                    PostAlarm(post)

                Next

                ' An acknowledgment queued at the source dies with the clear - the
                ' records it named are gone.
                For Each pending In m_PendingAcks
                    For Each key In pending.Value.Keys
                        Dropped(pending.Key, key, pending.Value.User, "the alarms were cleared")
                    Next
                Next

                m_Alarms.Clear()
                m_Latest.Clear()
                m_LatestOrder.Clear()
                m_RecordVersion += 1
                m_PendingAcks.Clear()

                m_Finished.Clear()
                m_FinishedOrder.Clear()
                m_FinishedFloor = Nothing

                m_RecordCount = 0
                m_FullLogged = False
                m_LastRecordTime = Nothing

                ' After a clear the next query counts as the first read again. m_Mark is not
                ' reset, so old marks never match a later pass.
                m_Reconciled = False
                m_Reconciling = False

            End SyncLock

        End Sub

        ''' <summary>
        ''' Closes the tracker at shutdown - §6 and §9.1.5.
        ''' </summary>
        ''' <param name="now">The time the clears are stamped with.</param>
        Friend Sub Close(now As DateTimeOffset)

            SyncLock m_Lock

                ' Close takes the lock ClearAll takes again, which Monitor allows on the same
                ' thread. A second Close posts nothing, because ClearAll returns once closed.
                ClearAll(now)
                m_Closed = True

            End SyncLock

        End Sub

        ''' <summary>Merges a record into the model - §6.6. Returns Nothing, with the reason, when the record is discarded.</summary>
        Private Function Merge(record As ObixAlarmRecord, subjectSource As String, fromQuery As Boolean, firstQuery As Boolean, since As DateTimeOffset?, ByRef reason As String) As Merged

            Dim source = SourceOf(record, subjectSource)
            Dim key = KeyOf(record, source)

            ' This advances before any discard, so Record_Time covers echoes, finished and dropped
            ' records too.
            If m_LastRecordTime Is Nothing OrElse record.Timestamp > m_LastRecordTime.Value Then m_LastRecordTime = record.Timestamp

            ' §6.3: a record stamped no newer than the finished record is forgotten.
            Dim finished As DateTimeOffset
            ' A record under a finished key is discarded unless it is strictly newer. A newer one
            ' removes the finish and may reopen the key.
            If m_Finished.TryGetValue(key, finished) Then

                If record.Timestamp <= finished Then

                    reason = "it is finished"

                    Return Nothing

                End If

                m_Finished.Remove(key)

            End If

            ' §7.4 echo loopback-drop: an alarm of this engine's own oBIX server.
            If m_Mapping.IsEcho(record) Then

                reason = "it is an alarm an oBIX interface of this engine merged, served back by this engine's own oBIX server"

                Return Nothing

            End If

            Dim alarmId = m_Mapping.AlarmId(source)
            Dim alarm As Merged = Nothing
            m_Alarms.TryGetValue(alarmId, alarm)

            Dim outstanding = IsOutstanding(record)
            ' Only records from a live poll taken during a reconciliation carry the current mark.
            ' Query records carry 0, which never equals a mark, because m_Mark is at least 1 once
            ' BeginReconcile has run. This lets the clear pass spare records a live poll
            ' confirmed.
            Dim mark = If(m_Reconciling AndAlso Not fromQuery, m_Mark, 0L)

            Dim existing As Kept = Nothing

            If alarm IsNot Nothing AndAlso alarm.Records.TryGetValue(key, existing) Then

                ' Out-of-sequence delivery is resolved by the record state (§6.6.3).
                If SteppedBack(existing.Record, record) Then

                    reason = "it is an older copy"

                    Return Nothing

                End If

                If outstanding Then

                    alarm.Put(key, New Kept(record, mark))

                Else

                    ' A kept record that is no longer outstanding leaves Records and the count,
                    ' and its finish blocks later copies.
                    alarm.Take(key)
                    m_RecordCount -= 1
                    Finish(key, record.Timestamp)

                    ' A close without an acknowledgment keeps the alarm until it is acknowledged
                    ' in the engine.
                    If record.AckTimestamp Is Nothing Then alarm.Held = True

                End If

                Note(alarm, record, key)

                Return alarm

            End If

            If Not outstanding Then

                ' A closed, unacked record first met in a query is dropped when it is no newer
                ' than the last record seen before the window, or on the very first query. Only
                ' closes newer than that are published as transients.
                Dim firstReadFinished = fromQuery AndAlso (firstQuery OrElse (since IsNot Nothing AndAlso record.Timestamp <= since.Value))

                If record.AckTimestamp IsNot Nothing OrElse firstReadFinished Then

                    Finish(key, record.Timestamp)

                    reason = If(record.AckTimestamp IsNot Nothing, "it is over and acked",
                        If(firstQuery, "it was over at the first read", "it was over and no newer than the last record seen"))

                    Return Nothing

                End If

                If m_FinishedFloor IsNot Nothing AndAlso record.Timestamp <= m_FinishedFloor.Value Then

                    reason = "it was over and no newer than the finished records forgotten"

                    Return Nothing

                End If

            End If

            If Full(alarm Is Nothing, outstanding) Then

                reason = "too many alarm records are outstanding"

                Return Nothing

            End If

            If alarm Is Nothing Then

                alarm = New Merged(alarmId, source)
                m_Alarms.Add(alarmId, alarm)

            End If

            ' A new record of an alarm acknowledged earlier is published as new.
            If alarm.AckedInOas OrElse (alarm.Last IsNot Nothing AndAlso alarm.Last.Acked) Then alarm.ForceNew = True
            ' This runs after ForceNew has captured the earlier acknowledgment. Left set,
            ' AckedInOas would make Compose report the new record as acked and let Publish remove
            ' the alarm.
            alarm.AckedInOas = False

            If outstanding Then

                alarm.Put(key, New Kept(record, mark))
                m_RecordCount += 1

            Else

                ' A closed record met for the first time is never kept in Records. Held keeps the
                ' alarm until it is acknowledged in the engine. Pulse makes Publish post the
                ' activation before the clear.
                Finish(key, record.Timestamp)
                alarm.Held = True
                alarm.Pulse = True

            End If

            Note(alarm, record, key)

            Return alarm

        End Function

        ''' <summary>
        ''' True when an incoming record is an older copy of the record already held - §6.6.3.
        ''' </summary>
        ''' <param name="held">The record already held.</param>
        ''' <param name="record">The incoming record.</param>
        Private Shared Function SteppedBack(held As ObixAlarmRecord, record As ObixAlarmRecord) As Boolean

            ' A copy is older when it is stamped earlier, has lost a normal time, or has lost an
            ' ack time. Any one of these is enough.
            If record.Timestamp < held.Timestamp Then Return True

            ' A copy from before the held record returned to normal.
            If held.NormalTimestamp IsNot Nothing AndAlso record.NormalTimestamp Is Nothing Then Return True

            Return held.AckTimestamp IsNot Nothing AndAlso record.AckTimestamp Is Nothing

        End Function

        ''' <summary>Keeps the latest record and latest change time of the merged alarm.</summary>
        Private Shared Sub Note(alarm As Merged, record As ObixAlarmRecord, key As String)

            ' The same key always replaces, so an update of the latest record is taken whatever
            ' its timestamp. On equal timestamps the ordinal-greater key wins, which keeps the
            ' choice independent of arrival order.
            If alarm.Latest Is Nothing OrElse key = alarm.LatestKey OrElse record.Timestamp > alarm.Latest.Timestamp OrElse
                (record.Timestamp = alarm.Latest.Timestamp AndAlso String.CompareOrdinal(key, alarm.LatestKey) > 0) Then

                alarm.Latest = record
                alarm.LatestKey = key

            End If

            ' A missing normal or ack time falls back to DateTimeOffset's default, the minimum
            ' value, so it never moves ChangeTime.
            alarm.ChangeTime = Later(alarm.ChangeTime, record.Timestamp)
            alarm.ChangeTime = Later(alarm.ChangeTime, If(record.NormalTimestamp, New DateTimeOffset))
            alarm.ChangeTime = Later(alarm.ChangeTime, If(record.AckTimestamp, New DateTimeOffset))

        End Sub

        ''' <summary>The later of two times.</summary>
        Private Shared Function Later(one As DateTimeOffset, other As DateTimeOffset) As DateTimeOffset
            Return If(other > one, other, one)
        End Function

        ''' <summary>Remembers a finished record - §6.3.</summary>
        Private Sub Finish(key As String, time As DateTimeOffset)

            ' A newer finish of the record replaces it, and a stale one changes nothing.
            Dim recorded As DateTimeOffset
            If m_Finished.TryGetValue(key, recorded) AndAlso recorded >= time Then Return

            m_Finished(key) = time
            m_FinishedOrder.Enqueue(New KeyValuePair(Of String, DateTimeOffset)(key, time))

            ' §6.3: at most MaxFinished are kept, but a finish no older than 60 seconds
            ' before the newest record taken in is spared up to MaxRecords.
            Dim floor = If(m_LastRecordTime, time).AddSeconds(-60)

            ' Worked example: with the newest record at 12:00:00 the floor is 11:59:00. The queue
            ' is trimmed to MaxFinished, but an oldest finish at 11:59:30 is spared until the
            ' queue passes MaxRecords.
            Do While m_FinishedOrder.Count > MaxFinished

                Dim oldest = m_FinishedOrder.Peek()
                Dim spared = oldest.Value >= floor

                If spared AndAlso m_FinishedOrder.Count <= MaxRecords Then Exit Do

                m_FinishedOrder.Dequeue()

                ' A finish queued more than once counts once - forget only the latest.
                Dim latest As DateTimeOffset
                ' The queue can hold several entries for one key after newer finishes. An entry is
                ' dropped from m_Finished only when it is the one still recorded, so a stale
                ' duplicate cannot forget a newer finish.
                If m_Finished.TryGetValue(oldest.Key, latest) AndAlso latest = oldest.Value Then

                    m_Finished.Remove(oldest.Key)

                    ' Forgetting a spared finish raises m_FinishedFloor to its time. Merge then
                    ' discards any closed record no newer than that floor, so a record whose
                    ' finish was forgotten is not taken in again as a new transient. The floor
                    ' only rises until ClearAll.
                    If spared Then
                        If m_FinishedFloor Is Nothing OrElse oldest.Value > m_FinishedFloor.Value Then m_FinishedFloor = oldest.Value
                    End If

                End If

            Loop

        End Sub

        ''' <summary>Decides whether a new alarm or record exceeds the record limit - §8, reported once when full.</summary>
        Private Function Full(newAlarm As Boolean, newRecord As Boolean) As Boolean

            ' Once both counts fall below the limit, the warning is re-armed. It is logged once
            ' per time the limit is reached.
            If m_RecordCount < MaxRecords AndAlso m_Alarms.Count < MaxRecords Then m_FullLogged = False

            ' AndAlso binds tighter than OrElse. This drops an outstanding record when the record
            ' count is at MaxRecords, or a record needing a new alarm when the alarm count is at
            ' MaxRecords, even if that record is closed.
            If Not (newRecord AndAlso m_RecordCount >= MaxRecords OrElse newAlarm AndAlso m_Alarms.Count >= MaxRecords) Then Return False

            m_DroppedRecords += 1

            If Not m_FullLogged Then

                m_FullLogged = True
                m_Log.Error("oBIX driver interface " & m_Mapping.InterfaceName & ": warning, " & MaxRecords.ToString(CultureInfo.InvariantCulture) & " alarm records are outstanding; new ones are dropped")

            End If

            Return True

        End Function

        ''' <summary>Composes the state to post of a merged alarm - §6.5.</summary>
        Private Function Compose(alarm As Merged) As ObixAlarmPost

            Dim latest = alarm.Latest

            ' With no kept records, the alarm is acked unless held, or when acked in the engine.
            ' With records, every kept record must carry an ack time and the alarm must not be
            ' held. Active counts only open records, so a stateless ack-capable record affects
            ' Acked but not Active.
            Return New ObixAlarmPost With {
                .AlarmID = alarm.AlarmId,
                .AlarmType = m_Mapping.AlarmType.ToString,
                .Group = m_Mapping.GroupOf(latest, alarm.Source),
                .Priority = m_Mapping.PriorityOf(latest),
                .Text = ObixAlarmMapping.TextOf(latest, alarm.Source),
                .Value = ObixAlarmMapping.ValueOf(latest),
                .Active = alarm.OpenRecords > 0,
                .Acked = If(alarm.Records.Count = 0, (Not alarm.Held) OrElse alarm.AckedInOas, alarm.UnackedRecords = 0 AndAlso Not alarm.Held),
                .AlarmTime = latest.Timestamp,
                .ChangeTime = alarm.ChangeTime,
                .Document = ObixAlarmMapping.DocumentOf(latest, alarm.Source),
                .TagName = m_Mapping.InterfaceName
            }

        End Function

        ''' <summary>Publishes a merged alarm, keeps the latest record of the source, and removes the alarm once it is over - §6.5.</summary>
        Private Sub Publish(alarm As Merged)

            Dim post = Compose(alarm)

            ' §6.4: a transient alarm carries both state transitions in one cycle.
            Dim forceNew = alarm.ForceNew

            If Not post.Active Then

                ' A transient, or an alarm first seen already inactive, gets a synthetic
                ' activation stamped at its AlarmTime so the alarm system sees the raise before
                ' the clear. ForceNew rides on the activation, and the clear that follows is
                ' deduplicated normally.
                If alarm.Pulse OrElse alarm.Last Is Nothing Then

                    Dim activation = post.Copy
                    activation.Active = True
                    activation.Acked = False
                    activation.ChangeTime = post.AlarmTime
                    activation.ForceNew = forceNew
                    forceNew = False

                    PostAlarm(activation)

                    Posted(alarm, activation)

                End If

            End If

            post.ForceNew = forceNew

            If forceNew OrElse alarm.Last Is Nothing OrElse Not post.SameAlarm(alarm.Last) Then

                PostAlarm(post)

                Posted(alarm, post)

            End If

            ' Last is set even when the post was deduplicated, so the next comparison is against
            ' the newest composed state.
            alarm.Last = post
            alarm.Pulse = False
            alarm.ForceNew = False

            ' The directory is updated before the alarm can be removed below, so a source keeps
            ' its latest record after its alarm ends.
            KeepLatest(alarm)

            ' Once no record is open and the alarm is not held, it is removed.
            If alarm.Records.Count = 0 AndAlso (Not alarm.Held OrElse alarm.AckedInOas) Then m_Alarms.Remove(alarm.AlarmId)

        End Sub

        ''' <summary>Keeps the posted state as the last one, and an unacknowledged one's AlarmTime.</summary>
        Private Shared Sub Posted(alarm As Merged, post As ObixAlarmPost)

            alarm.Last = post

            If post.Acked Then

                alarm.UnackedTimes.Clear()

                Return

            End If

            ' At MaxUnackedTimes the set starts over rather than evicting. After 64 unacked posts,
            ' HoldsUnacked answers false for the earlier times.
            If alarm.UnackedTimes.Count >= MaxUnackedTimes Then alarm.UnackedTimes.Clear()

            alarm.UnackedTimes.Add(post.AlarmTime)

        End Sub

        Private Sub PostAlarm(post As ObixAlarmPost)

            m_Sink.Post(post)
            m_Counters.AlarmPosted()

        End Sub

        ''' <summary>Keeps the latest record of a source in the record directory - §6.</summary>
        Private Sub KeepLatest(alarm As Merged)

            If alarm.Latest Is Nothing Then Return

            Dim node As LinkedListNode(Of SourceRecord) = Nothing
            If m_Latest.TryGetValue(alarm.Source, node) Then

                ' The record and its open record count unchanged, the directory is
                ' left as it is.
                Dim entry = node.Value
                ' With an unchanged record and open count, the version does not advance and the
                ' cached Json stays valid.
                If entry.ActiveCount = alarm.OpenRecords AndAlso (entry.Record Is alarm.Latest OrElse
                        ObixAlarmRecordTag.SameJson(entry.Record, alarm.Latest)) Then Return

                ' A changed entry moves to the end of the order.
                m_LatestOrder.Remove(node)

            End If

            ' A new SourceRecord starts with no Json, so RecordJson renders the changed entry
            ' afresh.
            m_Latest(alarm.Source) = m_LatestOrder.AddLast(New SourceRecord(alarm.Source, alarm.Latest, alarm.OpenRecords))

            ' Over the limit, the oldest source is dropped.
            If m_Latest.Count > MaxSources Then

                ' Changed entries move to the end, so the first node is the source changed longest
                ' ago.
                Dim oldest = m_LatestOrder.First
                m_LatestOrder.RemoveFirst()
                m_Latest.Remove(oldest.Value.Source)

            End If

            m_RecordVersion += 1

        End Sub

        ''' <summary>One source and its latest record, in the order of the record directory.</summary>
        Private NotInheritable Class SourceRecord

            ''' <summary>Creates the entry.</summary>
            ''' <param name="devicePath">The oBIX device path.</param>
            ''' <param name="latestRecord">The latest record.</param>
            ''' <param name="openCount">The open record count.</param>
            Friend Sub New(devicePath As String, latestRecord As ObixAlarmRecord, openCount As Integer)
                Me.Source = devicePath
                Me.Record = latestRecord
                Me.ActiveCount = openCount
            End Sub

            ''' <summary>The oBIX device path.</summary>
            Friend ReadOnly Property Source As String

            ''' <summary>The latest record.</summary>
            Friend ReadOnly Property Record As ObixAlarmRecord

            ''' <summary>The open record count of the source.</summary>
            Friend ReadOnly Property ActiveCount As Integer

            ''' <summary>The rendered tag value, while the record is unchanged.</summary>
            Friend Property Json As String

        End Class

    End Class

End Namespace
