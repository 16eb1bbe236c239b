Imports System.Net.Http
Imports System.Threading
Imports System.Xml
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ' One object owns every watch that one Lobby connection has open.
    '
    ' Every tag that wants the same polling rate is added to the same watch, so
    ' a server with a thousand tags on one rate is one watch, polled whole once
    ' per rate - it is not read tag by tag. A tag on another rate is on another
    ' watch, polled the same way.
    '
    ' A watch that cannot be made, a remove or an add that fails - the watch is
    ' tried again one rate later instead of being given up on. A watch that the
    ' server lost is made again and its hrefs are added again.
    '
    ' All the state sits behind one lock. No request to the server is sent
    ' with the lock held.
    Friend NotInheritable Class ObixWatchManager
        Implements IObixReader

        ' One href on one watch, with the tags that read it.
        Private NotInheritable Class WatchedHref
            Public ReadOnly Href As String
            Public ReadOnly Key As String
            Public ReadOnly Tags As New HashSet(Of String)
            ' The href is on the server's watch.
            Public OnServer As Boolean
            ' The href is still to be added to the server's watch.
            Public NeedsAdd As Boolean = True
            ' Set when the href is read as a feed; it is added with this filter.
            Public Filter As ObixObject
            Public FeedReader As IObixFeedReader

            Public Sub New(href As String, key As String)
                Me.Href = href
                Me.Key = key
            End Sub
        End Class

        Private NotInheritable Class Watch
            Public ReadOnly RateMs As Long
            Public ReadOnly Items As New Dictionary(Of String, WatchedHref)(StringComparer.Ordinal)
            Public ReadOnly Removing As New Dictionary(Of String, String)(StringComparer.Ordinal)
            ' The URI of this watch, or Nothing if it was never made or was just lost.
            Public Uri As Uri
            Public AddUri As Uri
            Public RemoveUri As Uri
            Public PollUri As Uri
            Public RefreshUri As Uri
            Public DeleteUri As Uri
            Public LeaseUri As Uri
            Public Writable As Boolean
            ' The lease last written, in seconds.
            Public LeaseSent As Long
            Public NextDue As Long
            Public RetryAt As Long
            Public Dirty As Boolean
            Public Running As Boolean
            Public Refresh As Boolean
            ' What was last reported about this watch.
            Public LastError As String = ""
            ' When the lease was last written, on the clock.
            Public LeaseWrittenAt As Long
            ' The length of the lease in milliseconds.
            Public LeaseMs As Long
            ' The bufferDelay and bufferPolicy of the watch have been written.
            Public BufferSet As Boolean
            Public BufferDelayUri As Uri
            Public BufferPolicyUri As Uri
            Public BufferDelay As TimeSpan?
            Public Policy As String = ""
            Public PolicyWritable As Boolean
            ' Only one delivery at a time on a push server.
            Public ReadOnly Delivering As New SemaphoreSlim(1, 1)

            Public Sub New(rateMs As Long, nextDue As Long)
                Me.RateMs = rateMs
                Me.NextDue = nextDue
            End Sub
        End Class

        Private NotInheritable Class TagPlace
            Public ReadOnly Watch As Watch
            Public ReadOnly Item As WatchedHref

            Public Sub New(watch As Watch, item As WatchedHref)
                Me.Watch = watch
                Me.Item = item
            End Sub
        End Class

        Friend Sub New(session As IObixTransport, lobby As ObixLobbyInfo, settings As ObixReadSettings, clock As Func(Of Long), onValue As Func(Of ObixReadValue, Task), onBad As Action(Of IReadOnlyList(Of String), String), Optional counters As ObixDriverCounters = Nothing, Optional pushed As Boolean = False)
            If session Is Nothing Then Throw New ArgumentNullException("session")
            If lobby Is Nothing Then Throw New ArgumentNullException("lobby")
            If settings Is Nothing Then Throw New ArgumentNullException("settings")
            If clock Is Nothing Then Throw New ArgumentNullException("clock")
            If onValue Is Nothing Then Throw New ArgumentNullException("onValue")
            If onBad Is Nothing Then Throw New ArgumentNullException("onBad")
            m_Session = session
            m_Lobby = lobby
            m_Settings = settings
            m_Clock = clock
            m_OnValue = onValue
            m_OnBad = onBad
            m_Counters = If(counters, New ObixDriverCounters())
            m_Pushed = pushed
        End Sub

        Private ReadOnly m_Session As IObixTransport
        Private ReadOnly m_Lobby As ObixLobbyInfo
        Private ReadOnly m_Settings As ObixReadSettings
        ' The monotonic clock, in milliseconds.
        Private ReadOnly m_Clock As Func(Of Long)
        Private ReadOnly m_OnValue As Func(Of ObixReadValue, Task)
        ' Reports an error for the tags.
        Private ReadOnly m_OnBad As Action(Of IReadOnlyList(Of String), String)
        Private ReadOnly m_Lock As New Object()
        Private ReadOnly m_Watches As New Dictionary(Of Long, Watch)()
        ' Where a tag sits on a href. Each tag is one place only.
        Private ReadOnly m_Tags As New Dictionary(Of String, TagPlace)()
        Private ReadOnly m_Cycles As New List(Of Task)()
        Private ReadOnly m_Stop As New CancellationTokenSource()
        Private ReadOnly m_Counters As ObixDriverCounters
        Private m_Stopped As Boolean
        Private m_Skipped As Long
        Private ReadOnly m_Pushed As Boolean
        ' The Updates being delivered, so that a stop waits for them.
        Private ReadOnly m_Pushes As New List(Of Task)()

        Private Const ViolatePolicy As String = "violate"
        ' A feed is read on the watch of this rate.
        Private Const FeedRateMs As Long = 1000
        ' One reading of the watch service at a time; the make URI it finds serves every watch.
        Private ReadOnly m_MakeGate As New SemaphoreSlim(1, 1)
        Private m_MakeUri As Uri

        Friend ReadOnly Property Pushed As Boolean
            Get
                Return m_Pushed
            End Get
        End Property

        Friend Function BufferDelayOf(rateSeconds As Double) As TimeSpan?
            SyncLock m_Lock
                Dim w As Watch = Nothing
                If Not m_Watches.TryGetValue(CLng(Math.Ceiling(rateSeconds * 1000)), w) Then Return Nothing
                Return w.BufferDelay
            End SyncLock
        End Function

        Friend Function BufferPolicyOf(rateSeconds As Double) As String
            SyncLock m_Lock
                Dim w As Watch = Nothing
                If Not m_Watches.TryGetValue(CLng(Math.Ceiling(rateSeconds * 1000)), w) Then Return ""
                Return w.Policy
            End SyncLock
        End Function

        Friend ReadOnly Property WatchCount As Integer
            Get
                SyncLock m_Lock
                    Return m_Watches.Values.Where(Function(w) w.Uri IsNot Nothing).Count()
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
        Friend Sub SetTag(tag As String, href As String, rateSeconds As Double) Implements IObixReader.SetTag
            If tag Is Nothing Then Throw New ArgumentNullException("tag")
            If Not (rateSeconds > 0) OrElse Not (rateSeconds <= Integer.MaxValue) Then Throw New ArgumentOutOfRangeException("rateSeconds", rateSeconds, "A watched tag needs a polling rate.")
            Dim rateMs As Long = CLng(Math.Ceiling(rateSeconds * 1000))
            Dim uri As Uri = ObixHrefs.Resolve(m_Lobby.LobbyUri, href)
            Dim errorText As String = Nothing
            If uri Is Nothing Then
                errorText = "the href " & href & " is not a URI"
            ElseIf Not ObixHrefs.SameServer(m_Lobby.LobbyUri, uri) Then
                errorText = "the href " & href & " is not on the Lobby's server"
            End If

            SyncLock m_Lock
                If m_Stopped Then Exit Sub
                If errorText IsNot Nothing Then
                    Detach(tag)
                Else
                    Dim key As String = ObixReplies.KeyOf(uri)
                    Dim place As TagPlace = Nothing
                    If m_Tags.TryGetValue(tag, place) Then
                        If place.Watch.RateMs = rateMs AndAlso place.Item.Key = key Then Exit Sub
                        Detach(tag)
                    End If
                    Attach(tag, uri.PathAndQuery, key, rateMs)
                End If
            End SyncLock

            If errorText IsNot Nothing Then ReportBad({tag}, errorText)
        End Sub
        Friend Sub RemoveTag(tag As String) Implements IObixReader.RemoveTag
            If tag Is Nothing Then Throw New ArgumentNullException("tag")
            SyncLock m_Lock
                If m_Stopped Then Exit Sub
                Detach(tag)
            End SyncLock
        End Sub
        ' uri is the feed href to read and reader is where its values go. The answer is
        ' false if the manager is stopped or another reader already reads this href as a feed.
        Friend Function SetFeed(uri As Uri, filter As ObixObject, reader As IObixFeedReader) As Boolean
            If uri Is Nothing Then Throw New ArgumentNullException("uri")
            If filter Is Nothing Then Throw New ArgumentNullException("filter")
            If reader Is Nothing Then Throw New ArgumentNullException("reader")
            SyncLock m_Lock
                If m_Stopped Then Return False
                Dim w As Watch = WatchFor(FeedRateMs)
                Dim it As WatchedHref = ItemOn(w, uri.PathAndQuery, ObixReplies.KeyOf(uri))
                If it.FeedReader IsNot Nothing AndAlso it.FeedReader IsNot reader Then Return False
                it.Filter = filter
                it.FeedReader = reader
                it.NeedsAdd = True
                w.Dirty = True
                Return True
            End SyncLock
        End Function

        Friend Sub RemoveFeed(uri As Uri, reader As IObixFeedReader)
            If uri Is Nothing Then Throw New ArgumentNullException("uri")
            If reader Is Nothing Then Throw New ArgumentNullException("reader")
            SyncLock m_Lock
                If m_Stopped Then Exit Sub
                Dim w As Watch = Nothing
                Dim it As WatchedHref = Nothing
                If Not m_Watches.TryGetValue(FeedRateMs, w) OrElse Not w.Items.TryGetValue(ObixReplies.KeyOf(uri), it) Then Exit Sub
                If it.FeedReader Is reader Then DropFeed(w, it)
            End SyncLock
        End Sub

        ' Takes the feed off an href; an href with no tags left is removed from the server's watch.
        Private Shared Sub DropFeed(w As Watch, item As WatchedHref)
            item.Filter = Nothing
            item.FeedReader = Nothing
            If item.Tags.Count = 0 Then
                w.Items.Remove(item.Key)
                If item.OnServer Then w.Removing(item.Key) = item.Href
            Else
                item.NeedsAdd = True
            End If
            w.Dirty = True
        End Sub

        Friend Function TickAsync() As Task Implements IObixReader.TickAsync
            Dim cycles As New List(Of Task)()
            SyncLock m_Lock
                If m_Stopped Then Return Task.CompletedTask
                m_Cycles.RemoveAll(Function(c) c.IsCompleted)
                Dim now As Long = m_Clock()
                For Each w In m_Watches.Values
                    ' A rate whose cycle is overdue takes this tick once
                    ' only, and NextDue is moved to the next whole rate
                    ' beyond now.
                    Dim due As Boolean = now >= w.NextDue
                    If due Then w.NextDue += w.RateMs * ((now - w.NextDue) \ w.RateMs + 1)
                    If w.Running Then
                        If due Then m_Skipped += 1
                    ElseIf due OrElse (w.Dirty AndAlso now >= w.RetryAt) Then
                        w.Running = True
                        w.Dirty = False
                        w.RetryAt = 0
                        cycles.Add(Task.Run(Function() CycleAsync(w, due)))
                    End If
                Next
                m_Cycles.AddRange(cycles)
            End SyncLock
            ' Wait only for the cycles that this tick started.
            Return Task.WhenAll(cycles)
        End Function

        Friend Function ShutdownAsync() As Task Implements IObixReader.ShutdownAsync
            Return StopAsync(True)
        End Function
        Friend Function AbandonAsync() As Task Implements IObixReader.AbandonAsync
            Return StopAsync(False)
        End Function

        Private Sub Attach(tag As String, href As String, key As String, rateMs As Long)
            Dim w As Watch = WatchFor(rateMs)
            Dim it As WatchedHref = ItemOn(w, href, key)
            it.NeedsAdd = True
            it.Tags.Add(tag)
            w.Dirty = True
            m_Tags(tag) = New TagPlace(w, it)
        End Sub

        Private Function WatchFor(rateMs As Long) As Watch
            Dim w As Watch = Nothing
            If Not m_Watches.TryGetValue(rateMs, w) Then
                w = New Watch(rateMs, m_Clock() + rateMs)
                m_Watches.Add(rateMs, w)
            End If
            Return w
        End Function

        Private Shared Function ItemOn(w As Watch, href As String, key As String) As WatchedHref
            Dim it As WatchedHref = Nothing
            If Not w.Items.TryGetValue(key, it) Then
                it = New WatchedHref(href, key) With {.OnServer = w.Removing.Remove(key)}
                w.Items.Add(key, it)
            End If
            Return it
        End Function

        Private Sub Detach(tag As String)
            Dim place As TagPlace = Nothing
            If Not m_Tags.Remove(tag, place) Then Exit Sub
            Dim it As WatchedHref = place.Item
            it.Tags.Remove(tag)
            ' An href that is still read by a feed stays.
            If it.Tags.Count <= 0 AndAlso it.Filter Is Nothing Then
                place.Watch.Items.Remove(it.Key)
                If it.OnServer Then place.Watch.Removing(it.Key) = it.Href
                place.Watch.Dirty = True
            End If
        End Sub

        ' True when half the granted lease has passed since it was last written.
        Private Function LeaseHalfGone(w As Watch) As Boolean
            SyncLock m_Lock
                Return m_Clock() - w.LeaseWrittenAt >= Math.Max(1, w.LeaseMs) \ 2
            End SyncLock
        End Function

        ' Store that the watch was lost.
        Private Function Lose(w As Watch, made As Boolean) As Boolean
            SyncLock m_Lock
                For Each it In w.Items.Values
                    it.OnServer = False
                    it.NeedsAdd = True
                Next
                w.Removing.Clear()
                w.Uri = Nothing
                w.LeaseSent = 0
                w.Refresh = False
                w.BufferSet = False
                w.BufferDelay = Nothing
                w.Policy = ""
            End SyncLock
            TellGap(w)
            Dim text As String = "the watch for the " & RateText(w) & " s rate was lost, making it again"
            Report(w, text)
            If Not made Then Return True
            ReportBad(AllTags(w), text)
            Retry(w)
            Return False
        End Function

        ' True when the server no longer knows the watch.
        Private Shared Function IsLost(reply As ObixResponse) As Boolean
            If reply.StatusCode = 404 Then Return True
            Return reply.Failure = ObixFailure.Err AndAlso reply.Document IsNot Nothing AndAlso ObixContracts.Implements(reply.Document.Root, "obix:BadUriErr")
        End Function
        Private Function WantedLease() As Long
            Dim maxRate As Long
            SyncLock m_Lock
                maxRate = If(m_Watches.Count = 0, 0, m_Watches.Keys.Max())
            End SyncLock
            Return Math.Max(m_Settings.LeaseSeconds, CLng(Math.Ceiling((maxRate + m_Session.TimeoutMs) / 1000.0)) + 1)
        End Function

        ' Get the time from the Reply of a lease.
        Private Shared Function ReltimeIn(reply As ObixResponse) As TimeSpan?
            Dim val As String = reply.Document?.Root?.Val
            If String.IsNullOrEmpty(val) Then Return Nothing
            Try
                Return XmlConvert.ToTimeSpan(val)
            Catch ex As FormatException
                Return Nothing
            End Try
        End Function

        ' Send a value to a feed reader.
        Private Sub HandOver(w As Watch, value As ObixReadValue)
            Dim reader As IObixFeedReader = value.FeedReader
            SyncLock m_Lock
                If reader Is Nothing OrElse Not w.Items.Values.Any(Function(i) i.FeedReader Is reader) Then Exit Sub
            End SyncLock
            If value.Addressed.Kind = ObixKind.Feed Then
                reader.FeedAnswered(value)
                Exit Sub
            End If
            RefuseFeed(w, reader, "the answer is of the kind " & ObixKinds.ToName(value.Addressed.Kind))
        End Sub

        ' Takes the feed of a reader off the watch and tells the reader why.
        Private Sub RefuseFeed(w As Watch, reader As IObixFeedReader, reason As String)
            SyncLock m_Lock
                Dim it As WatchedHref = w.Items.Values.FirstOrDefault(Function(i) i.FeedReader Is reader)
                If it Is Nothing Then Exit Sub
                DropFeed(w, it)
            End SyncLock
            reader.FeedRefused(reason)
        End Sub

        ' Refuses every feed on the watch.
        Private Sub RefuseFeeds(w As Watch, reason As String)
            For Each reader In FeedReaders(w)
                RefuseFeed(w, reader, reason)
            Next
        End Sub
        Private Sub TellGap(w As Watch)
            For Each reader In FeedReaders(w)
                reader.FeedGap()
            Next
        End Sub
        ' Get every feed reader the watch is waiting on.
        Private Function FeedReaders(w As Watch) As List(Of IObixFeedReader)
            SyncLock m_Lock
                Return w.Items.Values.Where(Function(i) i.FeedReader IsNot Nothing).Select(Function(i) i.FeedReader).ToList()
            End SyncLock
        End Function
        Private Sub DropUpdate(update As ObixObject)
            Dim n As Integer = If(update.Child("values")?.Children.Count, 0)
            For i As Integer = 1 To n
                m_Counters.ValueWithNoTag()
            Next
            m_Session.Log.Transaction(Prefix() & "an Update for " & If(String.IsNullOrEmpty(update.Href), "no href", update.Href) & ", which is no watch open here, dropped with its " & CStr(n) & " values")
        End Sub
        ' Get all values from a document that a watch contains.
        ' answered collects the keys that the reply gave a value for, or is
        ' Nothing when they are not needed.
        Private Function Collect(w As Watch, reply As ObixResponse, answered As HashSet(Of String)) As List(Of ObixReadValue)
            Dim values As New List(Of ObixReadValue)
            Dim group As ObixObject = reply.Document?.Root?.Child("values")
            If group Is Nothing Then Return values
            Dim baseUri As Uri = ObixReplies.BaseOf(reply)
            For Each item As ObixObject In group.Children
                Dim itemUri As Uri = ObixHrefs.Resolve(baseUri, item.Href)
                Dim it As WatchedHref = Nothing
                If itemUri Is Nothing OrElse Not w.Items.TryGetValue(ObixReplies.KeyOf(itemUri), it) Then
                    m_Counters.ValueWithNoTag()
                    Continue For
                End If
                answered?.Add(it.Key)
                If it.Filter IsNot Nothing Then values.Add(New ObixReadValue() With {.Feed = True, .FeedReader = it.FeedReader, .Addressed = item, .DocumentRoot = reply.Document.Root, .BaseUri = baseUri})
                If it.Tags.Count > 0 Then values.Add(New ObixReadValue() With {.Tags = it.Tags.ToArray(), .Addressed = item, .DocumentRoot = reply.Document.Root, .BaseUri = itemUri})
            Next
            Return values
        End Function

        ' Tries the watch again one rate from now.
        Private Sub Retry(w As Watch)
            SyncLock m_Lock
                w.Dirty = True
                w.RetryAt = m_Clock() + w.RateMs
            End SyncLock
        End Sub
        ' The limit of items per request.
        Private Function ChunkSize() As Integer
            Return Math.Max(1, m_Settings.MaxItemsPerRequest)
        End Function
        Private Function AllTags(w As Watch) As List(Of String)
            SyncLock m_Lock
                Return w.Items.Values.SelectMany(Function(i) i.Tags).ToList()
            End SyncLock
        End Function

        ' Gets the tags of these hrefs.
        Private Function TagsOf(items As IEnumerable(Of WatchedHref)) As List(Of String)
            SyncLock m_Lock
                Return items.SelectMany(Function(i) i.Tags).ToList()
            End SyncLock
        End Function
        Private Sub ReportBad(tags As IReadOnlyList(Of String), reason As String)
            ' Report an error for the tags.
            If tags.Count = 0 Then Exit Sub
            Try
                m_OnBad(tags, reason)
            Catch ex As Exception
                m_Session.Log.Error(Prefix() & ex.Message)
            End Try
        End Sub

        Private Sub Report(w As Watch, message As String)
            SyncLock m_Lock
                ' An error is logged once until it changes.
                If w.LastError = message Then Exit Sub
                w.LastError = message
            End SyncLock
            m_Session.Log.Error(Prefix() & message)
        End Sub
        Private Sub Warn(message As String)
            m_Session.Log.Error(Prefix() & "warning, " & message)
        End Sub
        Private Function Prefix() As String
            Return "oBIX driver interface " & m_Session.InterfaceName & ": "
        End Function
        Private Shared Function RateText(w As Watch) As String
            Return (w.RateMs / 1000.0).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ' Get the href of an operation of the server
        Private Shared Function OpUri(parent As ObixObject, parentUri As Uri, name As String) As Uri
            Dim child As ObixObject = parent.Child(name)
            Dim uri As Uri = If(child Is Nothing OrElse String.IsNullOrEmpty(child.Href), Nothing, ObixHrefs.Resolve(parentUri, child.Href))
            Return If(uri, ObixHrefs.Resolve(parentUri, name))
        End Function

        Private Shared Function WatchIn(hrefs As IEnumerable(Of String)) As ObixObject
            Return WatchInOf(hrefs.Select(Function(href) New ObixObjectBuilder(ObixKind.Uri) With {.Val = href}.Build()))
        End Function
        Private Shared Function FeedIn(href As String, filter As ObixObject) As ObixObject
            Dim item As New ObixObjectBuilder(ObixKind.Uri) With {.Val = href}
            item.Children.Add(filter)
            Return WatchInOf({item.Build()})
        End Function
        ' The body of an add and a remove, and the param that an AddFeed sends.
        Private Shared Function WatchInOf(items As IEnumerable(Of ObixObject)) As ObixObject
            Dim hrefs As New ObixObjectBuilder(ObixKind.List) With {.Name = "hrefs"}
            hrefs.Of.Add("obix:WatchInItem")
            hrefs.Children.AddRange(items)
            Dim body As New ObixObjectBuilder(ObixKind.Obj)
            body.Is.Add("obix:WatchIn")
            body.Children.Add(hrefs.Build())
            Return body.Build()
        End Function

        Private Async Function StopAsync(delete As Boolean) As Task
            Dim work As Task()
            Dim watches As List(Of Watch)
            SyncLock m_Lock
                If m_Stopped Then Return
                m_Stopped = True
                ' Wait for the recurring cycles and for the Updates being delivered.
                work = m_Cycles.Concat(m_Pushes).ToArray()
            End SyncLock
            m_Stop.Cancel()
            Await Task.WhenAll(work).ConfigureAwait(False)
            SyncLock m_Lock
                watches = m_Watches.Values.Where(Function(w) w.Uri IsNot Nothing).ToList()
                m_Watches.Clear()
                m_Tags.Clear()
            End SyncLock
            If delete Then Await Task.WhenAll(watches.Select(AddressOf DeleteAsync)).ConfigureAwait(False)
            m_Stop.Dispose()
        End Function

        Private Async Function CycleAsync(w As Watch, due As Boolean) As Task
            Try
                ' A pass that lost its watch runs once more at once to make it again.
                If Await PassAsync(w, due).ConfigureAwait(False) Then
                    Await PassAsync(w, False).ConfigureAwait(False)
                End If
            Catch ex As OperationCanceledException When m_Stop.IsCancellationRequested
            Catch ex As Exception
                Report(w, "the watch for the " & RateText(w) & " s rate failed: " & ex.Message)
                Retry(w)
            Finally
                SyncLock m_Lock
                    w.Running = False
                End SyncLock
            End Try
        End Function

        Private Async Function PassAsync(w As Watch, poll As Boolean) As Task(Of Boolean)
            Dim ct As CancellationToken = m_Stop.Token
            ct.ThrowIfCancellationRequested()
            Dim empty As Boolean
            SyncLock m_Lock
                ' An empty watch is deleted on the server and forgotten, so
                ' that it is not made again like one that was lost.
                empty = w.Items.Count = 0
                If empty Then m_Watches.Remove(w.RateMs)
            End SyncLock
            If empty Then
                If w.Uri IsNot Nothing Then Await DeleteAsync(w).ConfigureAwait(False)
                Return False
            End If
            If Await RemoveAsync(w, ct).ConfigureAwait(False) Then Return Lose(w, False)
            ' A watch is made only when it has some href to watch.
            Dim made As Boolean = (w.Uri Is Nothing)
            If made Then
                Dim errorText As String = Await MakeAsync(w, ct).ConfigureAwait(False)
                If errorText IsNot Nothing Then
                    Report(w, errorText)
                    ReportBad(AllTags(w), errorText)
                    RefuseFeeds(w, errorText)
                    Retry(w)
                    Return False
                End If
            End If
            Dim leaseWanted As Long = WantedLease()
            If w.LeaseSent <> leaseWanted AndAlso Await WriteLeaseAsync(w, leaseWanted, ct).ConfigureAwait(False) Then Return Lose(w, made)
            ' On a push server the bufferDelay and bufferPolicy are written once per watch.
            If m_Pushed AndAlso Not w.BufferSet AndAlso Await WriteBufferAsync(w, ct).ConfigureAwait(False) Then Return Lose(w, made)
            If Await AddAsync(w, ct).ConfigureAwait(False) Then Return Lose(w, made)
            If Await AddFeedAsync(w, ct).ConfigureAwait(False) Then Return Lose(w, made)
            ' A pass that just made the watch has its values from the adds.
            ' A push server is not polled; only its lease is kept.
            If poll AndAlso Not made Then
                If m_Pushed Then
                    If LeaseHalfGone(w) AndAlso Await WriteLeaseAsync(w, leaseWanted, ct).ConfigureAwait(False) Then Return Lose(w, False)
                ElseIf Await PollAsync(w, ct).ConfigureAwait(False) Then
                    Return Lose(w, False)
                End If
            End If
            Return False
        End Function

        Private Async Function RemoveAsync(w As Watch, ct As CancellationToken) As Task(Of Boolean)
            ' Removes the hrefs that no longer have a tag, one chunk at a time.
            Dim chunk As KeyValuePair(Of String, String)()
            Do
                SyncLock m_Lock
                    chunk = w.Removing.Take(ChunkSize()).ToArray()
                End SyncLock
                If chunk.Length = 0 Then Return False
                Dim reply As ObixResponse = Await m_Session.PostAsync(w.RemoveUri.AbsoluteUri, WatchIn(chunk.Select(Function(p) p.Value)), ct).ConfigureAwait(False)
                If IsLost(reply) Then Return True
                If Not reply.Succeeded Then
                    Report(w, "a remove from the " & RateText(w) & " s watch failed: " & ObixReplies.Describe(reply))
                    Retry(w)
                    Return False
                End If
                SyncLock m_Lock
                    For Each p In chunk
                        w.Removing.Remove(p.Key)
                    Next
                End SyncLock
            Loop
        End Function

        Private Async Function MakeAsync(w As Watch, ct As CancellationToken) As Task(Of String)
            ' Returns Nothing on success, else the error.
            If m_Lobby.WatchServiceUri Is Nothing Then Return "the server has no watch service"
            Await m_MakeGate.WaitAsync(ct).ConfigureAwait(False)
            Dim makeUri As Uri
            Try
                If Volatile.Read(m_MakeUri) Is Nothing Then
                    Dim reply As ObixResponse = Await m_Session.GetAsync(m_Lobby.WatchServiceUri.AbsoluteUri, ct).ConfigureAwait(False)
                    If Not reply.Succeeded OrElse reply.Document Is Nothing Then Return "the watch service could not be read: " & ObixReplies.Describe(reply)
                    Volatile.Write(m_MakeUri, OpUri(reply.Document.Root, ObixReplies.BaseOf(reply), "make"))
                End If
                makeUri = Volatile.Read(m_MakeUri)
            Finally
                m_MakeGate.Release()
            End Try
            Dim made As ObixResponse = Await m_Session.PostAsync(makeUri.AbsoluteUri, ObixObject.CreateNil(), ct).ConfigureAwait(False)
            If Not made.Succeeded Then
                ' The make URI is read again next time.
                Volatile.Write(m_MakeUri, Nothing)
                Return "a watch could not be made for the " & RateText(w) & " s rate: " & ObixReplies.Describe(made)
            End If
            Dim created As ObixObject = made.Document?.Root
            Dim watchUri As Uri = If(created Is Nothing OrElse String.IsNullOrEmpty(created.Href), Nothing, ObixHrefs.Resolve(made.Uri, created.Href))
            If watchUri Is Nothing OrElse Not ObixContracts.Implements(created, "obix:Watch") Then Return "the answer to make for the " & RateText(w) & " s rate is not a watch"

            SyncLock m_Lock
                w.Uri = watchUri
                w.AddUri = OpUri(created, watchUri, "add")
                w.RemoveUri = OpUri(created, watchUri, "remove")
                w.PollUri = OpUri(created, watchUri, "pollChanges")
                w.RefreshUri = OpUri(created, watchUri, "pollRefresh")
                w.DeleteUri = OpUri(created, watchUri, "delete")
                w.LeaseUri = OpUri(created, watchUri, "lease")
                w.Writable = created.Writable.GetValueOrDefault()
                w.BufferDelayUri = OpUri(created, watchUri, "bufferDelay")
                w.BufferPolicyUri = OpUri(created, watchUri, "bufferPolicy")
                Dim policy As ObixObject = created.Child("bufferPolicy")
                w.Policy = If(policy?.Val, "")
                w.PolicyWritable = policy IsNot Nothing AndAlso policy.Writable.GetValueOrDefault()
            End SyncLock
            Return Nothing
        End Function

        Private Async Function WriteLeaseAsync(w As Watch, seconds As Long, ct As CancellationToken) As Task(Of Boolean)
            Dim seconds2Lease As New ObixObjectBuilder(ObixKind.Reltime) With {.Val = XmlConvert.ToString(TimeSpan.FromSeconds(seconds))}
            Dim reply As ObixResponse = Await m_Session.PutAsync(w.LeaseUri.AbsoluteUri, seconds2Lease.Build(), ct).ConfigureAwait(False)
            If IsLost(reply) Then Return True
            w.LeaseSent = seconds
            Dim granted As TimeSpan? = If(reply.Succeeded, ReltimeIn(reply), Nothing)
            ' Stamp when the lease was written.
            SyncLock m_Lock
                w.LeaseWrittenAt = m_Clock()
                w.LeaseMs = CLng((If(granted, TimeSpan.FromSeconds(seconds))).TotalMilliseconds)
            End SyncLock
            If Not reply.Succeeded Then
                Warn("the lease of the " & RateText(w) & " s watch could not be written: " & ObixReplies.Describe(reply))
                Return False
            End If
            Dim need As TimeSpan = TimeSpan.FromMilliseconds(w.RateMs + m_Session.TimeoutMs)
            If Not m_Pushed AndAlso granted.HasValue AndAlso granted.Value < need Then
                Warn("the server set the lease of the " & RateText(w) & " s watch to " & XmlConvert.ToString(granted.Value) & ", less than its rate plus Timeout, so the watch may be lost between polls")
            End If
            Return False
        End Function

        Private Async Function WriteBufferAsync(w As Watch, ct As CancellationToken) As Task(Of Boolean)
            Dim want As TimeSpan = TimeSpan.FromMilliseconds(w.RateMs)
            Dim howLong As New ObixObjectBuilder(ObixKind.Reltime) With {.Val = XmlConvert.ToString(want)}
            Dim reply As ObixResponse = Await m_Session.PutAsync(w.BufferDelayUri.AbsoluteUri, howLong.Build(), ct).ConfigureAwait(False)
            If IsLost(reply) Then Return True
            Dim granted As TimeSpan
            If reply.Succeeded Then
                granted = If(ReltimeIn(reply), want)
                SyncLock m_Lock
                    w.BufferDelay = granted
                End SyncLock
            Else
                Warn("the bufferDelay of the " & RateText(w) & " s watch could not be written, so the server's stands: " & ObixReplies.Describe(reply))
            End If
            ' A writable bufferPolicy is asked for violate.
            Dim policy As String
            SyncLock m_Lock
                policy = w.Policy
            End SyncLock
            If w.PolicyWritable AndAlso policy <> ViolatePolicy Then
                Dim mode As New ObixObjectBuilder(ObixKind.Enum) With {.Val = ViolatePolicy}
                mode.Is.Add("obix:WatchBufferPolicy")
                Dim reply2 As ObixResponse = Await m_Session.PutAsync(w.BufferPolicyUri.AbsoluteUri, mode.Build(), ct).ConfigureAwait(False)
                If IsLost(reply2) Then Return True
                If reply2.Succeeded Then
                    Dim given As String = reply2.Document?.Root?.Val
                    policy = If(String.IsNullOrEmpty(given), ViolatePolicy, given)
                Else
                    Warn("the bufferPolicy of the " & RateText(w) & " s watch could not be written: " & ObixReplies.Describe(reply2))
                End If
            End If
            SyncLock m_Lock
                w.Policy = policy
                w.BufferSet = True
            End SyncLock
            If Not String.IsNullOrEmpty(policy) AndAlso policy <> ViolatePolicy Then
                Warn("the " & RateText(w) & " s watch keeps the server's bufferPolicy " & policy & ", so the server may drop values when its buffer is full")
            End If
            Return False
        End Function

        ' Adds the hrefs that are not on the server's watch yet, one chunk at a time.
        Private Async Function AddAsync(w As Watch, ct As CancellationToken) As Task(Of Boolean)
            ' The hrefs already sent in this pass, so that a chunk that fails is not sent again at once.
            Dim tried As New HashSet(Of WatchedHref)()
            Do
                Dim chunk As WatchedHref()
                SyncLock m_Lock
                    chunk = w.Items.Values.Where(Function(i) i.NeedsAdd AndAlso i.Filter Is Nothing AndAlso Not tried.Contains(i)).Take(ChunkSize()).ToArray()
                End SyncLock
                If chunk.Length = 0 Then Return False
                tried.UnionWith(chunk)
                ' On a push server the values of an add are not delivered alongside an Update's.
                If m_Pushed Then Await w.Delivering.WaitAsync(ct).ConfigureAwait(False)
                Try
                    Dim reply As ObixResponse = Await m_Session.PostAsync(w.AddUri.AbsoluteUri, WatchIn(chunk.Select(Function(i) i.Href)), ct).ConfigureAwait(False)
                    If IsLost(reply) Then Return True
                    If Not reply.Succeeded Then
                        Dim what As String = "an add to the " & RateText(w) & " s watch failed: " & ObixReplies.Describe(reply)
                        Report(w, what)
                        ReportBad(TagsOf(chunk), what)
                        Retry(w)
                        Continue Do
                    End If
                    Dim nothingReturned As New List(Of String)()
                    Dim values As List(Of ObixReadValue)
                    SyncLock m_Lock
                        Dim answered As New HashSet(Of String)(StringComparer.Ordinal)
                        values = Collect(w, reply, answered)
                        For Each item In chunk
                            Dim current As WatchedHref = Nothing
                            If Not w.Items.TryGetValue(item.Key, current) Then
                                w.Removing(item.Key) = item.Href
                                w.Dirty = True
                            Else
                                current.OnServer = True
                                If current Is item Then
                                    If item.Filter Is Nothing Then item.NeedsAdd = False
                                    If Not answered.Contains(item.Key) Then nothingReturned.AddRange(item.Tags)
                                End If
                            End If
                        Next
                    End SyncLock
                    Await Deliver(w, values).ConfigureAwait(False)
                    If nothingReturned.Count > 0 Then ReportBad(nothingReturned, "the add did not answer for this href")
                Finally
                    If m_Pushed Then w.Delivering.Release()
                End Try
            Loop
        End Function

        ' Adds the feed hrefs that are not on the server's watch yet, one at a time.
        Private Async Function AddFeedAsync(w As Watch, ct As CancellationToken) As Task(Of Boolean)
            ' The hrefs already sent in this pass, so that one that fails is not sent again at once.
            Dim tried As New HashSet(Of WatchedHref)()
            Do
                Dim filter As ObixObject
                Dim reader As IObixFeedReader
                Dim i As WatchedHref
                Dim body As ObixObject
                SyncLock m_Lock
                    i = w.Items.Values.FirstOrDefault(Function(x) x.NeedsAdd AndAlso x.Filter IsNot Nothing AndAlso Not tried.Contains(x))
                    If i Is Nothing Then Return False
                    filter = i.Filter
                    reader = i.FeedReader
                    body = FeedIn(i.Href, filter)
                End SyncLock
                tried.Add(i)
                If m_Pushed Then Await w.Delivering.WaitAsync(ct).ConfigureAwait(False)
                Try
                    Dim reply As ObixResponse = Await m_Session.AsideAsync(HttpMethod.Post, w.AddUri.AbsoluteUri, body, ct).ConfigureAwait(False)
                    If IsLost(reply) Then Return True
                    If Not reply.Succeeded Then
                        RefuseFeed(w, reader, ObixReplies.Describe(reply))
                        Continue Do
                    End If
                    Dim answered As New HashSet(Of String)(StringComparer.Ordinal)
                    Dim nothingReturned As New List(Of String)()
                    Dim values As List(Of ObixReadValue)
                    SyncLock m_Lock
                        Dim current As WatchedHref = Nothing
                        If Not w.Items.TryGetValue(i.Key, current) Then
                            w.Removing(i.Key) = i.Href
                            w.Dirty = True
                        Else
                            current.OnServer = True
                            If current Is i AndAlso i.Filter Is filter Then i.NeedsAdd = False
                        End If
                        values = Collect(w, reply, answered)
                        If current Is i AndAlso Not answered.Contains(i.Key) Then nothingReturned.AddRange(i.Tags)
                    End SyncLock
                    Await Deliver(w, values).ConfigureAwait(False)
                    If nothingReturned.Count > 0 Then ReportBad(nothingReturned, "the add did not answer for this href")
                Finally
                    If m_Pushed Then w.Delivering.Release()
                End Try
            Loop
        End Function

        Private Async Function PollAsync(w As Watch, ct As CancellationToken) As Task(Of Boolean)
            ' After a failed poll the watch is refreshed, otherwise only its changes are read.
            Dim uri As Uri
            SyncLock m_Lock
                uri = If(w.Refresh, w.RefreshUri, w.PollUri)
            End SyncLock
            m_Counters.Poll()
            Dim reply As ObixResponse = Await m_Session.PostAsync(uri.AbsoluteUri, ObixObject.CreateNil(), ct).ConfigureAwait(False)
            If IsLost(reply) Then Return True
            If Not reply.Succeeded Then
                Dim what As String = "a poll of the " & RateText(w) & " s watch failed: " & ObixReplies.Describe(reply)
                ' A failed poll may have lost changes, so the next poll is a refresh.
                SyncLock m_Lock
                    w.Refresh = True
                End SyncLock
                Report(w, what)
                ReportBad(AllTags(w), what)
                TellGap(w)
                Return False
            End If
            Dim values As List(Of ObixReadValue)
            SyncLock m_Lock
                w.Refresh = False
                w.LastError = ""
                values = Collect(w, reply, Nothing)
            End SyncLock
            Await Deliver(w, values).ConfigureAwait(False)
            Return False
        End Function

        ' Takes an Update that a push server sent for one of the watches.
        ' A stop waits until it is delivered.
        Friend Async Function UpdatedAsync(update As ObixObject) As Task
            If update Is Nothing Then Throw New ArgumentNullException("update")
            Dim work As New TaskCompletionSource(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim stoppingToken As CancellationToken
            SyncLock m_Lock
                If m_Stopped Then Return
                stoppingToken = m_Stop.Token
                m_Pushes.Add(work.Task)
            End SyncLock
            Try
                Await PushAsync(update, stoppingToken).ConfigureAwait(False)
            Catch ex As OperationCanceledException When stoppingToken.IsCancellationRequested
            Catch ex As Exception
                m_Session.Log.Error(Prefix() & "an Update could not be taken: " & ex.Message)
            Finally
                SyncLock m_Lock
                    m_Pushes.Remove(work.Task)
                End SyncLock
                work.SetResult()
            End Try
        End Function

        Private Async Function PushAsync(update As ObixObject, ct As CancellationToken) As Task
            Dim href As Uri = If(String.IsNullOrEmpty(update.Href), Nothing, ObixHrefs.Resolve(m_Lobby.LobbyUri, update.Href))
            Dim hrefKey As String = If(href Is Nothing, Nothing, ObixReplies.KeyOf(href))
            Dim w As Watch = Nothing
            SyncLock m_Lock
                If hrefKey IsNot Nothing Then w = m_Watches.Values.FirstOrDefault(Function(x) x.Uri IsNot Nothing AndAlso ObixReplies.KeyOf(x.Uri) = hrefKey)
            End SyncLock
            If w Is Nothing Then
                ' An Update for no watch open here is dropped.
                DropUpdate(update)
                Return
            End If
            ' One delivery at a time per watch.
            Await w.Delivering.WaitAsync(ct).ConfigureAwait(False)
            Try
                Dim reply As New ObixResponse() With {.Uri = w.Uri, .Document = New ObixDocument(update, m_Lobby.Version, m_Lobby.Encoding)}
                Dim values As List(Of ObixReadValue) = Nothing
                SyncLock m_Lock
                    ' The watch may have been lost while this waited;
                    ' its Update is then dropped.
                    If w.Uri IsNot Nothing AndAlso ObixReplies.KeyOf(w.Uri) = hrefKey Then
                        w.LastError = ""
                        values = Collect(w, reply, Nothing)
                    End If
                End SyncLock
                If values Is Nothing Then DropUpdate(update) : Return
                Await Deliver(w, values, ct).ConfigureAwait(False)
            Finally
                w.Delivering.Release()
            End Try
        End Function

        Private Async Function Deliver(w As Watch, values As List(Of ObixReadValue), Optional ct As CancellationToken = Nothing) As Task
            For Each value As ObixReadValue In values
                If ct.IsCancellationRequested Then Exit For
                Try
                    If value.Feed Then
                        HandOver(w, value)
                    Else
                        Await m_OnValue(value).ConfigureAwait(False)
                    End If
                Catch ex As Exception
                    Report(w, "a value from the " & RateText(w) & " s watch could not be delivered: " & ex.Message)
                End Try
            Next
        End Function

        ' Deletes a watch on the server: a polled 1.1 server takes an HTTP DELETE,
        ' otherwise the delete operation of the watch is invoked.
        Private Async Function DeleteAsync(w As Watch) As Task
            Try
                If m_Lobby.Version = ObixVersion.V1_1 AndAlso Not m_Pushed Then
                    If Not w.Writable Then Warn("the " & RateText(w) & " s watch is not marked writable, deleting it anyway")
                    Dim reply As ObixResponse = Await m_Session.DeleteAsync(w.Uri.AbsoluteUri, Nothing).ConfigureAwait(False)
                    If Not reply.Succeeded Then Warn("the delete of the " & RateText(w) & " s watch failed: " & ObixReplies.Describe(reply))
                Else
                    Dim reply As ObixResponse = Await m_Session.PostAsync(w.DeleteUri.AbsoluteUri, ObixObject.CreateNil(), Nothing).ConfigureAwait(False)
                    If Not reply.Succeeded Then Warn("the delete of the " & RateText(w) & " s watch failed: " & ObixReplies.Describe(reply))
                End If
            Catch ex As Exception
                Warn("the delete of the " & RateText(w) & " s watch failed: " & ex.Message)
            End Try
        End Function
    End Class
End Namespace
