Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Xml

Imports ZalreZo.oBIXCore

Namespace oBIXServer

	Friend NotInheritable Class ObixServerWatches

		''' <summary>The name of a watch's pseudo-folder of lifecycle ops.</summary>
		Friend Const WatchesSegment As String = "watches"
		''' <summary>The name of the service's <c>make</c> op.</summary>
		Friend Const MakeSegment As String = "make"
		''' <summary>The name of a watch's lease member, in both dialects.</summary>
		Friend Const LeaseName As String = "lease"
		''' <summary>The name of a watch's add op.</summary>
		Friend Const AddName As String = "add"
		''' <summary>The name of a watch's remove op.</summary>
		Friend Const RemoveName As String = "remove"
		''' <summary>The name of a watch's pollChanges op, in both dialects.</summary>
		Friend Const PollChangesName As String = "pollChanges"
		''' <summary>The name of a watch's pollRefresh op, in both dialects.</summary>
		Friend Const PollRefreshName As String = "pollRefresh"
		''' <summary>The name of a watch's delete op, in both dialects.</summary>
		Friend Const DeleteName As String = "delete"
		''' <summary>The name of a watch's bufferDelay member, a pushed watch's alone.</summary>
		Friend Const BufferDelayName As String = "bufferDelay"
		''' <summary>The name of a watch's maxBufferedEvents member, a pushed watch's alone.</summary>
		Friend Const MaxBufferedEventsName As String = "maxBufferedEvents"
		''' <summary>The name of a watch's bufferPolicy member, a pushed watch's alone.</summary>
		Friend Const BufferPolicyName As String = "bufferPolicy"
		''' <summary>A watch's maxBufferedEvents, fixed.</summary>
		Friend Const MaxBufferedEvents As Integer = 1000
		''' <summary>The bufferPolicy a watch reports.</summary>
		Friend Const FifoPolicy As String = "fifo"

		''' <summary>How many bytes a watch's id draws from the random source.</summary>
		Private Const IdBytes As Integer = 16

		''' <summary>The lease a new watch starts with, when the engine allows it.</summary>
		Friend Shared ReadOnly DefaultLease As TimeSpan = TimeSpan.FromSeconds(60)

		''' <summary>The watches by id: an ordinal dictionary of the live ones, guarded by <see cref="m_Lock"/>.</summary>
		Private ReadOnly m_Lock As New Object
		Private ReadOnly m_Watches As New Dictionary(Of String, ObixServerWatch)(StringComparer.Ordinal)

		''' <summary>The service's watch counters, ever growing.</summary>
		Private _Counters As New ObixServerWatchCounters
		Friend ReadOnly Property Counters As ObixServerWatchCounters
			Get
				Return _Counters
			End Get
		End Property

		''' <summary>How many watches are open: by a snapshot.</summary>
		Friend ReadOnly Property Count As Integer
			Get
				SyncLock m_Lock
					Return m_Watches.Count
				End SyncLock
			End Get
		End Property

		''' <summary>Reads off the open watches by owner: each user's name and the number of watches he holds.</summary>
		Friend Function CountsByUser() As IReadOnlyList(Of KeyValuePair(Of String, Integer))
			SyncLock m_Lock
				' Owners are grouped and sorted by ordinal comparison.
				Return m_Watches.Values.GroupBy(Function(w) w.Owner, StringComparer.Ordinal).OrderBy(Function(g) g.Key, StringComparer.Ordinal).Select(Function(g) New KeyValuePair(Of String, Integer)(g.Key, g.Count)).ToList
			End SyncLock
		End Function

		''' <summary>Puts the watch counters, and the open watches, into a snapshot of the diagnostics.</summary>
		Friend Sub AddDiagnostics(d As Dictionary(Of String, Long))
			ArgumentNullException.ThrowIfNull(d, NameOf(d))

			d("obixServer_tagValuesIn") = Counters.TagValuesIn
			d("obixServer_eventsBuffered") = Counters.EventsBuffered
			d("obixServer_valuesSent") = Counters.ValuesSent
			d("obixServer_coalesced") = Counters.Coalesced
			d("obixServer_dropped") = Counters.Dropped
			d("obixServer_updatesSent") = Counters.UpdatesSent
			d("obixServer_bytesOut") = Counters.BytesOut
			d("obixServer_watches") = Count
		End Sub

		''' <summary>Every name a watch has bare in the client.</summary>
		Private Shared ReadOnly s_Members() As String = New String() {LeaseName, AddName, RemoveName, PollChangesName, PollRefreshName, DeleteName}

		''' <summary>The members a watch in the client has: as <see cref="s_Members"/>, and the buffering members, when the watch is a pushed one.</summary>
		Private Shared ReadOnly s_PushedMembers() As String = New String() {LeaseName, BufferDelayName, MaxBufferedEventsName, BufferPolicyName, AddName, RemoveName, PollChangesName, PollRefreshName, DeleteName}

		''' <summary>
		''' Is it the name of one of a watch's bare members: a member that shows in the client's watch object, and is
		''' named without the watch's id.
		''' </summary>
		Friend Shared Function IsMember(name As String) As Boolean
			Return Array.IndexOf(s_Members, name) >= 0
		End Function

		''' <summary>
		''' Is it the name of one of a watch's members in the client's watch object: as <see cref="IsMember"/> answers,
		''' save a pushed watch, whose member list runs longer.
		''' </summary>
		Friend Shared Function IsMember(name As String, watch As ObixServerWatch) As Boolean
			ArgumentNullException.ThrowIfNull(watch, NameOf(watch))

			Return Array.IndexOf(MembersOf(watch), name) >= 0
		End Function

		''' <summary>The members a watch shows in the client's watch object.</summary>
		Private Shared Function MembersOf(watch As ObixServerWatch) As String()

			' A pushed watch also shows its buffering members.
			If Not watch.Pushed Then Return s_Members
			Return s_PushedMembers
		End Function

		''' <summary>
		''' Finds an open watch by the id this user made it under, in the version made with: Nothing, when it is gone,
		''' made by another user, or by the same user in the other dialect, which sees nothing of it by id. The caller
		''' holds the watch's lock, to read or change it; it holds no lock of this registry, which lends the watch
		''' aside.
		''' </summary>
		Friend Function Find(id As String, user As ObixServerUser, version As ObixVersion) As ObixServerWatch
			ArgumentNullException.ThrowIfNull(user, NameOf(user))

			If String.IsNullOrEmpty(id) Then Return Nothing

			Dim watch As ObixServerWatch = Nothing
			SyncLock m_Lock
				' The registry lock is held only for the lookup; the watch's state is checked
				' after it.
				If Not m_Watches.TryGetValue(id, watch) Then Return Nothing
			End SyncLock

			' A watch of another user is answered as absent, not as forbidden, so ids of others'
			' watches cannot be confirmed.
			If watch.Disposed OrElse watch.Version <> version OrElse Not String.Equals(watch.Owner, user.Name, StringComparison.Ordinal) Then Return Nothing
			Return watch
		End Function

		''' <summary>
		''' Makes a watch for a user: its lease the default one, or the engine's maximum lease when that is shorter.
		''' Nothing, when the server has its limit of watches open. A watch made for a session gets a pusher.
		''' </summary>
		Friend Function Make(user As ObixServerUser, version As ObixVersion, engine As ObixServerEngine, Optional session As ObixServerWsContext = Nothing) As ObixServerWatch
			ArgumentNullException.ThrowIfNull(user, NameOf(user))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim startingLease As TimeSpan = DefaultLease
			' An engine maximum of zero or less still gives a one-second lease. For example, a
			' maximum of 30 starts the watch at 30 seconds, below the 60-second default.
			Dim leaseClamp As TimeSpan = TimeSpan.FromSeconds(Math.Max(1, engine.MaxLease))
			If leaseClamp < startingLease Then startingLease = leaseClamp
			Dim now As TimeSpan = engine.LeaseClock

			' Lapsed watches are swept before the limit check, so they never block a new watch.
			' The sweep runs outside the registry lock, as disposing takes each watch's own lock.
			Sweep(now, engine)

			SyncLock m_Lock
				' The check and the add share one lock, so concurrent makes cannot pass the limit.
				If m_Watches.Count >= engine.MaxWatches Then Return Nothing

				Dim id As String
				Do
					id = NewId()
				Loop While m_Watches.ContainsKey(id)

				Dim watch As ObixServerWatch = New ObixServerWatch(id, user.Name, version, startingLease, engine.NewWatchTags(user), Counters, session)
				' The pusher is set before the watch enters the registry, so no other thread can
				' find a session watch without one.
				If session IsNot Nothing Then watch.Pusher = New ObixServerWatchPush(watch, engine)
				' The lease starts at the same clock reading the sweep used.
				watch.Renew(now)
				m_Watches.Add(id, watch)
				Return watch
			End SyncLock
		End Function

		''' <summary>Sweeps off the watches whose lease is run: by a snapshot. Answers the count swept off.</summary>
		Friend Function Sweep(now As TimeSpan, engine As ObixServerEngine) As Integer
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim expired As New List(Of ObixServerWatch)
			SyncLock m_Lock
				For Each watch As ObixServerWatch In m_Watches.Values
					If watch.ExpiredAt(now) Then expired.Add(watch)
				Next
				' Removal waits until the scan ends, as the dictionary cannot change while it is
				' being enumerated.
				For Each watch As ObixServerWatch In expired
					m_Watches.Remove(watch.Id)
				Next
			End SyncLock

			' Tags are closed outside the registry lock, so a slow close never holds up finding or
			' making watches.
			For Each watch As ObixServerWatch In expired
				Dispose(watch, engine)
			Next

			Return expired.Count
		End Function

		''' <summary>Closes every watch open: by a snapshot. Run when the service stops.</summary>
		Friend Sub CloseAll(engine As ObixServerEngine)
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim all As List(Of ObixServerWatch)
			SyncLock m_Lock
				all = m_Watches.Values.ToList
				m_Watches.Clear()
			End SyncLock

			For Each watch As ObixServerWatch In all
				Dispose(watch, engine)
			Next
		End Sub

		''' <summary>
		''' Closes the open watches that rode a session, as none of them may outlive it. Answers the count closed.
		''' </summary>
		Friend Function CloseSession(session As ObixServerWsContext, engine As ObixServerEngine) As Integer
			ArgumentNullException.ThrowIfNull(session, NameOf(session))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim watches As List(Of ObixServerWatch)
			SyncLock m_Lock
				watches = m_Watches.Values.Where(Function(w) w.Session Is session).ToList
				For Each watch In watches
					m_Watches.Remove(watch.Id)
				Next
			End SyncLock

			Dim disposed As Integer = 0
			For Each watch In watches
				If Dispose(watch, engine) Then disposed += 1
			Next

			Return disposed
		End Function

		''' <summary>Closes a watch: deleting it, or as its lease ran out. Answers whether it was open: now closed; whether already closed, answers false.</summary>
		Friend Function Close(watch As ObixServerWatch, engine As ObixServerEngine) As Boolean
			ArgumentNullException.ThrowIfNull(watch, NameOf(watch))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			SyncLock m_Lock
				Dim found As ObixServerWatch = Nothing
				' Only the caller that takes the watch out of the registry disposes it; a second
				' close, or a watch already swept, answers false.
				If Not m_Watches.TryGetValue(watch.Id, found) OrElse found IsNot watch Then Return False

				m_Watches.Remove(watch.Id)
			End SyncLock

			Return Dispose(watch, engine)
		End Function

		''' <summary>
		''' Disposes a watch's tags, one time: as it leaves the registry, by deletion, lapse, close of its session, or
		''' close of the service. Answers whether this call disposed it.
		''' </summary>
		Private Shared Function Dispose(watch As ObixServerWatch, engine As ObixServerEngine) As Boolean
			SyncLock watch.Lock
				' MarkDisposed lets only one caller pass, so the pusher stops and the tags close
				' at most once.
				If Not watch.MarkDisposed Then Return False

				' The pusher is stopped before the tags close.
				watch.Pusher?.Stop()
				watch.LetGoPending()
				' A failed close is logged, not thrown, so the watch still counts as disposed and
				' the rest of a sweep or shutdown goes on.
				Try
					watch.Tags?.Close()
				Catch x As Exception
					engine.LogError("A watch's tags could not be closed: " & x.Message)
				End Try
			End SyncLock

			Return True
		End Function

		''' <summary>Makes a fresh watch id: sixteen bytes of randomness, in lowercase hex.</summary>
		Friend Shared Function NewId() As String
			' Sixteen bytes make 32 hex characters. A repeat is ruled out by the loop in Make.
			Return Convert.ToHexString(RandomNumberGenerator.GetBytes(IdBytes)).ToLowerInvariant
		End Function

		''' <summary>A watch's href, by its id: its folder in the client.</summary>
		Friend Shared Function WatchPath(prefix As String, id As String) As String

			Return prefix & WatchesSegment & "/" & id & "/"
		End Function

		''' <summary><c>watches/</c>, the service's watch lifecycle object: making a watch.</summary>
		Friend Shared Function Service(href As String) As ObixObject
			Dim serviceObject = New ObixObjectBuilder(ObixKind.Obj) With {.Href = href}
			serviceObject.Is.Add("obix:WatchService")
			serviceObject.Children.Add(MakeOp(MakeSegment & "/"))
			Return serviceObject.Build
		End Function

		''' <summary>The <c>make</c> op of the service.</summary>
		Friend Shared Function MakeOp(href As String) As ObixObject
			Return OpOf(MakeSegment, href, "obix:Nil", "obix:Watch")
		End Function

		''' <summary>
		''' A watch at <paramref name="href"/>, with its members, each under a href relative to it. A pushed watch
		''' shows the buffering members beneath its lease as well.
		''' </summary>
		Friend Shared Function WatchOf(watch As ObixServerWatch, href As String, engine As ObixServerEngine) As ObixObject
			ArgumentNullException.ThrowIfNull(watch, NameOf(watch))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim built = New ObixObjectBuilder(ObixKind.Obj) With {.Href = href}
			built.Is.Add("obix:Watch")
			' Only a 1.1 watch is marked writable.
			If watch.Version = ObixVersion.V1_1 Then built.Writable = True

			For Each name As String In MembersOf(watch)
				built.Children.Add(MemberOf(watch, name, name & "/", engine))
			Next

			Return built.Build
		End Function

		''' <summary>One of an open watch's bare members, under the href it is told.</summary>
		Friend Shared Function MemberOf(watch As ObixServerWatch, name As String, href As String, engine As ObixServerEngine) As ObixObject
			ArgumentNullException.ThrowIfNull(watch, NameOf(watch))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Select Case name
				Case LeaseName
					Return New ObixObjectBuilder(ObixKind.Reltime) With {
						.Name = LeaseName,
						.Href = href,
						.Val = ReltimeVal(watch.Lease),
						.Min = "PT1S",
						.Max = ReltimeVal(TimeSpan.FromSeconds(Math.Max(1, engine.MaxLease))),
						.Writable = True}.Build
				Case BufferDelayName
					Return New ObixObjectBuilder(ObixKind.Reltime) With {
						.Name = BufferDelayName,
						.Href = href,
						.Val = BufferVal(watch.BufferDelay),
						.Min = "PT0S",
						.Max = BufferVal(MaxBufferDelayOf(engine)),
						.Writable = True}.Build
				Case MaxBufferedEventsName
					Return New ObixObjectBuilder(ObixKind.Int) With {
						.Name = MaxBufferedEventsName,
						.Href = href,
						.Val = MaxBufferedEvents.ToString(CultureInfo.InvariantCulture)}.Build
				Case BufferPolicyName
					Dim policy = New ObixObjectBuilder(ObixKind.Enum) With {
						.Name = BufferPolicyName,
						.Href = href,
						.Val = FifoPolicy}
					policy.Is.Add("obix:WatchBufferPolicy")
					Return policy.Build
				Case AddName
					Return OpOf(AddName, href, "obix:WatchIn", "obix:WatchOut")
				Case RemoveName
					Return OpOf(RemoveName, href, "obix:WatchIn", "obix:Nil")
				Case PollChangesName
					Return OpOf(PollChangesName, href, "obix:Nil", "obix:WatchOut")
				Case PollRefreshName
					Return OpOf(PollRefreshName, href, "obix:Nil", "obix:WatchOut")
				Case DeleteName
					Return OpOf(DeleteName, href, "obix:Nil", "obix:Nil")
			End Select

			Throw New ArgumentException("A watch has no child " & name & ".", NameOf(name))
		End Function

		''' <summary>The val of a bufferDelay member, floored to whole milliseconds.</summary>
		Friend Shared Function BufferVal(span As TimeSpan) As String
			' For example, 1.5 milliseconds shows as one millisecond.
			Return XmlConvert.ToString(TimeSpan.FromMilliseconds(Math.Floor(span.TotalMilliseconds)))
		End Function

		''' <summary>The most a watch may buffer for: the engine's clamp, a minimum of one millisecond.</summary>
		Private Shared Function MaxBufferDelayOf(engine As ObixServerEngine) As TimeSpan
			Return TimeSpan.FromMilliseconds(Math.Max(1, engine.MaxBufferDelay))
		End Function

		''' <summary>The val of a lease member, floored to whole seconds.</summary>
		Friend Shared Function ReltimeVal(span As TimeSpan) As String
			' For example, 59.9 seconds shows as PT59S.
			Return "PT" & CLng(Math.Floor(span.TotalSeconds)).ToString(CultureInfo.InvariantCulture) & "S"
		End Function

		''' <summary>One op of a watch's lifecycle folder.</summary>
		Private Shared Function OpOf(name As String, href As String, inContract As String, outContract As String) As ObixObject
			Dim op = New ObixObjectBuilder(ObixKind.Op) With {
				.Name = name,
				.Href = href}
			op.In.Add(inContract)
			op.Out.Add(outContract)
			Return op.Build
		End Function

		''' <summary>Makes a watch, and answers it at its href.</summary>
		Friend Shared Function PostMake(target As ObixServerTarget, request As ObixServerRequest, engine As ObixServerEngine, encoding As ObixEncoding) As ObixServerResponse
			ArgumentNullException.ThrowIfNull(target, NameOf(target))
			ArgumentNullException.ThrowIfNull(request, NameOf(request))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim version As ObixVersion = target.Version

			Dim watch As ObixServerWatch
			Try
				watch = engine.Watches.Make(request.User, version, engine, request.Session)
			Catch x As Exception
				engine.LogError("A watch could not be made: " & x.Message)
				' Errs are answered as err objects with status 200, as every refusal here is.
				Return ObixServerHandler.ErrAnswer(200, Nothing, "The server could not make the watch.", version, encoding)
			End Try

			' Nothing from Make means the registry is full.
			If watch Is Nothing Then Return ObixServerHandler.ErrAnswer(200, Nothing, LimitText(engine.MaxWatches), version, encoding)

			Dim watchHref As String = ObixServerHandler.AbsoluteHref(request, WatchPath(ObixServerHandler.PrefixOf(version), watch.Id))
			Return ObixServerHandler.ObjectAnswer(WatchOf(watch, watchHref, engine), version, encoding)
		End Function

		''' <summary>The explanation of a full registry, by the server's limit.</summary>
		Friend Shared Function LimitText(max As Integer) As String
			Return "The server has its limit of " & max.ToString(CultureInfo.InvariantCulture) & " watches open. Delete a watch, or let one's lease run out, before making another."
		End Function

		''' <summary>The explanation of a filled watch, by the watch's limit.</summary>
		Friend Shared Function ItemLimitText(max As Integer) As String
			Return "The watch has its limit of " & max.ToString(CultureInfo.InvariantCulture) & " items. Remove one before adding another."
		End Function

		''' <summary>Add items to a watch, by the WatchIn's hrefs: each answered with its value, or with the problem at its place.</summary>
		Friend Shared Function PostAdd(target As ObixServerTarget, request As ObixServerRequest, rootSegment As String, body As ObixObject, engine As ObixServerEngine, encoding As ObixEncoding, noBody As String) As ObixServerResponse
			ArgumentNullException.ThrowIfNull(target, NameOf(target))
			ArgumentNullException.ThrowIfNull(request, NameOf(request))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim version As ObixVersion = target.Version
			Dim watch As ObixServerWatch = target.Watch
			' The body is checked before the watch's lock is taken.
			If body Is Nothing Then Return Refusal(Nothing, noBody, version, encoding)

			Dim hrefs As IReadOnlyList(Of ObixObject) = HrefsOf(body)
			If hrefs Is Nothing Then Return Refusal(Nothing, NotWatchInText, version, encoding)

			SyncLock watch.Lock
				If watch.Disposed Then Return Gone(version, encoding)

				Dim count As Integer = hrefs.Count
				' One result per input item, in the input's order.
				Dim results(count - 1) As ObixObject
				Dim readHrefs As New List(Of String)
				Dim readAt As New List(Of Integer)

				For i As Integer = 0 To count - 1
					Dim u As ObixObject = hrefs(i)
					If u.Kind <> ObixKind.Uri Then
						results(i) = Refusal(Nothing, NotUriText, version, encoding).Root
					ElseIf u.IsNull OrElse String.IsNullOrEmpty(u.Val) Then
						results(i) = Refusal(Nothing, NoHrefText, version, encoding).Root
					Else
						' readHrefs and readAt run in step: readAt maps each read back to its slot
						' in the input, so results keep the input's order.
						readHrefs.Add(u.Val)
						readAt.Add(i)
					End If
				Next

				Dim items As ItemAnswers = AnswerItems(readHrefs, request, rootSegment, version, engine, encoding)
				' One read of the alarm list serves every alarm feed in this add.
				Dim alarms As New AlarmListRead(engine, request.User)
				Dim limit As Integer = engine.MaxWatchItems

				Dim add As New List(Of ObixServerWatchItem)
				Dim addAt As New List(Of Integer)
				' Repeats of one href in the same request share one new item, so they neither add
				' a second item nor count twice against the limit.
				Dim minted As New Dictionary(Of String, ObixServerWatchItem)(StringComparer.Ordinal)

				For i As Integer = 0 To readHrefs.Count - 1
					Dim slot As Integer = readAt(i)
					Dim result As ObixObject = items.Results(i)
					Dim feed As ObixServerAlarmFeed = Nothing
					Dim historyFeed As ObixServerHistoryFeed = Nothing

					Dim readIn As ObixServerTarget = items.Feeds(i)
					If readIn IsNot Nothing Then
						If readIn.Kind = ObixServerTargetKind.HistoryMember Then
							' A history feed takes its input from the uri's in; an alarm feed is
							' given the uri and reads in itself.
							result = AtHref(ObixServerHistories.AddFeed(readIn, body.Child("hrefs").Children(slot).Child("in"), request, engine, encoding, historyFeed), readHrefs(i))
						Else
							result = AddFeed(readIn, body.Child("hrefs").Children(slot), request, version, engine, encoding, alarms, feed)
						End If
					End If

					' Only a feed, or a point read without err and with names, becomes an item. A
					' refused href is answered but never held.
					Dim isFeed As Boolean = feed IsNot Nothing OrElse historyFeed IsNot Nothing
					If isFeed OrElse (result.Kind <> ObixKind.Err AndAlso items.Names(i) IsNot Nothing) Then
						Dim held As ObixServerWatchItem = watch.ItemOf(readHrefs(i))
						Dim mint As ObixServerWatchItem = Nothing
						If held IsNot Nothing Then
							' A point already held only takes the new answer as its last key, so
							' the next pollChanges diffs against what this add answered. A feed
							' replaces the held one only when the held item is a feed too.
							If Not isFeed Then
								held.Answered = KeyOf(result)
							ElseIf held.IsFeed Then
								held.Feed = feed
								held.HistoryFeed = historyFeed
							End If
						ElseIf minted.TryGetValue(readHrefs(i), mint) Then
							If isFeed AndAlso mint.IsFeed Then
								mint.Feed = feed
								mint.HistoryFeed = historyFeed
							End If
						ElseIf watch.Items.Count + add.Count >= limit Then
							result = ErrAt(Nothing, ItemLimitText(limit), readHrefs(i), version, encoding)
						Else
							Dim mintItem As ObixServerWatchItem
							If feed IsNot Nothing Then
								mintItem = New ObixServerWatchItem(readHrefs(i), feed)
							ElseIf historyFeed IsNot Nothing Then
								mintItem = New ObixServerWatchItem(readHrefs(i), historyFeed)
							Else
								' The first pollChanges after the add sends this point only if its
								' value has changed since this answer.
								mintItem = New ObixServerWatchItem(readHrefs(i), items.FullNames(i), items.Names(i)) With {.Answered = KeyOf(result)}
							End If
							minted.Add(readHrefs(i), mintItem)
							add.Add(mintItem)
							addAt.Add(slot)
						End If
					End If

					results(slot) = result
				Next

				If add.Count > 0 Then
					Dim names As List(Of String) = add.SelectMany(Function(a) a.Names).ToList
					If names.Count > 0 Then
						Try
							watch.Tags.Add(names)
						Catch x As Exception
							engine.LogError("A watch's tags could not be added: " & x.Message)
							' When subscribing the tags fails, every new point in this batch is
							' answered with an err at its slot and dropped; new feeds are still
							' added.
							For i As Integer = 0 To add.Count - 1
								If Not add(i).IsFeed Then results(addAt(i)) = ErrAt(Nothing, "The server could not add the tag to the watch.", body.Child("hrefs").Children(addAt(i)).Val, version, encoding)
							Next
							add = add.Where(Function(a) a.IsFeed).ToList
						End Try
					End If

					' Items are added only after their tags are subscribed, so a held point always
					' has its tags on the watch.
					watch.AddItems(add)
				End If

				Return ObixServerHandler.ObjectAnswer(WatchOut(results), version, encoding)
			End SyncLock
		End Function

		''' <summary>Poll a watch: with refresh, of every item, else of the items changed since the last poll.</summary>
		Friend Shared Function PostPoll(target As ObixServerTarget, request As ObixServerRequest, rootSegment As String, refresh As Boolean, engine As ObixServerEngine, encoding As ObixEncoding) As ObixServerResponse
			ArgumentNullException.ThrowIfNull(target, NameOf(target))
			ArgumentNullException.ThrowIfNull(request, NameOf(request))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim version As ObixVersion = target.Version
			Dim watch As ObixServerWatch = target.Watch

			SyncLock watch.Lock
				If watch.Disposed Then Return Gone(version, encoding)

				Dim valuesSent As Long = 0
				Dim answers As List(Of ObixObject) = TakeAnswers(watch, request, rootSegment, refresh, True, True, version, engine, encoding, valuesSent)
				' Sent values are counted into the watch's counters, and the answer carries them.
				watch.Counters.AddSent(valuesSent)
				Dim answer As ObixServerResponse = ObixServerHandler.ObjectAnswer(WatchOut(answers), version, encoding)
				answer.PollCounters = watch.Counters
				Return answer
			End SyncLock
		End Function

		''' <summary>
		''' Takes a watch's answers of a poll, in the order of its items: with refresh, of every point and feed; else of
		''' the points changed since the last poll, and of the feeds with something new. A point that could not be read
		''' is marked to be polled again.
		''' </summary>
		Private Shared Function TakeAnswers(watch As ObixServerWatch, request As ObixServerRequest, rootSegment As String, refresh As Boolean, points As Boolean, feeds As Boolean, version As ObixVersion, engine As ObixServerEngine, encoding As ObixEncoding, ByRef sentValues As Long) As List(Of ObixObject)

			Dim answered As New Dictionary(Of ObixServerWatchItem, ObixObject)
			If points Then
				' Feeds are polled on their own below, so only points are taken here.
				Dim taken As List(Of KeyValuePair(Of ObixServerWatchItem, Integer)) = watch.TakeChanges(refresh).Where(Function(t) Not t.Key.IsFeed).ToList

				If taken.Count > 0 Then
					Dim items = AnswerItems(taken.Select(Function(t) t.Key.Href).ToList, request, rootSegment, version, engine, encoding)
					Dim coalesced As Long = 0
					Dim sent As Long = 0

					For i As Integer = 0 To taken.Count - 1
						Dim item As ObixServerWatchItem = taken(i).Key
						' The count is how many changes the item gathered since it was last taken;
						' on a refresh it can be zero, and such a value is answered but not
						' counted as sent.
						Dim count As Integer = taken(i).Value
						Dim result As ObixObject = items.Results(i)

						' A failed read is answered with its err, and its key is cleared so the
						' next good read always differs and is sent. MarkAgain puts the item back
						' with its count, so the next pollChanges reads it again.
						If items.Failed(i) Then
							answered(item) = result
							item.Answered = Nothing
							watch.MarkAgain(item, count)
							Continue For
						End If

						Dim key As String = KeyOf(result)
						' A value whose key matches the last one answered is not sent, and all its
						' changes count as coalesced. For example, three changes ending on a new
						' value send one and coalesce two; three changes ending on the old value
						' coalesce three.
						If refresh OrElse Not String.Equals(key, item.Answered, StringComparison.Ordinal) Then
							answered(item) = result
							item.Answered = key
							If count > 0 Then sent += 1
							If count > 1 Then coalesced += (count - 1)
						Else
							coalesced += count
						End If
					Next

					watch.AddCoalesced(coalesced)
					sentValues += sent
				End If
			End If

			If feeds Then PollFeeds(watch, request, refresh, version, engine, encoding, answered, sentValues)

			' Answers follow the watch's item order, not the order they were taken in.
			Dim answers As New List(Of ObixObject)
			For Each item As ObixServerWatchItem In watch.Items
				Dim answer As ObixObject = Nothing
				If answered.TryGetValue(item, answer) Then answers.Add(answer)
			Next

			Return answers
		End Function

		''' <summary>
		''' Builds the update a pushed watch sends over its session: of its points, or, with feeds, of its feeds.
		''' Nothing, when the watch has no session, is closed, or has nothing new.
		''' </summary>
		Friend Shared Function UpdateOf(watch As ObixServerWatch, user As ObixServerUser, feeds As Boolean, engine As ObixServerEngine, ByRef values As Long) As Byte()
			ArgumentNullException.ThrowIfNull(watch, NameOf(watch))
			ArgumentNullException.ThrowIfNull(user, NameOf(user))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim session As ObixServerWsContext = watch.Session
			If session Is Nothing Then Return Nothing

			Dim version As ObixVersion = watch.Version
			Dim encoding As ObixEncoding = session.Encoding
			Dim prefix As String = ObixServerHandler.PrefixOf(version)

			' The push is answered as a pollChanges of this watch would be, so hrefs resolve and
			' render as they would on a poll.
			Dim request As New ObixServerRequest With {
				.Method = "POST",
				.Scheme = session.HttpScheme,
				.Authority = session.LobbyUri().Authority,
				.RawTarget = WatchPath(prefix, watch.Id) & PollChangesName & "/",
				.Accept = ObixCodecs.For(encoding).MediaType,
				.Envelope = True,
				.User = user,
				.Session = session}

			Dim results As List(Of ObixObject)
			' Only taking the changes runs under the watch's lock; encoding runs after it.
			SyncLock watch.Lock
				If watch.Disposed Then Return Nothing
				' A push carries either points or feeds, never both, and never refreshes.
				results = TakeAnswers(watch, request, prefix.Trim("/"c), False, Not feeds, feeds, version, engine, encoding, values)
			End SyncLock

			If results.Count = 0 Then Return Nothing

			Dim update As ObixObject = ObixWsMessage.Update(WatchOut(results, ObixServerHandler.AbsoluteHref(request, WatchPath(prefix, watch.Id))))
			Using s As New MemoryStream
				' A pushed update is always encoded as 1.1, whatever version the watch was made
				' in.
				ObixCodecs.For(encoding).Encode(update, ObixVersion.V1_1, s)
				Return s.ToArray
			End Using
		End Function

		''' <summary>
		''' Polls a watch's history feeds and alarm feeds into the answers, counting what they buffered.
		''' </summary>
		Private Shared Sub PollFeeds(watch As ObixServerWatch, request As ObixServerRequest, refresh As Boolean, version As ObixVersion, engine As ObixServerEngine, encoding As ObixEncoding, answered As Dictionary(Of ObixServerWatchItem, ObixObject), ByRef sentValues As Long)
			Dim buffered As Long = 0

			' The items are copied to a list before the feeds are polled.
			For Each held As ObixServerWatchItem In watch.Items.Where(Function(h) h.HistoryFeed IsNot Nothing).ToList
				Dim bites As Integer = 0
				Dim poll As ObixObject = ObixServerHistories.PollFeed(held.HistoryFeed, request, refresh, engine, encoding, bites)
				' A history feed with nothing to answer is left out of the poll.
				If poll IsNot Nothing Then answered(held) = AtHref(poll, held.Href)
				buffered += bites
			Next

			watch.Counters.AddBuffered(buffered)
			sentValues += buffered
			' The count is reset so alarm feeds are counted apart from history feeds.
			buffered = 0

			Dim due As List(Of ObixServerWatchItem) = watch.Items.Where(Function(i) i.Feed IsNot Nothing).ToList
			' With no alarm feeds, the alarm list is never read.
			If due.Count = 0 Then Return

			Dim alarms As IReadOnlyList(Of ObixServerAlarm) = New AlarmListRead(engine, request.User).Alarms()
			' Every alarm feed is polled against one instant.
			Dim now As DateTimeOffset = engine.Now
			For Each item As ObixServerWatchItem In due
				' When the alarm list cannot be read, each alarm feed answers the err, even
				' without a refresh.
				If alarms Is Nothing Then
					answered(item) = ErrAt(Nothing, "The server could not read the alarm list.", item.Href, version, encoding)
					Continue For
				End If

				Dim bites As Integer = 0
				Dim due2 As IReadOnlyList(Of ObixServerAlarm) = item.Feed.Poll(alarms, now, refresh, bites)
				buffered += bites
				' An alarm feed is answered on a refresh, or when it has new alarms.
				If refresh OrElse bites > 0 Then answered(item) = ObixServerAlarms.FeedAnswer(item.Href, due2, request, version, engine)
			Next

			watch.Counters.AddBuffered(buffered)
			sentValues += buffered
		End Sub

		''' <summary>The explanation of an input that is not a WatchIn.</summary>
		Friend Const NotWatchInText As String = "The input is not a WatchIn: it has no hrefs list."

		''' <summary>The explanation of an href whose object may not be watched.</summary>
		Friend Const NotPointText As String = "Only a tag's point, an alarm feed or a history feed may be added to a watch."

		Private Const NotUriText As String = "The WatchIn item is not a uri."
		Private Const NoHrefText As String = "The WatchIn item has no href."
		Private Const CouldNotReadTag As String = "The server could not read the tag."

		''' <summary>The answers a watch add's items take in their turn: at each href, or, where the item is refused, the problem at its place.</summary>
		Private NotInheritable Class ItemAnswers
			''' <summary>
			''' Each array is indexed as the hrefs given to AnswerItems.
			''' </summary>
			Friend ReadOnly Results() As ObixObject
			Friend ReadOnly FullNames() As String
			Friend ReadOnly Names() As IReadOnlyList(Of String)
			Friend ReadOnly Failed() As Boolean
			Friend ReadOnly Feeds() As ObixServerTarget

			Friend Sub New(count As Integer)
				ReDim Results(count - 1)
				ReDim FullNames(count - 1)
				ReDim Names(count - 1)
				ReDim Failed(count - 1)
				ReDim Feeds(count - 1)
			End Sub
		End Class

		''' <summary>Reads what each href comes to: its value, or the problem at its place.</summary>
		Private Shared Function AnswerItems(hrefs As IReadOnlyList(Of String), request As ObixServerRequest, rootSegment As String, version As ObixVersion, engine As ObixServerEngine, encoding As ObixEncoding) As ItemAnswers
			Dim count As Integer = hrefs.Count
			Dim result As New ItemAnswers(count)
			Dim targets(count - 1) As ObixServerTarget
			Dim requests(count - 1) As ObixServerRequest
			Dim full As New List(Of String)
			' Each tag's info is asked for once, however many hrefs name it.
			Dim seen As New HashSet(Of String)(StringComparer.Ordinal)

			Dim tree As New ObixServerTree(engine, request.User)
			For i As Integer = 0 To count - 1
				Dim href As String = hrefs(i)
				' Each href is resolved as a GET of its own, made from the add's request.
				Dim slot As ObixServerRequest = ObixServerBatch.RequestFor(request, "GET", href)

				Dim resolved As ObixServerTarget
				Try
					resolved = ObixServerHandler.Resolve(slot, version, rootSegment, engine, tree)
				Catch x As Exception
					engine.LogError("The tag tree could not be read for a watch item's href: " & x.Message)
					' Marked failed, so a poll will try this item again.
					result.Results(i) = ErrAt(Nothing, "The server could not read the tag tree.", href, version, encoding)
					result.Failed(i) = True
					Continue For
				End Try

				If resolved Is Nothing Then
					' Not marked failed: an href that names nothing is a settled answer.
					result.Results(i) = ErrAt("obix:BadUriErr", "No object has this href.", href, version, encoding)
					Continue For
				End If

				' Feed members are passed on to be added as feeds, without reading any point.
				If (resolved.Kind = ObixServerTargetKind.AlarmSubjectMember AndAlso resolved.Member = "feed") OrElse (resolved.Kind = ObixServerTargetKind.HistoryMember AndAlso resolved.Member = "feed") Then
					result.Feeds(i) = resolved
					Continue For
				End If

				If resolved.Kind <> ObixServerTargetKind.Tag Then
					result.Results(i) = ErrAt("obix:UnsupportedErr", NotPointText, href, version, encoding)
					Continue For
				End If

				targets(i) = resolved
				requests(i) = slot

				result.FullNames(i) = ObixServerTags.FullName(resolved.GroupRef, resolved.TagName)
				If seen.Add(result.FullNames(i)) Then full.Add(result.FullNames(i))
			Next

			Dim infos As IReadOnlyDictionary(Of String, ObixServerPointInfo) = Nothing
			If full.Count > 0 Then
				Try
					infos = engine.PointInfos(request.User, full)
					If infos Is Nothing Then engine.LogError("A watch's tags could not be read: the engine gave no answer.")
				Catch x As Exception
					engine.LogError("A watch's tags could not be read: " & x.Message)
					infos = Nothing
				End Try
			End If

			' Each item's names sit in one flat list, read in a single engine call; namesAt holds
			' where an item's names start. For example, two names for item 0 and three for item 2
			' give starts 0 and 2, and readings 0 to 4.
			Dim namesAt(count - 1) As Integer
			Dim requestNames As New List(Of String)
			If infos IsNot Nothing Then
				For i As Integer = 0 To count - 1
					If targets(i) Is Nothing Then Continue For

					Dim info As ObixServerPointInfo = Nothing
					If infos.TryGetValue(result.FullNames(i), info) AndAlso info IsNot Nothing Then
						result.Names(i) = ObixServerPoints.ReadNamesOf(result.FullNames(i), info)
						namesAt(i) = requestNames.Count
						requestNames.AddRange(result.Names(i))
					End If
				Next
			End If

			Dim readings As IReadOnlyList(Of ObixServerReading) = Nothing
			Dim readingFailed As Boolean = False
			If requestNames.Count > 0 Then
				Try
					readings = engine.Read(request.User, requestNames)
					' A short answer cannot be matched name to reading, so every item that has
					' names fails.
					If readings Is Nothing OrElse readings.Count < requestNames.Count Then
						engine.LogError("A watch's points could not be read: the engine gave too few readings.")
						readingFailed = True
					End If
				Catch x As Exception
					engine.LogError("A watch's points could not be read: " & x.Message)
					readingFailed = True
				End Try
			End If

			For i As Integer = 0 To count - 1
				Dim resolved As ObixServerTarget = targets(i)
				If resolved Is Nothing Then Continue For
				' Without infos, every tag item fails. An item whose info was missing has no
				' names, so it still reaches AnswerTag, with no info and no readings.
				If infos Is Nothing OrElse (result.Names(i) IsNot Nothing AndAlso readingFailed) Then
					result.Results(i) = ErrAt(Nothing, CouldNotReadTag, hrefs(i), version, encoding)
					result.Failed(i) = True
					Continue For
				End If

				Dim info As ObixServerPointInfo = Nothing
				infos.TryGetValue(result.FullNames(i), info)

				Dim at As ObixServerReading() = Nothing
				If result.Names(i) IsNot Nothing Then
					ReDim at(result.Names(i).Count - 1)
					For j As Integer = 0 To at.Length - 1
						at(j) = readings(namesAt(i) + j)
					Next
				End If

				Dim answer As ObixObject = ObixServerHandler.AnswerTag(resolved, requests(i), info, at, engine, encoding).Root
				' An err with no contract is taken as the server failing to read, and is retried
				' on the next poll. An err with a contract, such as a permission err, is a settled
				' answer.
				If answer.Kind = ObixKind.Err AndAlso answer.Is.Count = 0 Then result.Failed(i) = True
				result.Results(i) = AtHref(answer, hrefs(i))
			Next

			Return result
		End Function

		''' <summary>Adds an alarm feed: reads the filter from the uri's in, and answers the feed primed with the open alarms.</summary>
		Private Shared Function AddFeed(target As ObixServerTarget, uri As ObixObject, request As ObixServerRequest, version As ObixVersion, engine As ObixServerEngine, encoding As ObixEncoding, list As AlarmListRead, ByRef feed As ObixServerAlarmFeed) As ObixObject
			feed = Nothing
			Dim href As String = uri.Val

			Dim input As ObixObject = uri.Child("in")
			' An absent in is allowed; only an in of another kind is refused.
			If input IsNot Nothing AndAlso input.Kind <> ObixKind.Obj Then Return ErrAt(Nothing, "The WatchIn item's in is " & ObixKinds.ToName(input.Kind) & ", but the filter is an obj.", href, version, encoding)

			Dim problem As String = Nothing
			Dim filter As ObixServerAlarmFilter = ObixServerAlarmFilter.Read(input, engine.TimeZone, problem)
			If filter Is Nothing Then Return ErrAt(Nothing, problem, href, version, encoding)

			Dim groupRef As String = Nothing
			' A feed at a tag is limited to that tag's alarms; a feed with no tag name has no
			' group ref.
			If target.TagName IsNot Nothing Then
				groupRef = ObixServerTags.FullName(target.GroupRef, target.TagName)

				Dim info As ObixServerPointInfo
				Try
					info = engine.PointInfo(request.User, groupRef)
				Catch x As Exception
					engine.LogError("A watch's tags could not be read: " & x.Message)
					Return ErrAt(Nothing, CouldNotReadTag, href, version, encoding)
				End Try

				' A tag whose info comes back as Nothing is answered as a permission err.
				If info Is Nothing Then Return ErrAt("obix:PermissionErr", "The user may not read this tag.", href, version, encoding)
				If Not ObixServerAlarms.HasAlarms(info) Then Return ErrAt("obix:BadUriErr", "No object has this href.", href, version, encoding)
			End If

			Dim alarms As IReadOnlyList(Of ObixServerAlarm) = list.Alarms()
			If alarms Is Nothing Then Return ErrAt(Nothing, "The server could not read the alarm list.", href, version, encoding)

			feed = New ObixServerAlarmFeed(filter, groupRef)
			' The feed is primed with the alarms open now, which make up its first answer.
			Return ObixServerAlarms.FeedAnswer(href, feed.Prime(alarms), request, version, engine)
		End Function

		''' <summary>The key of an answer: kind, val, status, children's vals, and, of an err, its problems, by a poll's diff.</summary>
		Friend Shared Function KeyOf(answer As ObixObject) As String
			ArgumentNullException.ThrowIfNull(answer, NameOf(answer))

			Dim key As New Text.StringBuilder
			' The unit separator keeps fields apart, so "ab" then "c" cannot key the same as "a"
			' then "bc".
			key.Append(answer.Kind.ToString).Append(ChrW(&H1F))

			If answer.Kind = ObixKind.Err Then
				' An err is keyed by its contracts and display text alone.
				key.Append(String.Join(" ", answer.Is)).Append(ChrW(&H1F)).Append(answer.Display)
				Return key.ToString
			End If

			' A missing status keys the same as "ok", so a status that appears as "ok" is not seen
			' as a change.
			key.Append(If(answer.IsNull, "null", "")).Append(ChrW(&H1F)).Append(answer.Val).Append(ChrW(&H1F)).Append(If(answer.Status, "ok"))
			If answer.Kind = ObixKind.List Then
				For Each c As ObixObject In answer.Children
					' A list also keys each child's val, so a change inside the list is sent.
					key.Append(ChrW(&H1F)).Append(If(c.IsNull, "null", c.Val))
				Next
			End If

			Return key.ToString
		End Function

		''' <summary>Remove items from a watch, by the WatchIn's hrefs; answers a null obj.</summary>
		Friend Shared Function PostRemove(target As ObixServerTarget, body As ObixObject, engine As ObixServerEngine, encoding As ObixEncoding, noBody As String) As ObixServerResponse
			ArgumentNullException.ThrowIfNull(target, NameOf(target))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim version As ObixVersion = target.Version
			Dim watch As ObixServerWatch = target.Watch
			If body Is Nothing Then Return Refusal(Nothing, noBody, version, encoding)

			Dim hrefs As IReadOnlyList(Of ObixObject) = HrefsOf(body)
			If hrefs Is Nothing Then Return Refusal(Nothing, NotWatchInText, version, encoding)

			SyncLock watch.Lock
				If watch.Disposed Then Return Gone(version, encoding)

				Dim found As New HashSet(Of String)(StringComparer.Ordinal)
				Dim drop As New List(Of String)
				For Each u As ObixObject In hrefs
					' Unlike add, remove skips a bad item without answering it.
					If u.Kind <> ObixKind.Uri OrElse u.IsNull Then Continue For

					Dim held As ObixServerWatchItem = watch.ItemOf(u.Val)
					' An href repeated in the input is removed once.
					If held Is Nothing OrElse Not found.Add(held.Href) Then Continue For
					drop.AddRange(held.Names)
				Next

				If found.Count > 0 Then
					If drop.Count > 0 Then
						Try
							' Tags are removed before items; when that fails the items stay held,
							' and the request is refused as a whole.
							watch.Tags.Remove(drop)
						Catch x As Exception
							engine.LogError("A watch's tags could not be removed: " & x.Message)
							Return Refusal(Nothing, "The server could not remove the tags from the watch.", version, encoding)
						End Try
					End If

					watch.RemoveItems(found)
				End If
			End SyncLock

			Return ObixServerHandler.ObjectAnswer(New ObixObjectBuilder(ObixKind.Obj) With {.IsNull = True}.Build, version, encoding)
		End Function

		''' <summary>Write a watch's lease, as a reltime: rounded up to whole seconds, at most the engine's maximum; answers the lease member after it.</summary>
		Friend Shared Function PutLease(target As ObixServerTarget, request As ObixServerRequest, body As ObixObject, engine As ObixServerEngine, encoding As ObixEncoding, noBody As String) As ObixServerResponse
			ArgumentNullException.ThrowIfNull(target, NameOf(target))
			ArgumentNullException.ThrowIfNull(request, NameOf(request))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim version As ObixVersion = target.Version
			Dim watch As ObixServerWatch = target.Watch
			If body Is Nothing Then Return Refusal(Nothing, noBody, version, encoding)

			If body.Kind <> ObixKind.Reltime Then Return Refusal(Nothing, "The body is " & ObixKinds.ToName(body.Kind) & ", but the lease is reltime.", version, encoding)
			If body.IsNull Then Return Refusal(Nothing, "A null val is not written.", version, encoding)
			If body.Val Is Nothing Then Return Refusal(Nothing, "The body has no val to write.", version, encoding)
			If body.Children.Count > 0 Then Return Refusal(Nothing, "A write may not add children to the lease.", version, encoding)

			Dim maxSeconds As TimeSpan = TimeSpan.FromSeconds(Math.Max(1, engine.MaxLease))
			Dim setting As TimeSpan
			Try
				' The val is read as an xs:duration.
				Dim asked As TimeSpan = XmlConvert.ToTimeSpan(body.Val.Trim)
				If asked <= TimeSpan.Zero Then Return Refusal(Nothing, LeaseNotPositiveText, version, encoding)
				' Rounded up to whole seconds and capped. For example, PT0.2S gives one second;
				' PT90S against a maximum of 60 gives 60 seconds.
				Dim seconds As Double = Math.Ceiling(asked.TotalSeconds)
				setting = If(seconds >= maxSeconds.TotalSeconds, maxSeconds, TimeSpan.FromSeconds(seconds))
			Catch x As OverflowException
				If body.Val.TrimStart.StartsWith("-", StringComparison.Ordinal) Then Return Refusal(Nothing, LeaseNotPositiveText, version, encoding)
				setting = maxSeconds
			Catch x As FormatException
				Return Refusal(Nothing, "The val is not a reltime.", version, encoding)
			End Try

			SyncLock watch.Lock
				If watch.Disposed Then Return Gone(version, encoding)

				watch.Lease = setting
				' Writing the lease renews it from now.
				watch.Renew(engine.LeaseClock)
			End SyncLock

			Return ObixServerHandler.ObjectAnswer(MemberOf(watch, LeaseName, ObixServerHandler.AbsoluteHref(request, target.Href), engine), version, encoding)
		End Function

		''' <summary>The explanation of a lease asked of zero or less.</summary>
		Friend Const LeaseNotPositiveText As String = "The lease must be more than zero."

		''' <summary>The explanation of a bufferDelay asked of less than zero.</summary>
		Friend Const BufferDelayNegativeText As String = "bufferDelay may not be less than zero."

		''' <summary>Write a pushed watch's bufferDelay, in milliseconds, as a reltime: the wait the watch buffers arrivals for, at the most the engine's clamp.</summary>
		Friend Shared Function PutBufferDelay(target As ObixServerTarget, request As ObixServerRequest, body As ObixObject, engine As ObixServerEngine, encoding As ObixEncoding, noBody As String) As ObixServerResponse
			ArgumentNullException.ThrowIfNull(target, NameOf(target))
			ArgumentNullException.ThrowIfNull(request, NameOf(request))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			Dim version As ObixVersion = target.Version
			Dim watch As ObixServerWatch = target.Watch
			If body Is Nothing Then Return Refusal(Nothing, noBody, version, encoding)

			If body.Kind <> ObixKind.Reltime Then Return Refusal(Nothing, "The body is " & ObixKinds.ToName(body.Kind) & ", but bufferDelay is reltime.", version, encoding)
			If body.IsNull Then Return Refusal(Nothing, "A null val is not written.", version, encoding)
			If body.Val Is Nothing Then Return Refusal(Nothing, "The body has no val to write.", version, encoding)
			If body.Children.Count > 0 Then Return Refusal(Nothing, "A write may not add children to bufferDelay.", version, encoding)

			Dim maxDelay As TimeSpan = MaxBufferDelayOf(engine)
			Dim setting As TimeSpan
			Try
				Dim asked As TimeSpan = XmlConvert.ToTimeSpan(body.Val.Trim)
				If asked < TimeSpan.Zero Then Return Refusal(Nothing, BufferDelayNegativeText, version, encoding)
				' Rounded up to whole milliseconds and capped. For example, PT0.0004S gives one
				' millisecond, and PT0S stays zero.
				Dim milliseconds As Double = Math.Ceiling(asked.TotalMilliseconds)
				setting = If(milliseconds >= maxDelay.TotalMilliseconds, maxDelay, TimeSpan.FromMilliseconds(milliseconds))
			Catch x As OverflowException
				If body.Val.TrimStart.StartsWith("-", StringComparison.Ordinal) Then Return Refusal(Nothing, BufferDelayNegativeText, version, encoding)
				setting = maxDelay
			Catch x As FormatException
				Return Refusal(Nothing, "The val is not a reltime.", version, encoding)
			End Try

			SyncLock watch.Lock
				If watch.Disposed Then Return Gone(version, encoding)

				watch.BufferDelay = setting
			End SyncLock

			Return ObixServerHandler.ObjectAnswer(MemberOf(watch, BufferDelayName, ObixServerHandler.AbsoluteHref(request, target.Href), engine), version, encoding)
		End Function

		''' <summary>Delete a watch, by its delete op: a null answer, and the watch gone.</summary>
		Friend Shared Function PostDelete(target As ObixServerTarget, engine As ObixServerEngine, encoding As ObixEncoding) As ObixServerResponse
			ArgumentNullException.ThrowIfNull(target, NameOf(target))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			' A watch already closed, or swept off, answers as absent.
			If Not engine.Watches.Close(target.Watch, engine) Then Return Gone(target.Version, encoding)

			Return ObixServerHandler.ObjectAnswer(New ObixObjectBuilder(ObixKind.Obj) With {.IsNull = True}.Build, target.Version, encoding)
		End Function

		''' <summary>Delete a watch, by a RESTful DELETE: served on 1.1 watches alone; a 1.0 client invokes the watch's delete op.</summary>
		Friend Shared Function DeleteWatch(target As ObixServerTarget, engine As ObixServerEngine, encoding As ObixEncoding) As ObixServerResponse
			ArgumentNullException.ThrowIfNull(target, NameOf(target))
			ArgumentNullException.ThrowIfNull(engine, NameOf(engine))

			If target.Version = ObixVersion.V1_0 Then Return Refusal("obix:UnsupportedErr", "DELETE is served only on 1.1 watches. Invoke the watch's delete op.", target.Version, encoding)
			If Not engine.Watches.Close(target.Watch, engine) Then Return Gone(target.Version, encoding)

			' A RESTful delete answers with no body.
			Return New ObixServerResponse(204)
		End Function

		''' <summary>Reads from an add's or remove's input the list of its hrefs: nothing of it, when not a WatchIn.</summary>
		Private Shared Function HrefsOf(body As ObixObject) As IReadOnlyList(Of ObixObject)

			' Anything but an obj with a list named hrefs is not a WatchIn.
			If body.Kind <> ObixKind.Obj Then Return Nothing

			Dim hrefs As ObixObject = body.Child("hrefs")
			If hrefs Is Nothing OrElse hrefs.Kind <> ObixKind.List Then Return Nothing

			Return hrefs.Children
		End Function

		''' <summary>Builds a WatchOut of the results, at the href it is told.</summary>
		Private Shared Function WatchOut(results As IEnumerable(Of ObixObject), Optional href As String = Nothing) As ObixObject

			' The values list holds any kind of obj.
			Dim values = New ObixObjectBuilder(ObixKind.List) With {.Name = "values"}
			values.Of.Add("obix:obj")
			values.Children.AddRange(results)

			Dim watchOutObject = New ObixObjectBuilder(ObixKind.Obj) With {.Href = href}
			watchOutObject.Is.Add("obix:WatchOut")
			watchOutObject.Children.Add(values.Build)
			Return watchOutObject.Build
		End Function

		''' <summary>The <paramref name="result"/>, at the href it is told.</summary>
		Private Shared Function AtHref(result As ObixObject, href As String) As ObixObject
			Dim told = result.ToBuilder
			told.Href = href
			Return told.Build
		End Function

		''' <summary>An err at a watch's result's name.</summary>
		Private Shared Function ErrAt(contract As String, display As String, href As String, version As ObixVersion, encoding As ObixEncoding) As ObixObject
			Return AtHref(Refusal(contract, display, version, encoding).Root, href)
		End Function

		''' <summary>The BadUriErr of a watch no client reaches.</summary>
		Private Shared Function Gone(version As ObixVersion, encoding As ObixEncoding) As ObixServerResponse
			Return Refusal("obix:BadUriErr", "No object has this href.", version, encoding)
		End Function

		''' <summary>An err answer, with status 200, in a codec, versioned right by the handler's answers.</summary>
		Private Shared Function Refusal(contract As String, display As String, version As ObixVersion, encoding As ObixEncoding) As ObixServerResponse
			Return ObixServerHandler.ErrAnswer(200, contract, display, version, encoding)
		End Function

		''' <summary>Reads the open alarms once, answering: every answer's alarm list then, whoever reads it, at the same instant.</summary>
		Private NotInheritable Class AlarmListRead

			Private ReadOnly m_Engine As ObixServerEngine
			Private ReadOnly m_User As ObixServerUser
			Private m_Read As Boolean
			Private m_Alarms As IReadOnlyList(Of ObixServerAlarm)

			Friend Sub New(engine As ObixServerEngine, user As ObixServerUser)
				m_Engine = engine
				m_User = user
			End Sub

			''' <summary>The open alarms: Nothing, when they cannot be read, else an empty list when there are none.</summary>
			Friend Function Alarms() As IReadOnlyList(Of ObixServerAlarm)
				' The flag is set before reading, so a failed read is not retried: every later
				' call answers the same Nothing.
				If m_Read Then Return m_Alarms
				m_Read = True

				Try
					' An engine answer of Nothing becomes an empty list, so Nothing from this
					' method only ever means the read failed.
					m_Alarms = If(m_Engine.Alarms(m_User), Array.Empty(Of ObixServerAlarm)())
				Catch x As Exception
					m_Engine.LogError("The alarm list could not be read: " & x.Message)
					m_Alarms = Nothing
				End Try

				Return m_Alarms
			End Function

		End Class

	End Class

End Namespace
