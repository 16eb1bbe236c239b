' Polls oBIX points for named tags, grouping each distinct href under a rate group keyed by
' polling period in milliseconds, with tags sharing one href sharing one read. TickAsync is called
' from outside; it starts one cycle per due group, and each cycle tries batch POSTs first and
' falls back to individual GETs. m_Lock guards the group and tag maps, the Running, Fresh,
' NeedsRead and LastError flags, and the batch switch, while network calls and callbacks run
' outside it. Values go to the onValue callback and problems to onBad. ShutdownAsync stops new
' cycles, cancels and awaits running ones, then clears the maps.
Option Strict On
Option Explicit On

Imports System.Threading
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

	Friend NotInheritable Class ObixPollReader
		Implements IObixReader

		Friend Const UriContract As String = "obix:uri"

		''' <summary>
		''' Shared by every cycle through m_GetGate, so at most two single-href GETs run at once
		''' across all rate groups.
		''' </summary>
		Private Const MaxGetsInFlight As Integer = 2

		Private ReadOnly m_Session As IObixTransport
		Private ReadOnly m_Lobby As ObixLobbyInfo
		Private ReadOnly m_Settings As ObixReadSettings
		Private ReadOnly m_Clock As System.Func(Of Long)
		Private ReadOnly m_OnValue As System.Func(Of ObixReadValue, Task)
		Private ReadOnly m_OnBad As System.Action(Of IReadOnlyList(Of String), String)
		Private ReadOnly m_Lock As New Object
		Private ReadOnly m_Groups As New Dictionary(Of Long, RateGroup)
		Private ReadOnly m_Tags As New Dictionary(Of String, TagPlace)
		Private ReadOnly m_Cycles As New List(Of Task)
		Private ReadOnly m_Stop As New CancellationTokenSource
		Private ReadOnly m_Counters As ObixDriverCounters
		Private ReadOnly m_GetGate As New SemaphoreSlim(MaxGetsInFlight, MaxGetsInFlight)
		Private m_UseBatch As Boolean
		Private m_Stopped As Boolean
		Private m_Skipped As Long

		''' <summary>
		''' An explicit GET mode always wins. Watch or Batch falls back with a logged warning when
		''' the lobby lacks that service. Any other mode takes the automatic choice, which prefers
		''' watch, then batch, then GET.
		''' </summary>
		Friend Shared Function Choose(mode As ClassFENREVELProperties.oBIXReadModes, lobby As ObixLobbyInfo, session As IObixTransport) As ObixReadPath
			Dim hasWatch As Boolean = lobby.WatchServiceUri IsNot Nothing
			Dim hasBatch As Boolean = lobby.BatchUri IsNot Nothing
			Dim automatic As ObixReadPath = If(hasWatch, ObixReadPath.Watch, If(hasBatch, ObixReadPath.Batch, ObixReadPath.[Get]))
			Dim serviceName As String = Nothing
			Select Case mode
				Case ClassFENREVELProperties.oBIXReadModes.[Get]
					Return ObixReadPath.[Get]
				Case ClassFENREVELProperties.oBIXReadModes.Watch
					If hasWatch Then Return ObixReadPath.Watch
					serviceName = "watch service"
				Case ClassFENREVELProperties.oBIXReadModes.Batch
					If hasBatch Then Return ObixReadPath.Batch
					serviceName = "batch service"
				Case Else
					Return automatic
			End Select
			session.Log.[Error]("oBIX driver interface " & session.InterfaceName & ": warning, oBIX_ReadMode is " & mode.ToString() & " but the server has no " & serviceName & ", reading by " & automatic.ToString())
			Return automatic
		End Function

		Friend Sub New(session As IObixTransport, lobby As ObixLobbyInfo, settings As ObixReadSettings, clock As System.Func(Of Long), useBatch As Boolean, onValue As System.Func(Of ObixReadValue, Task), onBad As System.Action(Of IReadOnlyList(Of String), String), Optional counters As ObixDriverCounters = Nothing)
			ArgumentNullException.ThrowIfNull(session, "session")
			ArgumentNullException.ThrowIfNull(lobby, "lobby")
			ArgumentNullException.ThrowIfNull(settings, "settings")
			ArgumentNullException.ThrowIfNull(clock, "clock")
			ArgumentNullException.ThrowIfNull(onValue, "onValue")
			ArgumentNullException.ThrowIfNull(onBad, "onBad")
			m_Session = session
			m_Lobby = lobby
			m_Settings = settings
			m_Clock = clock
			' Batch reads need both the caller's wish and a batch URI in the lobby; Refuse can
			' later turn this off but nothing turns it back on.
			m_UseBatch = useBatch AndAlso lobby.BatchUri IsNot Nothing
			m_OnValue = onValue
			m_OnBad = onBad
			m_Counters = If(counters, New ObixDriverCounters)
		End Sub

		Friend ReadOnly Property UsesBatch As Boolean
			Get
				SyncLock m_Lock
					Return m_UseBatch
				End SyncLock
			End Get
		End Property

		Friend ReadOnly Property SkippedPolls As Long
			Get
				SyncLock m_Lock
					Return m_Skipped
				End SyncLock
			End Get
		End Property

		Friend ReadOnly Property Discarded As Long
			Get
				Return m_Counters.ValuesDiscarded
			End Get
		End Property

		Friend Sub SetTag(tag As String, href As String, rateSeconds As Double)
			ArgumentNullException.ThrowIfNull(tag, "tag")
			' Written as negated comparisons so NaN fails too, since NaN > 0 is False.
			If Not (rateSeconds > 0) OrElse Not (rateSeconds <= Integer.MaxValue) Then
				Throw New ArgumentOutOfRangeException("rateSeconds", rateSeconds, "A polled tag needs a polling rate.")
			End If
			' Rounded up to whole milliseconds, e.g. 2.5 s gives 2500 and 0.0015 s gives 2.
			Dim rate As Long = CLng(Math.Ceiling(rateSeconds * 1000))
			Dim uri As System.Uri = Nothing
			' The href is resolved before taking the lock, and a refusal is reported only after
			' the lock is released, so the onBad callback never runs under m_Lock.
			Dim problem As String = Me.Refusal(href, uri)
			SyncLock m_Lock
				If m_Stopped Then Return
				If problem IsNot Nothing Then
					Detach(tag)
				Else
					Dim key As String = ObixReplies.KeyOf(uri)
					Dim place As TagPlace = Nothing
					If m_Tags.TryGetValue(tag, place) Then
						' Same rate and same resolved point means nothing changes, so no extra
						' read is queued.
						If place.Group.RateMs = rate AndAlso place.Item.Key = key Then Return
						Detach(tag)
					End If
					Attach(tag, uri, key, rate)
				End If
			End SyncLock
			If problem IsNot Nothing Then ReportBad({tag}, problem)
		End Sub

		Private Sub IObixReader_SetTag(tag As String, href As String, rateSeconds As Double) Implements IObixReader.SetTag
			Me.SetTag(tag, href, rateSeconds)
		End Sub

		Friend Sub RemoveTag(tag As String)
			ArgumentNullException.ThrowIfNull(tag, "tag")
			SyncLock m_Lock
				If Not m_Stopped Then
					Detach(tag)
				End If
			End SyncLock
		End Sub

		Private Sub IObixReader_RemoveTag(tag As String) Implements IObixReader.RemoveTag
			Me.RemoveTag(tag)
		End Sub

		Friend Function TickAsync() As Task
			Dim cycles As New List(Of Task)
			SyncLock m_Lock
				If m_Stopped Then Return Task.CompletedTask
				' Finished cycles are pruned here so m_Cycles only holds work ShutdownAsync may
				' still have to await.
				m_Cycles.RemoveAll(Function(c As Task) c.IsCompleted)
				Dim now As Long = m_Clock()
				For Each g As RateGroup In m_Groups.Values
					Dim isDue As Boolean = now >= g.NextDue
					If isDue Then
						' Skips whole missed periods instead of catching up. For example, with
						' RateMs 1000, NextDue 5000 and now 7300, the step is 1000 * (2300 \ 1000
						' + 1) = 3000, so NextDue becomes 8000.
						g.NextDue += g.RateMs * ((now - g.NextDue) \ g.RateMs + 1)
					End If
					If g.Running Then
						' A due period that finds the previous cycle still running is counted as
						' skipped rather than queued.
						If isDue Then m_Skipped += 1L
					ElseIf isDue OrElse g.Fresh Then
						g.Fresh = False
						' A group that is only Fresh reads just the items flagged NeedsRead, i.e.
						' newly attached ones, without waiting for its period.
						Dim due As List(Of PolledHref) = g.Items.Values.Where(Function(i As PolledHref) isDue OrElse i.NeedsRead).ToList()
						If due.Count <> 0 Then
							For Each i As PolledHref In due
								' Flags are cleared and Running is set under the lock before the
								' cycle starts, so a concurrent tick cannot start the same group
								' twice.
								i.NeedsRead = False
							Next
							g.Running = True
							cycles.Add(Task.Run(Function() CycleAsync(g, due)))
						End If
					End If
				Next
				m_Cycles.AddRange(cycles)
			End SyncLock
			' Only this tick's cycles are awaited; cycles from earlier ticks that are still
			' running are not part of the returned task.
			Return Task.WhenAll(cycles)
		End Function

		Private Function IObixReader_TickAsync() As Task Implements IObixReader.TickAsync
			Return Me.TickAsync()
		End Function

		Friend Function ReadOnceAsync(reads As IEnumerable(Of System.Collections.Generic.KeyValuePair(Of String, String))) As Task
			' A throwaway group that is never put in m_Groups; Deliver and TagsOf look items up in
			' this group, so values still reach the requested tags.
			Dim group As New RateGroup(0, 0) With {.Name = "a Device Read"}
			For Each r As System.Collections.Generic.KeyValuePair(Of String, String) In reads
				Dim uri As System.Uri = Nothing
				Dim problem As String = Me.Refusal(r.Value, uri)
				If problem IsNot Nothing Then
					ReportBad({r.Key}, problem)
					Continue For
				End If
				Dim key As String = ObixReplies.KeyOf(uri)
				Dim item As PolledHref = Nothing
				' Several tags naming the same point share one item and one read.
				If Not group.Items.TryGetValue(key, item) Then
					item = New PolledHref(uri, key)
					group.Items.Add(key, item)
				End If
				item.Tags.Add(r.Key)
			Next
			If group.Items.Count = 0 Then Return Task.CompletedTask
			SyncLock m_Lock
				If m_Stopped Then Return Task.CompletedTask
				m_Cycles.RemoveAll(Function(c As Task) c.IsCompleted)
				Dim cycle As Task = Task.Run(Function() CycleAsync(group, group.Items.Values.ToList()))
				m_Cycles.Add(cycle)
				Return cycle
			End SyncLock
		End Function

		Friend Function AbandonAsync() As Task
			Return ShutdownAsync()
		End Function

		Private Function IObixReader_AbandonAsync() As Task Implements IObixReader.AbandonAsync
			Return Me.AbandonAsync()
		End Function

		Private Sub Attach(tag As String, uri As System.Uri, key As String, rateMs As Long)
			Dim group As RateGroup = Nothing
			If Not m_Groups.TryGetValue(rateMs, group) Then
				' A new group first falls due one full period from now; Fresh makes the next tick
				' read the new item sooner.
				group = New RateGroup(rateMs, m_Clock() + rateMs)
				m_Groups.Add(rateMs, group)
			End If
			Dim item As PolledHref = Nothing
			If Not group.Items.TryGetValue(key, item) Then
				item = New PolledHref(uri, key)
				group.Items.Add(key, item)
			End If
			item.NeedsRead = True
			item.Tags.Add(tag)
			group.Fresh = True
			m_Tags(tag) = New TagPlace(group, item)
		End Sub

		Private Sub Detach(tag As String)
			Dim place As TagPlace = Nothing
			' An unknown tag is ignored. The item disappears with its last tag, and the group with
			' its last item. A cycle already holding the old group then finds the item missing in
			' Deliver.
			If Not m_Tags.Remove(tag, place) Then Return
			Dim item As PolledHref = place.Item
			item.Tags.Remove(tag)
			If item.Tags.Count <= 0 Then
				place.Group.Items.Remove(item.Key)
				If place.Group.Items.Count = 0 Then m_Groups.Remove(place.Group.RateMs)
			End If
		End Sub

		Friend Shared Function IsUnsupported(reply As ObixResponse) As Boolean
			' Either an HTTP 405 or an error document implementing obix:UnsupportedErr counts as
			' the server not supporting the request.
			If reply.StatusCode = 405 Then Return True
			Return reply.Failure = ObixFailure.Err AndAlso reply.Document IsNot Nothing AndAlso ObixContracts.[Implements](reply.Document.Root, "obix:UnsupportedErr")
		End Function

		Private Sub Refuse(reply As ObixResponse)
			SyncLock m_Lock
				' Only the first refusal switches batch off and logs; later callers in concurrent
				' cycles return quietly.
				If Not m_UseBatch Then Return
				m_UseBatch = False
			End SyncLock
			Warn("the server refused a batch read, reading by GET from now on: " & ObixReplies.Describe(reply))
		End Sub

		Private Function ChunkSize() As Integer
			' Kept at least 1 so the chunk loop in BatchAsync always advances, even when the
			' setting is zero or negative.
			Return Math.Max(1, m_Settings.MaxItemsPerRequest)
		End Function

		Private Function TagsOf(g As RateGroup, items As IEnumerable(Of PolledHref)) As List(Of String)
			Dim result As New List(Of String)
			SyncLock m_Lock
				For Each i As PolledHref In items
					Dim current As PolledHref = Nothing
					' Tags are read at report time, so items detached since the cycle began
					' contribute none.
					If g.Items.TryGetValue(i.Key, current) Then result.AddRange(current.Tags)
				Next
			End SyncLock
			Return result
		End Function

		Private Sub ReportBad(tags As IReadOnlyList(Of String), reason As String)
			' An empty list skips the callback. Exceptions from the callback are logged and
			' swallowed so a read cycle keeps going.
			If tags.Count = 0 Then Return
			Try
				m_OnBad(tags, reason)
			Catch ex As System.Exception
				m_Session.Log.[Error](Prefix() & ex.Message)
			End Try
		End Sub

		Private Sub Report(ByRef last As String, message As String)
			SyncLock m_Lock
				' Repeats of the last message stored in that field are suppressed, so a persistent
				' failure is logged once until the message changes or a success clears it.
				If last = message Then Return
				last = message
			End SyncLock
			m_Session.Log.[Error](Prefix() & message)
		End Sub

		Private Sub Warn(message As String)
			m_Session.Log.[Error](Prefix() & "warning, " & message)
		End Sub

		Private Function Prefix() As String
			Return "oBIX driver interface " & m_Session.InterfaceName & ": "
		End Function

		Private Function Refusal(href As String, ByRef uri As System.Uri) As String
			uri = ObixHrefs.Resolve(m_Lobby.LobbyUri, href)
			If uri Is Nothing Then Return "the href " & href & " is not a URI"
			' Hrefs are resolved against the lobby URI and must stay on the lobby's server.
			If Not ObixHrefs.SameServer(m_Lobby.LobbyUri, uri) Then Return "the href " & href & " is not on the Lobby's server"
			Return Nothing
		End Function

		Friend Shared Function BatchIn(hrefs As IEnumerable(Of String)) As ObixObject
			Dim list As New ObixObjectBuilder(ObixKind.List)
			list.[Is].Add("obix:BatchIn")
			list.[Of].Add(UriContract)
			' Children keep the order of hrefs; TakeAnswer relies on this order when the answer
			' count matches.
			For Each href As String In hrefs
				Dim item As New ObixObjectBuilder(ObixKind.Uri) With {.Val = href}
				item.[Is].Add("obix:Read")
				list.Children.Add(item.Build())
			Next
			Return list.Build()
		End Function

		Private NotInheritable Class PolledHref

			Public ReadOnly Uri As System.Uri
			Public ReadOnly Href As String
			''' <summary>
			''' Built by ObixReplies.KeyOf from the resolved URI and used to match tags, group items
			''' and batch answers to the same point.
			''' </summary>
			Public ReadOnly Key As String
			Public ReadOnly Tags As New HashSet(Of String)
			Public NeedsRead As Boolean = True
			Public LastError As String = ""

			Public Sub New(uri As System.Uri, key As String)
				Me.Uri = uri
				' Only path and query are sent in batch requests and used in messages.
				Me.Href = uri.PathAndQuery
				Me.Key = key
			End Sub

		End Class

		Private NotInheritable Class RateGroup

			Public ReadOnly RateMs As Long
			Public Name As String
			Public ReadOnly Items As New Dictionary(Of String, PolledHref)(System.StringComparer.Ordinal)
			Public NextDue As Long
			Public Fresh As Boolean
			Public Running As Boolean
			Public LastError As String = ""

			Public Sub New(rateMs As Long, nextDue As Long)
				Me.RateMs = rateMs
				Me.NextDue = nextDue
				' Used in log messages, e.g. 2500 ms gives "the 2.5 s rate".
				Me.Name = "the " & (rateMs / 1000).ToString(System.Globalization.CultureInfo.InvariantCulture) & " s rate"
			End Sub

		End Class

		Private NotInheritable Class TagPlace

			Public ReadOnly Group As RateGroup
			Public ReadOnly Item As PolledHref

			Public Sub New(group As RateGroup, item As PolledHref)
				Me.Group = group
				Me.Item = item
			End Sub

		End Class

		Friend Async Function ShutdownAsync() As Task
			Dim cycles As Task()
			SyncLock m_Lock
				' A second call returns at once; setting m_Stopped first stops SetTag, TickAsync
				' and ReadOnceAsync from adding work.
				If m_Stopped Then Return
				m_Stopped = True
				cycles = m_Cycles.ToArray()
			End SyncLock
			m_Stop.Cancel()
			Await Task.WhenAll(cycles).ConfigureAwait(False)
			SyncLock m_Lock
				m_Groups.Clear()
				m_Tags.Clear()
			End SyncLock
			' Disposed only after every recorded cycle has finished, so no cycle reads a token
			' from a disposed source.
			m_Stop.Dispose()
		End Function

		Private Function IObixReader_ShutdownAsync() As Task Implements IObixReader.ShutdownAsync
			Return Me.ShutdownAsync()
		End Function

		Private Async Function CycleAsync(g As RateGroup, items As List(Of PolledHref)) As Task
			Try
				Dim ct As CancellationToken = m_Stop.Token
				Dim failed As List(Of PolledHref) = items
				' After a batch pass, whatever BatchAsync hands back (the chunks not yet sent when
				' batch was refused) is read by GET in the same cycle.
				If UsesBatch Then
					failed = Await BatchAsync(g, items, ct).ConfigureAwait(False)
				End If
				Await Task.WhenAll(failed.Select(Function(i As PolledHref)
														Return ReadOneAsync(g, i, ct)
													End Function)).ConfigureAwait(False)
			Catch ex As OperationCanceledException When m_Stop.IsCancellationRequested
			Catch ex As System.Exception
				Report(g.LastError, "the read for " & g.Name & " failed: " & ex.Message)
			Finally
				SyncLock m_Lock
					' Cleared in every outcome, otherwise TickAsync would count this group as
					' skipped forever.
					g.Running = False
				End SyncLock
			End Try
		End Function

		Private Async Function BatchAsync(g As RateGroup, items As List(Of PolledHref), ct As CancellationToken) As Task(Of List(Of PolledHref))
			Dim done As Integer = 0
			Dim succeeded As Boolean = True
			While done < items.Count
				' Checked before each chunk, because another cycle may have switched batch off
				' meanwhile.
				If Not UsesBatch Then Return items.GetRange(done, items.Count - done)
				Dim chunk As List(Of PolledHref) =
					items.GetRange(done, Math.Min(ChunkSize(), items.Count - done))
				Dim reply As ObixResponse = Await m_Session.PostAsync(m_Lobby.BatchUri.AbsoluteUri, BatchIn(chunk.Select(Function(item As PolledHref) item.Href)), ct).ConfigureAwait(False)
				If IsUnsupported(reply) Then
					Refuse(reply)
					' The refused chunk and all later ones go back to CycleAsync for GET reads.
					Return items.GetRange(done, items.Count - done)
				End If
				done += chunk.Count
				If Not Await TakeAnswer(g, chunk, reply).ConfigureAwait(False) Then succeeded = False
			End While
			If succeeded Then
				SyncLock m_Lock
					g.LastError = ""
				End SyncLock
			End If
			' Chunks whose batch failed are not retried by GET; their tags were already reported
			' bad in TakeAnswer.
			Return New List(Of PolledHref)
		End Function

		Private Async Function TakeAnswer(g As RateGroup, chunk As List(Of PolledHref), reply As ObixResponse) As Task(Of Boolean)
			Dim bad As String = Nothing
			If Not reply.Succeeded Then
				bad = "a batch read for " & g.Name & " failed: " & ObixReplies.Describe(reply)
			ElseIf reply.Document Is Nothing OrElse reply.Document.Root.Kind <> ObixKind.List Then
				bad = "the answer to a batch read for " & g.Name & " is not a BatchOut"
			End If
			If bad IsNot Nothing Then
				Report(g.LastError, bad)
				ReportBad(TagsOf(g, chunk), bad)
				Return False
			End If
			Dim answers As ObixObject = reply.Document.Root
			Dim baseUri As System.Uri = ObixReplies.BaseOf(reply)
			' With one answer per request, answers pair with chunk items by position; an answer
			' without a resolvable href is addressed by the item's own URI.
			If answers.Children.Count = chunk.Count Then
				For i As Integer = 0 To chunk.Count - 1
					Dim answer As ObixObject = answers.Children(i)
					Dim addressed As System.Uri = If(ObixHrefs.Resolve(baseUri, answer.Href), chunk(i).Uri)
					Await Deliver(g, chunk(i), answer, answers, addressed).ConfigureAwait(False)
				Next
				Return True
			End If
			' Otherwise answers are matched by key. Answers with no matching item are counted, and
			' each item is matched at most once because it is removed when used.
			Dim rest As Dictionary(Of String, PolledHref) = chunk.ToDictionary(Function(i As PolledHref) i.Key, System.StringComparer.Ordinal)
			For Each answer As ObixObject In answers.Children
				Dim addressed As System.Uri = ObixHrefs.Resolve(baseUri, answer.Href)
				Dim item As PolledHref = Nothing
				If addressed Is Nothing OrElse Not rest.Remove(ObixReplies.KeyOf(addressed), item) Then
					m_Counters.ValueWithNoTag()
					Continue For
				End If
				Await Deliver(g, item, answer, answers, addressed).ConfigureAwait(False)
			Next
			' Items the batch left unanswered are reported bad, yet the chunk still counts as a
			' success.
			ReportBad(TagsOf(g, rest.Values), "the batch did not answer for this href")
			Return True
		End Function

		Private Async Function ReadOneAsync(g As RateGroup, item As PolledHref, ct As CancellationToken) As Task
			Await m_GetGate.WaitAsync(ct).ConfigureAwait(False)
			Dim reply As ObixResponse
			Try
				reply = Await m_Session.GetAsync(item.Uri.AbsoluteUri, ct).ConfigureAwait(False)
			Finally
				' Released even when the GET throws or is cancelled, so the two slots are never
				' lost.
				m_GetGate.Release()
			End Try
			' An error reply that carries a document (Failure is Err) is delivered like a value;
			' transport failures and empty answers are reported bad instead.
			If reply.Document Is Nothing OrElse (Not reply.Succeeded AndAlso reply.Failure <> ObixFailure.Err) Then
				Dim message As String = "a read of " & item.Href & " failed: " & If(reply.Succeeded, "the answer was empty", ObixReplies.Describe(reply))
				Report(item.LastError, message)
				ReportBad(TagsOf(g, {item}), message)
				Return
			End If
			SyncLock m_Lock
				item.LastError = ""
				g.LastError = ""
			End SyncLock
			Await Deliver(g, item, reply.Document.Root, reply.Document.Root, ObixReplies.BaseOf(reply)).ConfigureAwait(False)
		End Function

		Private Async Function Deliver(g As RateGroup, item As PolledHref, addressed As ObixObject, root As ObixObject, baseUri As System.Uri) As Task
			Dim tags As String()
			SyncLock m_Lock
				Dim place As PolledHref = Nothing
				' The item may have been detached while the read was in flight; its value is then
				' counted as having no tag.
				If Not g.Items.TryGetValue(item.Key, place) Then
					m_Counters.ValueWithNoTag()
					Return
				End If
				' Tags are copied under the lock so the callback runs outside it on a stable
				' array.
				tags = place.Tags.ToArray()
			End SyncLock
			Try
				Await m_OnValue(New ObixReadValue With {.Tags = tags, .Addressed = addressed, .DocumentRoot = root, .BaseUri = baseUri}).ConfigureAwait(False)
			Catch ex As System.Exception
				' Callback failures are logged under the group rather than rethrown, so other
				' items in the cycle still get delivered.
				Report(g.LastError, "a value for " & item.Href & " could not be delivered: " & ex.Message)
			End Try
		End Function

	End Class

End Namespace
