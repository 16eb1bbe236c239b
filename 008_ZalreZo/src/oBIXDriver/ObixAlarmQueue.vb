Option Explicit On
Option Infer Off
Option Strict On

Imports System.Globalization

Namespace oBIXDriver

	'Keeps a subscription at the Engine to the alarm rows of the driver's interface and
	'hands acks made on those rows inward while notices are wanted. The first drain after
	'(re)subscribing is a baseline: its rows are mirrored, but no acks are taken from it.
	'After that, each row that turns acked is handed to the inbound ack handler once.
	'
	'Rows the driver has posted as acked are recorded here. When they show up unacked in
	'the collector, they are acked at the Engine rather than taken inbound. When notices
	'are no longer wanted and nothing lingers, everything is torn down.
	Friend NotInheritable Class ObixAlarmQueue

		'The default user named against an acknowledgement whose row records none.
		Friend Const DefaultUser As String = "OAS"

		'How long, in milliseconds, the subscription is kept after the last posted ack
		'once notices are no longer wanted. Also how often the posted acks are pruned.
		Friend Const LingerMs As Long = 5000

		''' <summary>
		''' This must equal the length of TimeFormat's output.
		''' </summary>
		Private Const TimeDigits As Integer = 17
		Private Const TimeFormat As String = "yyyyMMddHHmmssfff"
		Private Const GuidPrefix As String = "oBIXDriver_"

		Private ReadOnly m_Engine As ObixAlarmQueueEngine
		Private ReadOnly m_Acked As Action(Of String, String, DateTimeOffset?)
		Private ReadOnly m_Log As ObixSessionLog

		Private ReadOnly m_Gate As New Object

		'These are used only under m_Gate.
		Private ReadOnly m_Mirror As New ZalreZo.oBIXServer.ObixServerAlarmMirror
		Private ReadOnly m_Rows As New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
		Private ReadOnly m_Asked As New HashSet(Of String)(StringComparer.Ordinal)
		Private m_Guid As String = ""
		Private m_IdsCarryTime As Boolean
		Private m_Failing As Boolean

		'Rows this driver has posted as acked, each with the time of the post, that time's
		'digits, and the tick at which it was recorded. Removed by Prune or Close.
		Private ReadOnly m_PostedLock As New Object
		Private ReadOnly m_PostedAcked As New Dictionary(Of String, (Time As Date, Digits As String, Mark As Long))(StringComparer.Ordinal)
		Private m_LastActivity As Long = Long.MinValue
		''' <summary>
		''' This starts at zero, so the first prune waits until Ticks reaches LingerMs.
		''' </summary>
		Private m_LastPrune As Long

		Friend Sub New(ByVal engine As ObixAlarmQueueEngine, _
		 ByVal acked As Action(Of String, String, DateTimeOffset?), _
		 ByVal log As ObixSessionLog)
			MyBase.New()
			ArgumentNullException.ThrowIfNull(engine, "engine")
			ArgumentNullException.ThrowIfNull(acked, "acked")
			ArgumentNullException.ThrowIfNull(log, "log")
			m_Engine = engine
			m_Acked = acked
			m_Log = log
		End Sub

		'Whether a subscription is held at the Engine.
		Friend ReadOnly Property Subscribed As Boolean
			Get
				SyncLock m_Gate
					Return m_Guid.Length > 0
				End SyncLock
			End Get
		End Property

		'How many posted acks are recorded.
		Friend ReadOnly Property PostedAckedCount As Integer
			Get
				SyncLock m_PostedLock
					Return m_PostedAcked.Count
				End SyncLock
			End Get
		End Property

		'Records a row the driver has just posted as acked, with its alarm time. An earlier
		'time than the one already recorded for the row does not replace it. The tick of
		'the record is refreshed either way.
		Friend Sub PostedAcked(ByVal alarmId As String, ByVal alarmTime As Date)

			If String.IsNullOrEmpty(alarmId) Then
				Exit Sub
			End If

			Dim digits As String = alarmTime.ToString(TimeFormat, CultureInfo.InvariantCulture)
			Dim mark As Long = m_Engine.Ticks
			SyncLock m_PostedLock
				Dim prior As (Time As Date, Digits As String, Mark As Long) = Nothing
				If m_PostedAcked.TryGetValue(alarmId, prior) Then
					' An out-of-order earlier post keeps the later time and its digits together,
					' so they always describe the same instant.
					If prior.Time > alarmTime Then
						alarmTime = prior.Time
						digits = prior.Digits
					End If
				End If
				m_PostedAcked(alarmId) = (alarmTime, digits, mark)
				m_LastActivity = mark
			End SyncLock
		End Sub

		'One cycle of the driver tick. While notices are wanted, or while the subscription
		'still lingers, the collector is drained. Otherwise everything is closed. A failure
		'is logged once, until a drain succeeds.
		Friend Sub [Step](ByVal interfaceName As String, ByVal wanted As Boolean)
			SyncLock m_Gate
				Try
					If Not wanted AndAlso Not Lingering() Then
						Close()
					Else
						Drain(interfaceName)
						m_Failing = False
					End If
				Catch ex As Exception
					' Logged only on the first failure of a run, so a persistent fault does not
					' flood the log.
					If Not m_Failing Then
						m_Log.Error("oBIX driver interface " & interfaceName & ": warning, the alarm queue could not be read: " & ex.Message)
					End If
					m_Failing = True
				End Try
			End SyncLock
		End Sub

		'Driver shutdown: drains what the subscription still holds, then closes.
		Friend Sub Finish(ByVal interfaceName As String)
			SyncLock m_Gate
				Try
					If m_Guid.Length > 0 Then
						Drain(interfaceName)
					End If
				Catch ex As Exception
					m_Log.Error("oBIX driver interface " & interfaceName & ": warning, the alarm queue could not be read: " & ex.Message)
				End Try
				' Closed even when the final drain fails.
				Close()
			End SyncLock
		End Sub

		'Removes the subscription and forgets the mirror, the rows and the posted acks.
		Friend Sub Close()
			SyncLock m_Gate
				If m_Guid.Length > 0 Then
					Try
						m_Engine.Unsubscribe(m_Guid)
					Catch ex As Exception
						m_Log.Error("oBIX driver: warning, an alarm subscription could not be removed: " & ex.Message)
					End Try
				End If
				' Cleared even when Unsubscribe throws, so the next drain subscribes afresh.
				m_Guid = ""
				Forget()
				' m_PostedLock is only ever taken alone or inside m_Gate, never the other way
				' round.
				SyncLock m_PostedLock
					m_PostedAcked.Clear()
					m_LastActivity = Long.MinValue
				End SyncLock
			End SyncLock
		End Sub

		'Whether a subscription is held and an ack was posted or taken within the lingering
		'time.
		Private Function Lingering() As Boolean
			If m_Guid.Length = 0 Then
				Return False
			End If
			SyncLock m_PostedLock
				' The sentinel is tested first. Subtracting Long.MinValue would overflow.
				Return m_LastActivity <> Long.MinValue AndAlso m_Engine.Ticks - m_LastActivity < LingerMs
			End SyncLock
		End Function

		'Clears the mirror and the rows, so that the next drain is a baseline again.
		Private Sub Forget()
			m_Mirror.Reset()
			m_Rows.Clear()
			m_Asked.Clear()
		End Sub

		'Drains the collector into the mirror, (re)subscribing first when needed. Then it
		'hands newly acked rows inward and acks at the Engine the rows the driver has posted.
		Private Sub Drain(ByVal interfaceName As String)
			Dim timed As Boolean = m_Engine.IdsCarryTime
			' A change in IdsCarryTime changes how keys are formed, so the subscription is renewed
			' and the next drain becomes a baseline.
			If m_Guid.Length = 0 OrElse timed <> m_IdsCarryTime OrElse Not m_Engine.Subscribed(m_Guid) Then
				If m_Guid.Length = 0 Then
					' The existing name is reused when resubscribing.
					m_Guid = GuidPrefix & Guid.NewGuid.ToString
				End If
				m_IdsCarryTime = timed
				Forget()
				m_Engine.Subscribe(m_Guid)
				' Without a subscription nothing is drained. The next Step tries again.
				If Not m_Engine.Subscribed(m_Guid) Then
					Exit Sub
				End If
			End If

			' This is read before Apply, which may prime the mirror on this very drain.
			Dim primed As Boolean = m_Mirror.Primed
			m_Mirror.Apply(m_Engine.Drain(m_Guid), m_Engine.UtcTimes, m_Engine.Zone, Function(id As String) "")
			If m_Mirror.Primed Then

				Dim prefix As String = interfaceName & "_|_"
				Dim ours As List(Of ZalreZo.oBIXServer.ObixServerAlarm) = m_Mirror.Matching(Function(row As ZalreZo.oBIXServer.ObixServerAlarm) row.Id.StartsWith(prefix, StringComparison.Ordinal))

				'Acks are taken only when the mirror was already primed before this drain.
				'The baseline takes none.
				If primed Then
					' This runs before m_Asked is pruned below. A row acked at the Engine by this
					' queue therefore still counts as asked when it turns acked, and is not handed
					' back inward as a new ack.
					DeliverAcks(ours, timed)
				End If

				'Note the acked state of each row. Rows that are gone or now acked are no
				'longer counted as asked.
				m_Rows.Clear()
				' This is rebuilt only after DeliverAcks, which needs the previous drain's acked
				' state to tell which rows turned acked.
				For Each row As ZalreZo.oBIXServer.ObixServerAlarm In ours
					m_Rows(row.Id) = row.Acked
				Next
				m_Asked.RemoveWhere(Function(id As String)
										Dim acked As Boolean
										Return Not m_Rows.TryGetValue(id, acked) OrElse acked
									End Function)

				'Rows the driver has posted as acked are acked at the Engine.
				AckPosted(ours, timed)
			End If
		End Sub

		'Hands inward, once per merged key, each row that has turned acked since the last
		'drain and that no later row of the same alarm supersedes.
		Private Sub DeliverAcks(ByVal ours As List(Of ZalreZo.oBIXServer.ObixServerAlarm), ByVal timed As Boolean)
			Dim taken As HashSet(Of String) = Nothing
			For Each row As ZalreZo.oBIXServer.ObixServerAlarm In ours
				Dim acked As Boolean
				' A row that first appears already acked has no prior state in m_Rows, so it is
				' never taken.
				If row.Acked AndAlso m_Rows.TryGetValue(row.Id, acked) AndAlso Not acked AndAlso Not m_Asked.Contains(row.Id) Then
					Dim merged As String = MergedOf(row.Id, timed)
					If IsLive(row, merged, ours, timed) Then
						If taken Is Nothing Then
							taken = New HashSet(Of String)(StringComparer.Ordinal)
						End If
						' Several timed rows of one alarm share a merged key. Only the first of
						' them is handed inward per drain.
						If taken.Add(merged) Then
							Try
								' A failing handler is only logged. m_Rows still records the row
								' as acked, so it is not retried.
								m_Acked.Invoke(merged, If(String.IsNullOrEmpty(row.AckedUser), DefaultUser, row.AckedUser), row.AlarmTime)
							Catch ex As Exception
								m_Log.Error("oBIX driver: warning, an ack in OAS of " & merged & " could not be taken: " & ex.Message)
							End Try
						End If
					End If
				End If
			Next
		End Sub

		'The instant of a time the driver has posted. It is read as UTC when its Kind says
		'so, and otherwise according to the Engine's setting.
		Private Function EngineInstant(ByVal time As Date) As DateTimeOffset?
			' A local time is converted before being read as UTC. An unspecified Kind follows the
			' Engine's UtcTimes setting.
			Select Case time.Kind
				Case DateTimeKind.Utc
					Return ZalreZo.oBIXServer.ObixServerReading.InstantOf(time, True, m_Engine.Zone)
				Case DateTimeKind.Local
					Return ZalreZo.oBIXServer.ObixServerReading.InstantOf(time.ToUniversalTime, True, m_Engine.Zone)
				Case Else
					Return ZalreZo.oBIXServer.ObixServerReading.InstantOf(time, m_Engine.UtcTimes, m_Engine.Zone)
			End Select
		End Function

		'The key of a row. When ids carry time, the time digits are removed from its id.
		Friend Shared Function MergedOf(ByVal rowId As String, ByVal timed As Boolean) As String
			If Not timed Then
				Return rowId
			End If
			Return If(ZalreZo.oBIXServer.ObixServerEngine.WithoutTime(rowId), rowId)
		End Function

		'Whether a row stands. When ids carry time and the row is no longer active, another
		'row with the same key that is active or has a later id supersedes it.
		Private Shared Function IsLive(ByVal row As ZalreZo.oBIXServer.ObixServerAlarm, _
		 ByVal merged As String, _
		 ByVal ours As List(Of ZalreZo.oBIXServer.ObixServerAlarm), _
		 ByVal timed As Boolean) As Boolean

			If Not timed OrElse row.Active Then
				Return True
			End If
			For Each otherRow As ZalreZo.oBIXServer.ObixServerAlarm In ours
				If Not ReferenceEquals(otherRow, row) AndAlso _
				 String.Equals(MergedOf(otherRow.Id, True), merged, StringComparison.Ordinal) AndAlso _
				 (otherRow.Active OrElse String.CompareOrdinal(otherRow.Id, row.Id) > 0) Then
					Return False
				End If
			Next
			Return True
		End Function

		'Acks at the Engine the unacked rows that the driver has posted as acked. When ids
		'carry time, that is a row whose time digits are no later than the post's. Otherwise
		'it is a row whose alarm time is no later than the post's instant. The posted acks
		'are pruned as well.
		Private Sub AckPosted(ByVal ours As List(Of ZalreZo.oBIXServer.ObixServerAlarm), ByVal timed As Boolean)

			Dim ack As List(Of String) = Nothing
			Dim mark As Long = m_Engine.Ticks
			SyncLock m_PostedLock
				If m_PostedAcked.Count = 0 Then
					Exit Sub
				End If
				For Each row As ZalreZo.oBIXServer.ObixServerAlarm In ours
					If Not row.Acked AndAlso Not m_Asked.Contains(row.Id) Then

						'When ids carry time, the post is looked up by the id without its
						'time and compared by the time digits.
						Dim prior As (Time As Date, Digits As String, Mark As Long) = Nothing
						' When WithoutTime yields Nothing, the row falls to the untimed branch and
						' is matched by its full id.
						Dim postedId As String = If(timed, ZalreZo.oBIXServer.ObixServerEngine.WithoutTime(row.Id), Nothing)
						If postedId IsNot Nothing Then
							' Time digits are fixed-width, so ordinal order is time order. A row
							' whose trailing TimeDigits compare later than the post's digits
							' belongs to a newer occurrence and is left unacked.
							If Not m_PostedAcked.TryGetValue(postedId, prior) OrElse String.CompareOrdinal(row.Id.Substring(row.Id.Length - TimeDigits), prior.Digits) > 0 Then
								Continue For
							End If
						Else

							'Otherwise the post is looked up by the row's id and compared
							'by its instant at the Engine.
							If Not m_PostedAcked.TryGetValue(row.Id, prior) OrElse Not row.AlarmTime.HasValue Then
								Continue For
							End If
							Dim engineTime As DateTimeOffset? = EngineInstant(prior.Time)
							If Not engineTime.HasValue OrElse row.AlarmTime.Value > engineTime.Value Then
								Continue For
							End If
						End If
						If ack Is Nothing Then
							ack = New List(Of String)
						End If
						ack.Add(row.Id)
					End If
				Next

				' Only an actual ack at the Engine extends the lingering time.
				If ack IsNot Nothing Then
					m_LastActivity = mark
				End If
				Prune(ours, mark, timed)
			End SyncLock

			' Engine acks run after m_PostedLock is released, so PostedAcked is not held up by
			' them.
			If ack IsNot Nothing Then
				For Each id As String In ack
					' The id is marked asked before the call, so a failing ack is not repeated
					' while the row stays unacked.
					m_Asked.Add(id)
					Try
						m_Engine.Ack(id)
					Catch ex As Exception
						m_Log.Error("oBIX driver: warning, the alarm row " & id & " could not be acked: " & ex.Message)
					End Try
				Next
			End If
		End Sub

		'At most once per lingering time, removes the posted acks that were recorded longer
		'ago than that and whose key no unacked row carries.
		Private Sub Prune(ByVal ours As List(Of ZalreZo.oBIXServer.ObixServerAlarm), ByVal now As Long, ByVal timed As Boolean)

			If now - m_LastPrune < LingerMs Then
				Exit Sub
			End If
			m_LastPrune = now
			Dim live As New HashSet(Of String)(StringComparer.Ordinal)
			For Each row As ZalreZo.oBIXServer.ObixServerAlarm In ours
				If Not row.Acked Then
					live.Add(MergedOf(row.Id, timed))
				End If
			Next

			Dim dead As List(Of String) = Nothing
			For Each posted As KeyValuePair(Of String, (Time As Date, Digits As String, Mark As Long)) In m_PostedAcked
				' For example, a post recorded at mark 1000 can go at a prune with now 6000 or
				' later, and only if no unacked row carries its key.
				If now - posted.Value.Mark >= LingerMs AndAlso Not live.Contains(posted.Key) Then
					If dead Is Nothing Then
						dead = New List(Of String)
					End If
					dead.Add(posted.Key)
				End If
			Next
			If dead IsNot Nothing Then
				For Each id As String In dead
					m_PostedAcked.Remove(id)
				Next
			End If
		End Sub

	End Class

End Namespace
