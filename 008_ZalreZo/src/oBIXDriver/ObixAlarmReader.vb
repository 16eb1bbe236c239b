Imports System.Net.Http
Imports System.Threading
Imports ZalreZo.oBIXCore

Namespace oBIXDriver
	''' <summary>
	''' One oBIX alarm feed, opened by the session reader's tick when it is
	''' assigned and its subject exists.
	''' </summary>
	''' <remarks>
	''' The feed is the preferred way to learn of alarms, and the polled query is the
	''' fallback. The reader reconciles the alarm store against the query over the
	''' window. After that, the feed updates the store, or the polled query carries it.
	''' A query that fills a page raises the floor the next page starts from, so a
	''' record is never skipped. A query that cannot be read clears nothing and
	''' retries at the back-off the driver settings give. A feed answer is handed
	''' whole to the tracker.
	''' </remarks>
	Friend NotInheritable Class ObixAlarmReader
		Implements IObixFeedReader

		Friend Const WindowDays As Integer = 30 ' the period the query covers
		Friend Const MaxRecords As Integer = 100000 ' the reconcile's reach over one window, beyond any plant's live active alarm
		Friend Const PageRecords As Integer = MaxRecords \ 100 ' a page bounds one answer, so a hundred pages reach the cap
		Friend Const MaxPages As Integer = 200 ' the raised-floor chain already walks every record, this only bars a run-away loop
		Friend Const PollMs As Long = 5000 ' the fixed query interval
		Friend Const RereadMs As Long = 60000 ' how often a polling reader reconciles again
		Friend Const OverlapSeconds As Integer = 60 ' the polled query window opens this far before the last record

		Private ReadOnly m_Session As IObixTransport
		Private ReadOnly m_Lobby As ObixLobbyInfo
		Private ReadOnly m_Tracker As ObixAlarmTracker
		Private ReadOnly m_SubjectHref As String
		Private ReadOnly m_Watches As ObixWatchManager
		Private ReadOnly m_Clock As Func(Of Long)
		Private ReadOnly m_Now As Func(Of DateTimeOffset)
		Private ReadOnly m_RetryMs As Func(Of Long)
		Private ReadOnly m_Stop As CancellationTokenSource = New CancellationTokenSource()
		''' <summary>
		''' Continuations run asynchronously, so a waiter on the stop does not run inline inside the
		''' finish's Finally block.
		''' </summary>
		Private ReadOnly m_Ended As TaskCompletionSource(Of Boolean) = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
		Private ReadOnly m_Lock As New Object()
		' Readers queue the answers, and one loop off the tick drains them. The queue is read
		' and written under m_Lock only for the short enqueue and dequeue steps. The tracker
		' apply runs outside the lock, and the drain's one-at-a-time discipline keeps it
		' single-threaded.
		Private ReadOnly m_Feed As New Queue(Of ObixReadValue)
		Private m_Subject As ObixAlarmSubject
		Private m_Polling As Boolean
		Private m_FeedPlaced As Boolean
		''' <summary>
		''' Starting as owed makes the first cycle after the subject is found a reconcile.
		''' </summary>
		Private m_ReconcileDue As Boolean = True
		Private m_NextRead As Long = Long.MinValue
		Private m_NextReread As Long = Long.MinValue
		Private m_Running As Boolean
		Private m_Cycle As Task
		Private m_Draining As Boolean
		Private m_Drain As Task
		Private m_Stopped As Boolean
		Private m_LastError As String = ""
		Private m_RefusedLogged As Boolean

		Friend Sub New(session As IObixTransport, lobby As ObixLobbyInfo, tracker As ObixAlarmTracker, subjectHref As String, watches As ObixWatchManager, clock As Func(Of Long), now As Func(Of DateTimeOffset), retryMs As Func(Of Long))
			If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
			If lobby Is Nothing Then Throw New ArgumentNullException(NameOf(lobby))
			If tracker Is Nothing Then Throw New ArgumentNullException(NameOf(tracker))
			If clock Is Nothing Then Throw New ArgumentNullException(NameOf(clock))
			If now Is Nothing Then Throw New ArgumentNullException(NameOf(now))
			If retryMs Is Nothing Then Throw New ArgumentNullException(NameOf(retryMs))
			m_Session = session
			m_Lobby = lobby
			m_Tracker = tracker
			m_SubjectHref = subjectHref
			m_Watches = watches
			m_Clock = clock
			m_Now = now
			m_RetryMs = retryMs
		End Sub

		Friend ReadOnly Property Subject As ObixAlarmSubject
			Get
				SyncLock m_Lock
					Return m_Subject
				End SyncLock
			End Get
		End Property

		Friend Property Reconciled As Action

		Friend ReadOnly Property Polling As Boolean
			Get
				SyncLock m_Lock
					Return m_Polling
				End SyncLock
			End Get
		End Property

		''' <summary>
		''' Starts a cycle when one is due. It reports failure nowhere, because the cycle writes the trace.
		''' </summary>
		Friend Function TickAsync() As Task
			SyncLock m_Lock
				' The running flag keeps cycles from overlapping. The Long.MinValue start makes
				' the first tick due at once.
				If Volatile.Read(m_Stopped) OrElse m_Running OrElse m_Clock() < m_NextRead Then Return Task.CompletedTask
				' Once a subject exists on the live feed with no reconcile owed, the tick starts
				' nothing, because the feed carries the store.
				If m_Subject IsNot Nothing AndAlso Not m_Polling AndAlso Not m_ReconcileDue Then Return Task.CompletedTask
				m_Running = True
				m_Cycle = Task.Run(Function() CycleAsync())
				Return m_Cycle
			End SyncLock
		End Function

		Friend Function StopAsync() As Task
			Dim cycle As Task
			Dim drain As Task
			SyncLock m_Lock
				' A second stop returns the same completion.
				If Volatile.Read(m_Stopped) Then Return m_Ended.Task
				Volatile.Write(m_Stopped, True) ' so a queued answer no longer touches the store
				cycle = m_Cycle
				drain = m_Drain
			End SyncLock
			' Cancelling runs outside the lock.
			m_Stop.Cancel()
			' The finish is not awaited here. Callers wait on the ended task, which completes
			' after both the cycle and the drain are done.
			FinishAsync(cycle, drain)
			Return m_Ended.Task
		End Function

		''' <summary>
		''' Whether the tick should reconcile next. It clears the due request and takes the alarm records into account.
		''' </summary>
		Private Function TakeReconcile() As Boolean
			Dim stored As Boolean = m_Tracker.RecordCount > 0
			SyncLock m_Lock
				' A periodic re-read fires only for a polling reader that already holds records
				' and only after the re-read interval has passed.
				Dim reconcile As Boolean = m_ReconcileDue OrElse (m_Polling AndAlso stored AndAlso m_Clock() >= m_NextReread)
				' The due request is cleared whether or not this cycle reconciles.
				m_ReconcileDue = False
				Return reconcile
			End SyncLock
		End Function

		Private Sub PlaceFeed(subject As ObixAlarmSubject, windowStart As DateTimeOffset)
			Dim first As Boolean
			SyncLock m_Lock
				' The feed is placed at most once per reader and never for a polling one. Later
				' reconciles reuse it.
				first = Not m_Polling AndAlso Not m_FeedPlaced
				m_FeedPlaced = True
			End SyncLock
			If first Then m_Watches.SetFeed(subject.FeedUri, Filter("in", windowStart, Nothing, Nothing), Me)
		End Sub

		''' <summary>
		''' The polled query's start: the record floor less its re-delivery overlap, floored at the period.
		''' </summary>
		Private Function PollStart(now As DateTimeOffset) As DateTimeOffset
			Dim windowStart As DateTimeOffset = now.AddDays(-WindowDays)
			Dim last As DateTimeOffset? = m_Tracker.LastRecordTime
			If Not last.HasValue Then Return windowStart
			' A querier whose clock runs ahead of the appliance's must not push the
			' floor past now, where the filter is read as an empty list.
			Dim floor As DateTimeOffset = If(last.Value > now, now, last.Value).AddSeconds(-OverlapSeconds)
			' If the last record was an hour ago, the query opens 61 minutes back. If it is 40
			' days old, the query opens at the 30-day window start.
			Return If(floor < windowStart, windowStart, floor)
		End Function

		''' <summary>
		''' Builds the obix:AlarmFilter that gives a query its window and reach.
		''' </summary>
		Private Shared Function Filter(name As String, start As DateTimeOffset, until As DateTimeOffset?, limit As Integer?) As ObixObject
			Dim builder As New ObixObjectBuilder(ObixKind.Obj) With {.Name = name}
			builder.Is.Add("obix:AlarmFilter")
			builder.Children.Add(New ObixObjectBuilder(ObixKind.Abstime) With {.Name = "start", .Val = ObixWriteValueConverter.AbstimeText(start)}.Build())
			If until.HasValue Then builder.Children.Add(New ObixObjectBuilder(ObixKind.Abstime) With {.Name = "end", .Val = ObixWriteValueConverter.AbstimeText(until.Value)}.Build())
			' The limit is written in the invariant culture, so the digits carry no group
			' separators. A missing end or limit is left out of the filter.
			If limit.HasValue Then builder.Children.Add(New ObixObjectBuilder(ObixKind.Int) With {.Name = "limit", .Val = limit.Value.ToString(Globalization.CultureInfo.InvariantCulture)}.Build())
			Return builder.Build()
		End Function

		''' <summary>
		''' A feed answer. It is queued because it arrives inside the watch callback and
		''' must not work the tracker's store under the session lock.
		''' </summary>
		Private Sub FeedAnswered(value As ObixReadValue) Implements IObixFeedReader.FeedAnswered
			SyncLock m_Lock
				If Volatile.Read(m_Stopped) Then Return
				m_Feed.Enqueue(value)
				' A running drain picks up the new answer, so only one drain works the queue at a
				' time.
				If m_Draining Then Return
				m_Draining = True
				m_Drain = Task.Run(Sub() Drain())
			End SyncLock
		End Sub

		''' <summary>
		''' A gap in the feed. The next tick re-reads the query window to clear what lapsed.
		''' </summary>
		Private Sub FeedGap() Implements IObixFeedReader.FeedGap
			SyncLock m_Lock
				m_ReconcileDue = True
			End SyncLock
		End Sub

		''' <summary>
		''' The appliance carries no alarm feed. The reader drops to the polled query and
		''' states the reason the trace needs.
		''' </summary>
		Private Sub FeedRefused(reason As String) Implements IObixFeedReader.FeedRefused
			SyncLock m_Lock
				m_Polling = True
			End SyncLock
			Warn("feed", "the alarm feed is not used, " & reason & "; polling the alarm query instead")
		End Sub

		''' <summary>
		''' Applies each queued feed answer to the tracker, and a failed read goes only
		''' to the log. Each answer is applied under the subject that is current when it
		''' is dequeued.
		''' </summary>
		Private Sub Drain()
			Do
				Dim value As ObixReadValue
				Dim subject As ObixAlarmSubject
				SyncLock m_Lock
					' Once stopped, answers still queued are dropped.
					If Volatile.Read(m_Stopped) OrElse m_Feed.Count = 0 Then
						m_Draining = False
						Return
					End If
					value = m_Feed.Dequeue()
					' The subject is taken at dequeue time, as the drain's summary states.
					subject = m_Subject
				End SyncLock
				Try
					TakeFeed(value, subject)
				Catch ex As Exception
					Warn("feed", "the alarm feed could not be read: " & ex.Message)
				End Try
			Loop
		End Sub

		''' <summary>
		''' One answered feed. Each readable record is applied to the tracker, and an
		''' unreadable one is reported.
		''' </summary>
		Private Sub TakeFeed(value As ObixReadValue, subject As ObixAlarmSubject)
			For Each item In value.Addressed.Children
				If Volatile.Read(m_Stopped) Then Return
				Dim refusal As String = Nothing
				Dim record As ObixAlarmRecord = ObixAlarmRecord.Read(item, value.BaseUri, m_Lobby.LobbyUri, refusal)
				If record Is Nothing Then
					m_Tracker.Unreadable(refusal)
					RecordRefused(refusal)
				Else
					m_Tracker.Apply(record, subject.Source)
				End If
			Next
		End Sub

		''' <summary>
		''' Writes what the cycle's last query or reconcile came to: a failed read that
		''' names the failure and says the store was left alone, an incomplete read, or
		''' the cleared state, so a recovering read is heard once.
		''' </summary>
		Private Sub Note(read As QueryResult)
			If read.Failure IsNot Nothing Then
				Report("query", "the alarm query failed, " & read.Failure & "; nothing was cleared")
			ElseIf Not read.Complete Then
				Report("query", "the alarm query was cut short; nothing was cleared")
			Else
				Report("query", "")
			End If
		End Sub

		''' <summary>
		''' Writes a cycle state once, only when it differs from the last one reported.
		''' </summary>
		Private Sub Report(key As String, message As String)
			SyncLock m_Lock
				' The last message is shared by every key. An empty message clears it, so the next
				' failure is written again.
				If message = m_LastError Then Return
				m_LastError = message
			End SyncLock
			If message <> "" Then Warn(key, message)
		End Sub

		Private Sub RecordRefused(reason As String)
			SyncLock m_Lock
				' Only the first skipped record in the reader's lifetime is written.
				If m_RefusedLogged Then Return
				m_RefusedLogged = True
			End SyncLock
			Warn("record", "an alarm record was skipped, " & reason)
		End Sub

		Private Sub Warn(key As String, message As String)
			m_Tracker.WriteLog.Warn(m_Session.InterfaceName, "alarm" & "|" & key, message)
		End Sub

		' One query or reconcile. It holds the records, and it is complete when the
		' appliance finished over the floor. It holds the reported failure when the read
		' could not be taken.
		Friend NotInheritable Class QueryResult
			Public ReadOnly Records As New List(Of ObixAlarmRecord)
			Public Complete As Boolean
			Public Failure As String
			Public Skipped As Integer
			Public Source As String
		End Class

		Private Async Function FinishAsync(cycle As Task, drain As Task) As Task
			Try
				' WhenAll waits out both the cycle and the drain before the stop source is disposed.
				Await Task.WhenAll(If(cycle, Task.CompletedTask), If(drain, Task.CompletedTask)).ConfigureAwait(False)
			Catch ex As Exception
				Warn("reader", "the alarm reader failed: " & ex.GetBaseException().Message)
			Finally
				m_Stop.Dispose()
				m_Ended.TrySetResult(True)
			End Try
		End Function

		Private Async Function CycleAsync() As Task
			Dim ct As CancellationToken = m_Stop.Token
			Try
				Dim subject As ObixAlarmSubject
				SyncLock m_Lock
					subject = m_Subject
				End SyncLock
				If subject Is Nothing Then subject = Await FindAsync(ct).ConfigureAwait(False)
				If subject Is Nothing Then Return
				If TakeReconcile() Then
					Await ReconcileAsync(subject, ct).ConfigureAwait(False)
				Else
					Await PollAsync(subject, ct).ConfigureAwait(False)
				End If
			Catch ex As OperationCanceledException When ct.IsCancellationRequested
			Catch ex As Exception
				' The back-off never drops below the poll interval. A 2000 ms retry setting waits
				' 5000 ms, and a 30000 ms one waits 30000 ms.
				Dim wait As Long = Math.Max(PollMs, m_RetryMs.Invoke())
				SyncLock m_Lock
					' Any failed cycle owes a fresh reconcile, so the store is re-checked against
					' the window after recovery.
					m_ReconcileDue = True
					m_NextRead = m_Clock() + wait
				End SyncLock
				Report("reader", "the alarm reader failed: " & ex.Message)
			Finally
				SyncLock m_Lock
					' Clearing the flag in Finally lets the next tick start even after a failed or
					' cancelled cycle.
					m_Running = False
				End SyncLock
			End Try
		End Function

		Private Async Function FindAsync(ct As CancellationToken) As Task(Of ObixAlarmSubject)
			Dim found As ObixAlarmSubjectSearch = Await ObixAlarmSubject.FindAsync(m_Session, m_Lobby, m_SubjectHref, ct).ConfigureAwait(False)
			If found.Subject Is Nothing Then
				Dim wait As Long = If(found.RetryLater, Math.Max(PollMs, m_RetryMs.Invoke()), 0)
				SyncLock m_Lock
					' A subject that is absent for good sets the next read to Long.MaxValue, so
					' every later tick returns at once and the reader goes idle.
					m_NextRead = If(found.RetryLater, m_Clock() + wait, Long.MaxValue)
				End SyncLock
				Return Nothing
			End If
			SyncLock m_Lock
				m_Subject = found.Subject
				' Without a watch manager or a feed URI, the reader polls from the start.
				m_Polling = m_Watches Is Nothing OrElse found.Subject.FeedUri Is Nothing
			End SyncLock
			Return found.Subject
		End Function

		''' <summary>
		''' One reconcile cycle: the window's query, the store cleared behind the
		''' answer, and the feed placed over the same window.
		''' </summary>
		Private Async Function ReconcileAsync(subject As ObixAlarmSubject, ct As CancellationToken) As Task
			Dim now As DateTimeOffset = m_Now()
			Dim windowStart As DateTimeOffset = now.AddDays(-WindowDays)
			' The tracker hears of the reconcile before the feed is placed, so feed answers that
			' arrive while the query runs follow the begin.
			m_Tracker.BeginReconcile()
			PlaceFeed(subject, windowStart)
			Dim read As QueryResult = Await QueryAsync(subject, windowStart, Nothing, MaxRecords, True, ct).ConfigureAwait(False)
			' A stop during the query leaves the store untouched.
			If Volatile.Read(m_Stopped) Then Return
			' Complete goes with the records so the tracker knows whether the pass covered the
			' whole window.
			m_Tracker.Reconcile(read.Records, subject.Source, read.Complete, windowStart, m_Now())
			' Only a complete pass is announced.
			If read.Complete Then Reconciled?.Invoke()
			' A read that did not fail waits the fixed five seconds. A failed read backs
			' off at the retry interval and is owed again.
			Dim wait As Long = If(read.Failure Is Nothing, PollMs, Math.Max(PollMs, m_RetryMs.Invoke()))
			SyncLock m_Lock
				If read.Failure IsNot Nothing Then m_ReconcileDue = True
				m_NextRead = m_Clock() + wait
				' The re-read timer restarts after every reconcile, failed or not.
				m_NextReread = m_Clock() + RereadMs
			End SyncLock
			Note(read)
		End Function

		''' <summary>
		''' One polled query. Its records are applied to the tracker, and the next
		''' query follows after the five second interval, or after the retry back-off
		''' when the read failed.
		''' </summary>
		Private Async Function PollAsync(subject As ObixAlarmSubject, ct As CancellationToken) As Task
			Dim read As QueryResult = Await QueryAsync(subject, PollStart(m_Now()), Nothing, MaxRecords, True, ct).ConfigureAwait(False)
			' A failed read carries no records, so nothing is applied.
			For Each record In read.Records
				If Volatile.Read(m_Stopped) Then Return
				m_Tracker.Apply(record, subject.Source)
			Next
			Dim wait As Long = If(read.Failure Is Nothing, PollMs, Math.Max(PollMs, m_RetryMs.Invoke()))
			SyncLock m_Lock
				m_NextRead = m_Clock() + wait
			End SyncLock
			Note(read)
		End Function

		''' <summary>
		''' One query against the alarm subject, paged until the appliance is finished.
		''' </summary>
		''' <remarks>
		''' Each page opens where the last page's newest record sits. The record instant
		''' itself is re-read, so same-instant ties are not skipped. A page that comes
		''' back short of the limit, and whose count claims no more, is complete. So is
		''' an in-order page whose newest record passes the window end. A page out of
		''' order, or one that does not move the floor on, ends the query incomplete.
		''' </remarks>
		Private Async Function QueryAsync(subject As ObixAlarmSubject, first As DateTimeOffset, until As DateTimeOffset?, most As Integer, forTracker As Boolean, ct As CancellationToken) As Task(Of QueryResult)
			Dim result As New QueryResult()
			' Each page re-reads its floor instant, so the same record can come down twice. It is
			' kept once by its tracker key and does not count toward the cap.
			Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
			Dim pageStart As DateTimeOffset = first
			' The limit asks for one record past the reach so that an over-long answer shows
			' itself. With a browse limit of 50 the page limit is 51, and a 51st record trips the
			' cap. With the full reach of 100000 the page limit is the 1000-record page.
			Dim pageLimit As Integer = Math.Min(PageRecords, most + 1)
			For page As Integer = 1 To MaxPages
				Dim answer As ObixResponse = Await m_Session.AsideAsync(HttpMethod.Post, subject.QueryUri.AbsoluteUri, Filter(Nothing, pageStart, until, pageLimit), ct).ConfigureAwait(False)
				Dim data As ObixObject = If(answer.Succeeded, answer.Document?.Root?.Child("data"), Nothing)
				If data Is Nothing OrElse data.Kind <> ObixKind.List Then
					' A page that cannot be read drops what earlier pages took, so a failed query
					' hands back no records and Complete stays false.
					result.Records.Clear()
					result.Failure = If(answer.Succeeded, "the answer has no data list", ObixReplies.Describe(answer))
					Return result
				End If
				Dim dataBase As Uri = ObixReplies.BaseOf(answer)
				Dim newest As DateTimeOffset? = Nothing
				Dim complete As Boolean = True
				Dim capped As Boolean = False
				For Each item In data.Children
					Dim refusal As String = Nothing
					Dim record As ObixAlarmRecord = ObixAlarmRecord.Read(item, dataBase, m_Lobby.LobbyUri, refusal)
					If record Is Nothing Then
						result.Skipped += 1
						If forTracker Then m_Tracker.Unreadable(refusal)
						RecordRefused(refusal)
						Continue For
					End If
					' The newest instant moves even for a record past the window end or a repeat,
					' so the floor still advances over records that are not taken.
					If newest.HasValue AndAlso record.Timestamp < newest.Value Then complete = False
					If Not newest.HasValue OrElse record.Timestamp > newest.Value Then newest = record.Timestamp
					' A record past the window end is skipped. A record that lands exactly
					' on the end is still taken.
					If until.HasValue AndAlso record.Timestamp > until.Value Then Continue For
					' A repeat is skipped before the cap check, so it never ends the take.
					If Not seen.Add(ObixAlarmTracker.RecordKey(record, subject.Source)) Then Continue For
					' The cap stops the take before an over-long answer is fully read.
					' The records already taken survive, and the pass stays incomplete,
					' so the store-wide clearing is skipped.
					If result.Records.Count >= most Then
						capped = True
						Exit For
					End If
					result.Records.Add(record)
				Next
				Dim count As Integer = data.Children.Count
				' The document is present here, because the data list was found in it. The count
				' is optional.
				Dim dataCount As Long? = answer.Document.Root.Child("count")?.IntValue
				If capped Then Return result
				' A data list short of a full page, whose count claims no more, is complete.
				If count < pageLimit AndAlso (Not dataCount.HasValue OrElse dataCount.Value <= count) Then
					result.Complete = True
					Return result
				End If
				If until.HasValue Then
					If complete AndAlso newest.HasValue AndAlso newest.Value > until.Value Then
						result.Complete = True
						Return result
					End If
				End If
				' A full page whose records all share the floor instant gives newest = pageStart
				' and ends the query incomplete, since the next page would ask for the same floor
				' again.
				If Not complete OrElse Not newest.HasValue OrElse newest.Value <= pageStart Then Return result
				' The next page opens inclusive at the newest record instant. This keeps
				' the records that tie that instant but didn't fit. The seen set guards
				' against repeating what already came down.
				pageStart = newest.Value
			Next
			' Running out of pages returns what was taken, still incomplete.
			Return result
		End Function

		Friend Async Function BrowseAsync(start As DateTimeOffset, until As DateTimeOffset?, limit As Integer, ct As CancellationToken) As Task(Of QueryResult)
			' The limit must be at least one.
			If limit < 1 Then Throw New ArgumentOutOfRangeException(NameOf(limit))
			Dim current As ObixAlarmSubject = Me.Subject
			' With no subject yet, the answer carries only the failure and is incomplete.
			If current Is Nothing Then Return New QueryResult() With {.Failure = "no alarm subject was found yet"}
			Dim result As QueryResult = Await QueryAsync(current, start, until, limit, False, ct).ConfigureAwait(False)
			' Only a browse stamps the source on its result.
			result.Source = current.Source
			Return result
		End Function
	End Class
End Namespace
