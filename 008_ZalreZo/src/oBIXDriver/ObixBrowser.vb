Imports System.Runtime.CompilerServices
Imports System.Threading

Imports ZalreZo.oBIXCore

Namespace oBIXDriver

	''' <summary>Browses and reads the oBIX points on the other side of a <c>href</c>.</summary>
	''' <remarks>All reads go over the aside connection of the transport. Points are found whether they come as values, as objects whose <c>out</c> child is a value, or behind <c>obix:Ref</c> links; they are read in batches where the other side allows it (see <see cref="ObixPollReader"/>), otherwise one by one.</remarks>
	Friend NotInheritable Class ObixBrowser

		''' <summary>Most children lifted of one listing.</summary>
		Friend Const MaxChildren As Integer = 5000

		''' <summary>Most objects read by one browse.</summary>
		Friend Const MaxObjects As Integer = 10000

		''' <summary>Most points carried home by one browse.</summary>
		Friend Const MaxPoints As Integer = 10000

		''' <summary>Most points stopped at on the way down, named in the answer.</summary>
		Friend Const MaxStoppedAt As Integer = 100

		''' <summary>Deepest accepted depth.</summary>
		Friend Const MaxDepth As Integer = 16

		''' <summary>Depth of a browse that does not name one.</summary>
		Friend Const DefaultDepth As Integer = 4

		''' <summary>Reads at a time one browse runs on the shared gate.</summary>
		''' <remarks>It is also what keeps a browse from flooding the other side.</remarks>
		Friend Const MaxInFlight As Integer = 2

		''' <summary>Longest a browse may last before it gives up and says what it could read.</summary>
		Friend Shared ReadOnly MaxTime As TimeSpan = TimeSpan.FromSeconds(30)

		Private Sub New()
		End Sub

		''' <summary>Point of view of <paramref name="uri"/>, relative to the Lobby.</summary>
		''' <remarks>Relative to the folder of the Lobby when <paramref name="uri"/> lies under it; otherwise the absolute URI.</remarks>
		Friend Shared Function RelativeTo(lobbyUri As Uri, uri As Uri) As String

			Dim base = WithoutUserInfo(lobbyUri).AbsoluteUri
			If Not base.EndsWith("/", StringComparison.Ordinal) Then base = base.Substring(0, base.LastIndexOf("/"c) + 1)

			Dim absolute = uri.AbsoluteUri

			' The folder itself, or anything outside it, comes back as the absolute URI.
			If absolute.Length > base.Length AndAlso absolute.StartsWith(base, StringComparison.Ordinal) Then Return absolute.Substring(base.Length)

			Return absolute

		End Function

		''' <summary>An amount of time, as human text.</summary>
		Private Shared Function Seconds(span As TimeSpan) As String

			' Invariant culture keeps the decimal point a dot: 1.5 reads "1.5 seconds", 30 reads
			' "30 seconds".
			Return span.TotalSeconds.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & " seconds"

		End Function

		''' <summary>Key identifying <paramref name="uri"/> for the walk.</summary>
		''' <remarks>A trailing slash is ignored unless the URI has a query.</remarks>
		Private Shared Function VisitKey(uri As Uri) As String

			Dim normalized = ObixHrefs.Normalize(uri)
			' The fragment is dropped from the key.
			Dim key = normalized.GetLeftPart(UriPartial.Query)

			Return If(normalized.Query.Length = 0, key.TrimEnd("/"c), key)

		End Function

		''' <summary>The href of <paramref name="obj"/>, absolute and without user info, if it is an http or https one the browser can follow.</summary>
		Private Shared Function HrefOf(obj As ObixObject, base As Uri) As Uri

			If String.IsNullOrEmpty(obj.Href) Then Return Nothing

			Dim resolved = ObixHrefs.Resolve(base, obj.Href)

			If resolved Is Nothing Then Return Nothing
			' Links of any other scheme are treated as absent.
			If resolved.Scheme <> Uri.UriSchemeHttp AndAlso resolved.Scheme <> Uri.UriSchemeHttps Then Return Nothing

			Return WithoutUserInfo(resolved)

		End Function

		''' <summary>Segment of the name of <paramref name="name"/> or, absent, of <paramref name="href"/>.</summary>
		Private Shared Function SegmentOf(name As String, href As Uri) As String

			If Not String.IsNullOrEmpty(name) Then Return name
			If href Is Nothing Then Return ""

			Dim segments = href.AbsolutePath.Split("/"c, StringSplitOptions.RemoveEmptyEntries)

			If segments.Length = 0 Then Return ""

			' The last segment is unescaped, so "/obix/a%20b/" gives "a b"; a path with no
			' segments gives "".
			Return Uri.UnescapeDataString(segments(segments.Length - 1))

		End Function

		''' <summary>Name of a node one level down from <paramref name="path"/>.</summary>
		Private Shared Function Joined(path As String, segment As String) As String

			If path.Length <> 0 Then Return path & "/" & segment

			Return segment

		End Function

		''' <summary>Answer to an object as it comes in over the wire.</summary>
		Private Shared Function Describe(obj As ObixObject, base As Uri, lobbyUri As Uri) As ObixBrowseItem

			Dim item As New ObixBrowseItem With {.Name = If(obj.Name, ""), .DisplayName = If(obj.DisplayName, ""), .Display = If(obj.Display, ""), .Element = ObixKinds.ToName(obj.Kind), .Is = obj.Is}

			If Not String.IsNullOrEmpty(obj.Href) Then

				Dim resolved = ObixHrefs.Resolve(base, obj.Href)

				If resolved IsNot Nothing AndAlso (resolved.Scheme = Uri.UriSchemeHttp OrElse resolved.Scheme = Uri.UriSchemeHttps) Then

					resolved = WithoutUserInfo(resolved)

					item.Href = resolved.AbsoluteUri
					item.OtherServer = Not ObixHrefs.SameServer(resolved, lobbyUri)

				End If

			End If

			If obj.Kind = ObixKind.Err Then item.Err = (If(obj.Is.Count = 0, "obix:Err", String.Join(" ", obj.Is))) & (If(String.IsNullOrEmpty(obj.Display), "", ": " & obj.Display))

			Dim value = ValueOf(obj)

			If value IsNot Nothing AndAlso value IsNot obj Then item.ValueChild = "out"

			If value IsNot Nothing Then

				item.Kind = ObixKinds.ToName(value.Kind)
				item.Unit = If(value.Unit, "")
				item.Writable = value.Writable.GetValueOrDefault

				' When the out child is not writable itself, a "set" operation beside it makes the
				' point writable.
				If item.ValueChild.Length > 0 AndAlso Not item.Writable Then

					Dim [set] = obj.Child("set")

					item.Writable = [set] IsNot Nothing AndAlso [set].Kind = ObixKind.Op

				End If

			End If

			Return item

		End Function

		''' <summary>The value that makes a point of <paramref name="obj"/>: itself, or its immediate <c>out</c> child; otherwise Nothing.</summary>
		Private Shared Function ValueOf(obj As ObixObject) As ObixObject

			If IsValue(obj.Kind) Then Return obj
			If obj.Kind <> ObixKind.Obj Then Return Nothing

			Dim out = obj.Child("out")

			Return If(out IsNot Nothing AndAlso IsValue(out.Kind), out, Nothing)

		End Function

		''' <summary>Whether <paramref name="kind"/> is a value.</summary>
		Private Shared Function IsValue(kind As ObixKind) As Boolean

			Select Case kind

				Case ObixKind.Bool, ObixKind.Int, ObixKind.Real, ObixKind.Str, ObixKind.Enum,
					 ObixKind.Abstime, ObixKind.Reltime, ObixKind.Date, ObixKind.Time, ObixKind.Uri

					Return True

				Case Else

					Return False

			End Select

		End Function

		''' <summary><paramref name="uri"/> without its user info.</summary>
		Private Shared Function WithoutUserInfo(uri As Uri) As Uri

			If String.IsNullOrEmpty(uri.UserInfo) Then Return uri

			Return (New UriBuilder(uri) With {.UserName = "", .Password = ""}).Uri

		End Function

		''' <summary>A browse gone wrong.</summary>
		Private Shared Function Failed(message As String) As ObixBrowseChildren
			Return New ObixBrowseChildren With {.Failure = message}
		End Function

		''' <summary>Node found but not yet read.</summary>
		Private NotInheritable Class PendingRead
			Public Uri As Uri
			Public Name As String
			Public Path As String
			Public Level As Integer
			Public DisplayName As String
		End Class

		''' <summary>Answer to one read of the pending nodes.</summary>
		Private NotInheritable Class Answer
			Public Root As ObixObject
			Public Base As Uri
			Public Failure As String
		End Class

		''' <summary>Walk of <see cref="PointsAsync"/>: points found, nodes waiting to be read.</summary>
		Private NotInheritable Class PointsWalk

			Private ReadOnly m_Transport As IObixTransport
			Private ReadOnly m_LobbyUri As Uri
			Private ReadOnly m_BatchUri As Uri
			Private ReadOnly m_Depth As Integer
			Private ReadOnly m_ChunkSize As Integer
			Private ReadOnly m_Gate As SemaphoreSlim
			Private ReadOnly m_Lock As New Object
			Private m_UseBatch As Boolean

			Friend Sub New(transport As IObixTransport, lobbyUri As Uri, batchUri As Uri, depth As Integer, chunkSize As Integer, gate As SemaphoreSlim)

				m_Transport = transport
				m_LobbyUri = lobbyUri
				m_BatchUri = batchUri
				m_Depth = depth
				m_ChunkSize = chunkSize
				m_Gate = gate

				m_UseBatch = batchUri IsNot Nothing

				Found.Depth = depth

			End Sub

			''' <summary>Answer to the browse, gradually formed.</summary>
			Friend ReadOnly Found As New ObixBrowsePoints

			''' <summary>Points found, in order.</summary>
			Friend ReadOnly Points As New List(Of ObixBrowsePoint)

			''' <summary>Nodes stopped at on the way down.</summary>
			Friend ReadOnly Stops As New List(Of String)

			''' <summary>Nodes already seen.</summary>
			Friend ReadOnly Visited As New HashSet(Of String)(StringComparer.Ordinal)

			''' <summary>Nodes found yet to be read.</summary>
			Friend ReadOnly Pending As New List(Of PendingRead)

			''' <summary>Reads requested of the other side until now.</summary>
			Friend Requested As Integer

			''' <summary>Whether the browse has run out of time.</summary>
			Friend TimedOut As Boolean

			''' <summary>Whether stopped still, for having seen enough objects.</summary>
			Friend ObjectsOut As Boolean

			''' <summary>Whether the other side has refused the batch read.</summary>
			Friend Refused As Boolean

			''' <summary>Object read at node found.</summary>
			''' <remarks>A point is added to the list; an object with children is walked one level down, or, at the depth of the walk, counted under <c>Deeper</c> and stopped at.</remarks>
			Friend Sub Visit(obj As ObixObject, base As Uri, at As Uri, name As String, path As String, level As Integer, refDisplayName As String)

				' Level records the deepest level reached.
				Found.Level = Math.Max(Found.Level, level)

				If ValueOf(obj) IsNot Nothing Then

					' A point carried inline without an href of its own is not listed, since it
					' could not be read back on its own.
					If at IsNot Nothing Then

						Dim item = Describe(obj, base, m_LobbyUri)

						item.Href = at.AbsoluteUri
						item.OtherServer = False

						If name.Length > 0 Then item.Name = name
						If item.DisplayName.Length = 0 Then item.DisplayName = If(refDisplayName, "")

						If Points.Count >= MaxPoints Then
							Found.Unlisted += 1
						Else
							Points.Add(New ObixBrowsePoint With {.Item = item, .Path = If(path.Length = 0, SegmentOf(item.Name, at), path), .Level = level})
						End If

					End If

				ElseIf obj.Children.Count <> 0 Then

					' At the depth of the walk, the object's children are not looked at.
					If level >= m_Depth Then

						Found.Deeper += 1

						If at IsNot Nothing Then StopAt(at)

					Else

						For Each child In obj.Children
							Consider(child, base, path, level + 1)
						Next

					End If

				End If

			End Sub

			''' <summary>Decides on a child, one level down.</summary>
			Private Sub Consider(child As ObixObject, base As Uri, parentPath As String, level As Integer)

				Dim uri = HrefOf(child, base)
				' A child on another server is counted and never followed.
				If uri IsNot Nothing AndAlso Not ObixHrefs.SameServer(uri, m_LobbyUri) Then Found.OtherServer += 1 : Return

				' A child whose href has a fragment is handled as if it had no href: it is neither
				' queued nor marked seen.
				If uri IsNot Nothing AndAlso uri.Fragment.Length > 0 Then uri = Nothing

				Dim path = Joined(parentPath, SegmentOf(child.Name, uri))
				Dim name = If(child.Name, "")

				' A Ref is only ever followed, never looked into where it stands, and is dropped
				' when it has no href the walk may follow.
				If child.Kind = ObixKind.Ref Then

					If uri IsNot Nothing Then Enqueue(uri, name, path, level, If(child.DisplayName, ""))

					Return

				End If

				Dim isList = child.Kind = ObixKind.Obj OrElse child.Kind = ObixKind.List
				Dim isPoint = ValueOf(child) IsNot Nothing

				If isPoint OrElse isList Then

					' A point, or an obj or list that carries its children inline, is visited in
					' place; an empty one with an href is read later to see what it holds.
					' Children of other kinds are passed over.
					If isPoint OrElse child.Children.Count > 0 Then

						If uri IsNot Nothing AndAlso Not Visited.Add(VisitKey(uri)) Then Found.Repeated += 1 : Return

						Visit(child, base, uri, name, path, level, "")

					Else

						If uri IsNot Nothing Then Enqueue(uri, name, path, level, If(child.DisplayName, ""))

					End If

				End If

			End Sub

			''' <summary>Queues a node to be read, unless it was seen already or the browse is out of time or objects.</summary>
			Private Sub Enqueue(uri As Uri, name As String, path As String, level As Integer, displayName As String)

				' The node is marked seen before the limits are checked, so a node cut off here is
				' counted once as unread, and later links to it count as repeats.
				If Not Visited.Add(VisitKey(uri)) Then Found.Repeated += 1 : Return

				If TimedOut OrElse Requested >= MaxPoints Then
					' Running out of time takes precedence, so ObjectsOut is set only while time
					' remains.
					If Not TimedOut Then ObjectsOut = True
					Found.Unread += 1
					StopAt(uri)
					Return
				End If

				Requested += 1
				Pending.Add(New PendingRead With {.Uri = uri, .Name = name, .Path = path, .Level = level, .DisplayName = displayName})

			End Sub

			''' <summary>Registers a node where the browse has stopped.</summary>
			''' <remarks>Only the first <see cref="MaxStoppedAt"/> of them are kept, lest the answer run away.</remarks>
			Friend Sub StopAt(uri As Uri)
				If Stops.Count < MaxStoppedAt Then Stops.Add(uri.AbsoluteUri)
			End Sub

			''' <summary>Whether batch reads are still in use.</summary>
			Private Function UseBatch() As Boolean
				' Chunks run concurrently and any of them may turn batch reads off, so the flag is
				' read under the lock.
				SyncLock m_Lock
					Return m_UseBatch
				End SyncLock
			End Function

			''' <summary>Answer to one node read in the walk.</summary>
			Private Shared Function ResultOf(result As ObixObject, base As Uri) As Answer

				If result.Kind = ObixKind.Err Then Return New Answer With {.Failure = "err " & (If(result.Is.Count = 0, "obix:Err", String.Join(" ", result.Is))) & (If(String.IsNullOrEmpty(result.Display), "", ": " & result.Display))}

				Return New Answer With {.Root = result, .Base = base}

			End Function

			''' <summary>Reads one node of the other side, holding a slot of the gate.</summary>
			Friend Async Function GetAsync(uri As Uri, ct As CancellationToken) As Task(Of ObixResponse)

				' The root read runs outside RunAsync, so it takes its own slot of the gate.
				Await m_Gate.WaitAsync(ct).ConfigureAwait(False)

				Try
					Return Await m_Transport.AsideAsync(Net.Http.HttpMethod.Get, uri.AbsoluteUri, Nothing, ct).ConfigureAwait(False)
				Finally
					m_Gate.Release()
				End Try

			End Function

			''' <summary>Reads the pending nodes, in batches where the other side allows it, the rest one by one.</summary>
			Friend Async Function ReadAsync(wave As PendingRead(), answers As Answer(), ct As CancellationToken) As Task

				Dim referenced As New List(Of Integer)

				' The flag lives on the walk, so once a chunk is refused, later chunks and later
				' waves skip the batch and hand their whole chunk to the one-by-one reads.
				If UseBatch() Then

					Dim chunks As New List(Of Integer())

					For start = 0 To wave.Length - 1 Step m_ChunkSize
						chunks.Add(Enumerable.Range(start, Math.Min(m_ChunkSize, wave.Length - start)).ToArray)
					Next

					Await RunAsync(chunks.Count,
					 Function(c)
						 Return BatchAsync(wave, chunks(c), answers, referenced, ct)
					 End Function, ct).ConfigureAwait(False)

				Else

					' Without batch reads every node goes to the one-by-one reads.
					referenced.AddRange(Enumerable.Range(0, wave.Length))

				End If

				' Chunks run side by side and add their leftovers in whatever order they finish;
				' sorting makes the one-by-one reads go in the order the nodes were found.
				referenced.Sort()

				Await RunAsync(referenced.Count,
				 Function(k)
					 Return GetOneAsync(wave(referenced(k)), referenced(k), answers, ct)
				 End Function, ct).ConfigureAwait(False)

			End Function

			''' <summary>Runs <paramref name="count"/> jobs, at most <see cref="MaxInFlight"/> at a time.</summary>
			Private Async Function RunAsync(count As Integer, job As Func(Of Integer, Task), ct As CancellationToken) As Task

				If count = 0 Then Return

				Dim taken As New StrongBox(Of Integer)(-1)
				Dim hands As New List(Of Task)

				For i = 1 To Math.Min(MaxInFlight, count)
					hands.Add(WorkAsync(count, taken, job, ct))
				Next

				Await Task.WhenAll(hands).ConfigureAwait(False)

			End Function

			''' <summary>Takes of the work at hand, a job at a time, until the work runs out.</summary>
			Private Async Function WorkAsync(count As Integer, taken As StrongBox(Of Integer), job As Func(Of Integer, Task), ct As CancellationToken) As Task

				While True

					' The counter starts at -1, so the first increment hands out job 0; each index
					' goes to exactly one worker, and a worker stops at the first index past the
					' end. With MaxInFlight 2 and five jobs, two workers share indices 0 to 4
					' between them.
					Dim k = Threading.Interlocked.Increment(taken.Value)

					If k >= count Then Return

					' Each job holds a slot of the shared gate for its whole run, so the jobs call
					' the transport directly; calling GetAsync from a job would ask for a second
					' slot while already holding one.
					Await m_Gate.WaitAsync(ct).ConfigureAwait(False)

					Try
						Await job(k).ConfigureAwait(False)
					Finally
						m_Gate.Release()
					End Try

				End While

			End Function

			''' <summary>Reads one node of the other side on its own.</summary>
			Private Async Function GetOneAsync(item As PendingRead, index As Integer, answers As Answer(), ct As CancellationToken) As Task

				Dim response = Await m_Transport.AsideAsync(Net.Http.HttpMethod.Get, item.Uri.AbsoluteUri, Nothing, ct).ConfigureAwait(False)

				If Not response.Succeeded Then
					answers(index) = New Answer With {.Failure = ObixReplies.Describe(response)}
				ElseIf response.Document Is Nothing Then
					answers(index) = New Answer With {.Failure = "the server answered no object"}
				Else
					answers(index) = New Answer With {.Root = response.Document.Root, .Base = ObixReplies.BaseOf(response)}
				End If

			End Function

			''' <summary>Reads a chunk of nodes in one batch.</summary>
			''' <remarks>Answers are matched by position when their count agrees with the request, otherwise by href. Nodes left unanswered, or the whole chunk when batch reads are off or refused, are queued in <paramref name="gets"/> to be read one by one.</remarks>
			Private Async Function BatchAsync(wave As PendingRead(), chunk As Integer(), answers As Answer(), gets As List(Of Integer), ct As CancellationToken) As Task

				If Not UseBatch() Then

					SyncLock gets
						gets.AddRange(chunk)
					End SyncLock

					Return

				End If

				Dim request = ObixPollReader.BatchIn(chunk.Select(Function(i) wave(i).Uri.PathAndQuery))
				Dim response = Await m_Transport.AsideAsync(Net.Http.HttpMethod.Post, m_BatchUri.AbsoluteUri, request, ct).ConfigureAwait(False)

				If ObixPollReader.IsUnsupported(response) Then

					SyncLock m_Lock
						m_UseBatch = False
						Refused = True
					End SyncLock

					SyncLock gets
						gets.AddRange(chunk)
					End SyncLock

					Return

				End If

				Dim trouble As String = Nothing

				If Not response.Succeeded Then
					trouble = "a batch read failed: " & ObixReplies.Describe(response)
				ElseIf response.Document Is Nothing OrElse response.Document.Root.Kind <> ObixKind.List Then
					trouble = "the answer to a batch read is not a BatchOut"
				End If

				' A batch that failed as a whole marks every node of the chunk failed, and none of
				' them is retried on its own.
				If trouble IsNot Nothing Then

					For Each i In chunk
						answers(i) = New Answer With {.Failure = trouble}
					Next

					Return

				End If

				Dim out = response.Document.Root
				Dim base = ObixReplies.BaseOf(response)

				' An answer with as many children as the chunk asked for is taken to be in request
				' order; otherwise each child is matched through its resolved href, under the same
				' key the walk uses.
				If out.Children.Count = chunk.Length Then

					For p = 0 To chunk.Length - 1
						answers(chunk(p)) = ResultOf(out.Children(p), base)
					Next

					Return

				End If

				Dim missing As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

				For Each i In chunk
					missing(VisitKey(wave(i).Uri)) = i
				Next

				For Each child In out.Children

					Dim href = If(String.IsNullOrEmpty(child.Href), Nothing, ObixHrefs.Resolve(base, child.Href))
					Dim i As Integer

					If href IsNot Nothing AndAlso missing.Remove(VisitKey(WithoutUserInfo(href)), i) Then answers(i) = ResultOf(child, base)

				Next

				SyncLock gets
					' Whatever the batch left unanswered is read again one by one.
					gets.AddRange(missing.Values)
				End SyncLock

			End Function

		End Class

		''' <summary>Browses what a <c>href</c> shows.</summary>
		Friend Shared Async Function PointsAsync(transport As IObixTransport, lobbyUri As Uri, batchUri As Uri, href As String, depth As Integer, chunkSize As Integer, gate As SemaphoreSlim, timeLimit As TimeSpan, ct As CancellationToken) As Task(Of ObixBrowsePoints)

			ArgumentNullException.ThrowIfNull(transport, "transport")
			ArgumentNullException.ThrowIfNull(lobbyUri, "lobbyUri")
			ArgumentNullException.ThrowIfNull(gate, "gate")

			If depth < 1 OrElse depth > MaxDepth Then Throw New ArgumentOutOfRangeException("depth")

			Dim text = If(href, "").Trim
			Dim uri = If(text.Length = 0, lobbyUri, ObixHrefs.Resolve(lobbyUri, text))

			If uri Is Nothing Then Return New ObixBrowsePoints With {.Failure = "the href is not a URI; not read"}
			If Not ObixHrefs.SameServer(uri, lobbyUri) Then Return New ObixBrowsePoints With {.Failure = "the href is on another server than the Lobby; not read"}

			uri = WithoutUserInfo(uri)

			' A chunk size of zero would give a loop step that never advances, so it is raised to
			' one.
			Dim walk As New PointsWalk(transport, lobbyUri, batchUri, depth, Math.Max(1, chunkSize), gate)

			Using limit = CancellationTokenSource.CreateLinkedTokenSource(ct)

				limit.CancelAfter(timeLimit)

				Dim response As ObixResponse

				Try
					response = Await walk.GetAsync(uri, limit.Token).ConfigureAwait(False)
				Catch ex As OperationCanceledException When Not ct.IsCancellationRequested
					Return New ObixBrowsePoints With {.Failure = "the href was not read within " & Seconds(timeLimit)}
				End Try

				If Not response.Succeeded Then Return New ObixBrowsePoints With {.Failure = ObixReplies.Describe(response)}
				If response.Document Is Nothing Then Return New ObixBrowsePoints With {.Failure = "the server answered no object"}

				Dim root = response.Document.Root
				Dim base = ObixReplies.BaseOf(response)
				Dim at = WithoutUserInfo(If(response.Uri, uri))

				Dim found = walk.Found

				found.Object = Describe(root, base, lobbyUri)
				found.Object.Href = at.AbsoluteUri
				found.Object.OtherServer = False
				found.Read = 1

				' The root read counts against the limit on reads.
				walk.Requested = 1
				' Both the href asked for and the one the server answered from are marked seen, so
				' a child linking back to the root by either form is not read again.
				walk.Visited.Add(VisitKey(uri))
				walk.Visited.Add(VisitKey(at))

				walk.Visit(root, base, at, If(root.Name, ""), "", 0, "")

				' Each pass reads one wave of the nodes found so far; the list is emptied before
				' the answers are visited, since visiting fills it with the next wave.
				While walk.Pending.Count > 0 AndAlso Not walk.TimedOut

					Dim wave = walk.Pending.ToArray
					walk.Pending.Clear()

					Dim answers(0 To wave.Length - 1) As Answer

					Try
						Await walk.ReadAsync(wave, answers, limit.Token).ConfigureAwait(False)
					Catch ex As OperationCanceledException When Not ct.IsCancellationRequested
						walk.TimedOut = True
					End Try

					For p = 0 To wave.Length - 1

						Dim item = wave(p)
						Dim answer = answers(p)

						' A node with no answer was cut off by the time limit; nodes that did
						' answer before it ran out are still visited.
						If answer Is Nothing Then

							found.Unread += 1
							walk.StopAt(item.Uri)

						ElseIf answer.Failure IsNot Nothing Then

							found.Failed += 1
							If found.FirstFailure.Length = 0 Then found.FirstFailure = item.Uri.AbsoluteUri & ": " & answer.Failure

						Else

							found.Read += 1
							walk.Visit(answer.Root, answer.Base, item.Uri, item.Name, item.Path, item.Level, item.DisplayName)

						End If

					Next

				End While

			End Using

			Dim result = walk.Found

			result.Points = walk.Points
			result.StoppedAt = walk.Stops
			result.Batch = batchUri IsNot Nothing AndAlso Not walk.Refused
			result.BatchRefused = walk.Refused
			' Only one reason is named, in this order: time, objects, points, depth.
			result.Cut = If(walk.TimedOut, "time", If(walk.ObjectsOut, "objects", If(result.Unlisted > 0, "points", If(result.Deeper > 0, "depth", ""))))

			Return result

		End Function

		''' <summary>Reads the points a set of hrefs bear.</summary>
		Friend Shared Async Function ReadPointsAsync(transport As IObixTransport, lobbyUri As Uri, batchUri As Uri, hrefs As IReadOnlyList(Of String), chunkSize As Integer, gate As SemaphoreSlim, timeLimit As TimeSpan, ct As CancellationToken) As Task(Of ObixPointReads)

			ArgumentNullException.ThrowIfNull(transport, "transport")
			ArgumentNullException.ThrowIfNull(lobbyUri, "lobbyUri")
			ArgumentNullException.ThrowIfNull(hrefs, "hrefs")
			ArgumentNullException.ThrowIfNull(gate, "gate")

			Dim points(0 To hrefs.Count - 1) As ObixPointRead

			Dim pending As New List(Of PendingRead)
			Dim origin As New List(Of Integer)

			For i = 0 To hrefs.Count - 1

				Dim text = If(hrefs(i), "").Trim

				points(i) = New ObixPointRead With {.Given = text}

				Dim resolved = If(text.Length = 0, Nothing, ObixHrefs.Resolve(lobbyUri, text))

				If resolved Is Nothing OrElse (resolved.Scheme <> Uri.UriSchemeHttp AndAlso resolved.Scheme <> Uri.UriSchemeHttps) Then
					points(i).Failure = "the href is not a URI; not read"
				ElseIf Not ObixHrefs.SameServer(resolved, lobbyUri) Then
					points(i).Failure = "the href is on another server than the Lobby; not read"
				Else
					pending.Add(New PendingRead With {.Uri = WithoutUserInfo(resolved), .Name = "", .Path = "", .DisplayName = ""})
					' origin maps each pending read back to its place in hrefs, so answers land in
					' the order given even though some hrefs are never read.
					origin.Add(i)
				End If

			Next

			' A depth of one is enough here: only ReadAsync is used, and nothing is visited.
			Dim walk As New PointsWalk(transport, lobbyUri, batchUri, 1, Math.Max(1, chunkSize), gate)
			Dim wave = pending.ToArray
			Dim answers(0 To wave.Length - 1) As Answer

			Using limit = CancellationTokenSource.CreateLinkedTokenSource(ct)

				limit.CancelAfter(timeLimit)

				Try
					Await walk.ReadAsync(wave, answers, limit.Token).ConfigureAwait(False)
				Catch ex As OperationCanceledException When Not ct.IsCancellationRequested
					' Time ran out: the points not read yet stay without an answer.
				End Try

			End Using

			For p = 0 To wave.Length - 1

				Dim point = points(origin(p))
				Dim answer = answers(p)
				Dim uri = wave(p).Uri

				If answer Is Nothing Then

					point.Failure = "not read within " & Seconds(timeLimit)

				ElseIf answer.Failure IsNot Nothing Then

					point.Failure = answer.Failure

				ElseIf ValueOf(answer.Root) Is Nothing Then

					point.Failure = "it is no point: not a value, nor an obj whose out child is one"

				Else

					point.Item = Describe(answer.Root, answer.Base, lobbyUri)
					point.Item.Href = uri.AbsoluteUri
					point.Item.OtherServer = False
					point.Relative = RelativeTo(lobbyUri, uri)

				End If

			Next

			Return New ObixPointReads With {.Points = points, .BatchRefused = walk.Refused}

		End Function

		''' <summary>Children of a node.</summary>
		''' <remarks>Reads the object once and lists the children it carries, at most <see cref="MaxChildren"/> of them, without following their hrefs.</remarks>
		Friend Shared Async Function ChildrenAsync(transport As IObixTransport, lobbyUri As Uri, href As String, ct As CancellationToken) As Task(Of ObixBrowseChildren)

			ArgumentNullException.ThrowIfNull(transport, "transport")
			ArgumentNullException.ThrowIfNull(lobbyUri, "lobbyUri")

			Dim text = If(href, "").Trim
			Dim uri = If(text.Length = 0, lobbyUri, ObixHrefs.Resolve(lobbyUri, text))

			If uri Is Nothing Then Return Failed("the href is not a URI; not read")
			If Not ObixHrefs.SameServer(uri, lobbyUri) Then Return Failed("the href is on another server than the Lobby; not read")

			Dim response = Await transport.AsideAsync(Net.Http.HttpMethod.Get, WithoutUserInfo(uri).AbsoluteUri, Nothing, ct).ConfigureAwait(False)

			If Not response.Succeeded Then Return Failed(ObixReplies.Describe(response))
			If response.Document Is Nothing Then Return Failed("the server answered no object")

			Dim obj = response.Document.Root
			Dim base = ObixReplies.BaseOf(response)
			' Total counts every child, including those past the ones listed.
			Dim found As New ObixBrowseChildren With {.Total = obj.Children.Count, .Cut = obj.Children.Count > MaxChildren}

			found.Object = Describe(obj, base, lobbyUri)
			found.Object.Href = WithoutUserInfo(If(response.Uri, uri)).AbsoluteUri
			found.Object.OtherServer = False

			Dim children As New List(Of ObixBrowseItem)(Math.Min(obj.Children.Count, MaxChildren))

			For Each child In obj.Children

				If children.Count = MaxChildren Then Exit For

				Dim item = Describe(child, base, lobbyUri)

				If item.OtherServer Then found.OtherServer += 1

				children.Add(item)

			Next

			found.Children = children

			Return found

		End Function

	End Class

End Namespace
