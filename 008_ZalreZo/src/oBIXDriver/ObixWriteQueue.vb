Imports System.Threading
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

  ''' <summary> How the writes a session is asked to take go to the device, and how the reply they are sent in is
  ''' answered.</summary>
  ''' <remarks> A write is wanted now, so the queue goes to the device as soon as it has one to send. Each time it takes
  ''' whatever is waiting, up to the configured number in one request. It is kept below the limit, and a write added when
  ''' the queue is full, or after the connection is stopped, fails straight away.</remarks>
  Friend NotInheritable Class ObixWriteQueue

    ''' <summary> The most writes that may be waiting to be sent: a write added when the queue already holds this many is
    ''' failed straight away.</summary>
    Friend Const Limit As Integer = 100000

    ''' <summary> The connection with the device the writes are sent in.</summary>
    Private ReadOnly m_Session As IObixTransport

    ''' <summary> The facts about the station's lobby.</summary>
    Private ReadOnly m_Lobby As ObixLobbyInfo

    ''' <summary> The targets a write is sent to and a session's connection affects.</summary>
    Private ReadOnly m_Targets As ObixWriteTargets

    ''' <summary> How many items a request may hold.</summary>
    Private ReadOnly m_ReadSettings As ObixReadSettings

    ''' <summary> Where the settings that affect how the writes here go are found.</summary>
    Private ReadOnly m_Settings As ObixWriteSettings

    ''' <summary> Sends a write.</summary>
    Private ReadOnly m_Writer As ObixWriter

    ''' <summary> Called with each readback after a write, to pass it on to the write job that asked for it; may be
    ''' missing.</summary>
    Private ReadOnly m_Delivered As Func(Of ObixQueuedWrite, ObixWriteTarget, Task)

    ''' <summary> Where the things this interface does are counted.</summary>
    Private ReadOnly m_Counters As ObixDriverCounters

    ''' <summary> Where the things that go wrong with the writes sent are put.</summary>
    Private ReadOnly m_WriteLog As ObixWriteLog

    ''' <summary> Stops the worker that is sending the writes.</summary>
    Private ReadOnly m_Stop As CancellationTokenSource = New CancellationTokenSource

    ''' <summary> The lock that guards the queue.</summary>
    Private ReadOnly m_Lock As New Object

    ''' <summary> The writes that are waiting to be sent, in the order they were added.</summary>
    Private ReadOnly m_Waiting As New LinkedList(Of ObixQueuedWrite)

    ''' <summary> The most recent write that is still waiting for each tag, to find and replace one quickly in latest value
    ''' only mode.</summary>
    Private ReadOnly m_Latest As New Dictionary(Of String, LinkedListNode(Of ObixQueuedWrite))(StringComparer.Ordinal)

    ''' <summary> True while a worker is sending the waiting writes.</summary>
    Private m_Running As Boolean
    ''' <summary> True once the connection the queue is tied to stops, so that a write added later fails straight away.</summary>
    Private m_Stopped As Boolean
    ''' <summary> Why the connection stopped, given with the writes that fail because of it.</summary>
    Private m_StopReason As String = "the connection stopped"
    ''' <summary> True once the writes dropped because the queue is full have been told to the log, so that the log says it
    ''' once, until the queue has room again.</summary>
    Private m_FullLogged As Boolean

    ''' <summary> The work that is sending the waiting writes, or a completed task while none is being sent.</summary>
    Private m_Worker As Task = Task.CompletedTask
    ''' <summary> The task that the deliveries of the writes ended are run on, one after another, completed to start with.</summary>
    Private m_Delivery As Task = Task.CompletedTask

    ''' <summary> A write waiting to be sent, after its wire and its target are worked out.</summary>
    Private NotInheritable Class Prepared
      ''' <summary> The write waiting to be sent.</summary>
      Public ReadOnly Write As ObixQueuedWrite
      ''' <summary> The wire and target that the write is sent on and to.</summary>
      Public ReadOnly Action As ObixWriteAction
      ''' <summary> Create a waiting write.</summary>
      ''' <param name="write">The write waiting to be sent.</param>
      ''' <param name="action">The wire and target that the write is sent on and to.</param>
      Public Sub New(write As ObixQueuedWrite, action As ObixWriteAction)
        Me.Write = write
        Me.Action = action
      End Sub
    End Class

    ''' <summary> A write that has ended, with how it ended, to be finished on the delivery task.</summary>
    Private NotInheritable Class Ended
      ''' <summary> The write that has ended.</summary>
      Public ReadOnly Write As ObixQueuedWrite
      ''' <summary> How the write ended.</summary>
      Public ReadOnly Outcome As ObixWriteOutcome
      ''' <summary> Create a held delivery.</summary>
      ''' <param name="write">The write that has ended.</param>
      ''' <param name="outcome">How the write ended.</param>
      Public Sub New(write As ObixQueuedWrite, outcome As ObixWriteOutcome)
        Me.Write = write
        Me.Outcome = outcome
      End Sub
    End Class

    ''' <summary> Create the queue; the worker does not start until the first write is added.</summary>
    ''' <param name="session">The connection with the device the writes are sent in.</param>
    ''' <param name="lobby">The facts about the station's lobby.</param>
    ''' <param name="targets">The targets the writes are sent to and the connection affects.</param>
    ''' <param name="readSettings">How many items a request may hold.</param>
    ''' <param name="settings">Where the settings that affect how the writes go are found.</param>
    ''' <param name="delivered">Called with each readback after a write, to pass it on to the write job that asked for it;
    ''' may be missing.</param>
    ''' <param name="counters">Where the things this interface does are counted; may be missing.</param>
    ''' <param name="writeLog">Where a write that went wrong is kept; may be omitted to use one on the session's log.</param>
    Friend Sub New(session As IObixTransport,
                   lobby As ObixLobbyInfo,
                   targets As ObixWriteTargets,
                   readSettings As ObixReadSettings,
                   settings As ObixWriteSettings,
                   Optional delivered As Func(Of ObixQueuedWrite, ObixWriteTarget, Task) = Nothing,
                   Optional counters As ObixDriverCounters = Nothing,
                   Optional writeLog As ObixWriteLog = Nothing)
      m_Session = session
      m_Lobby = lobby
      m_Targets = targets
      m_ReadSettings = readSettings
      m_Settings = settings
      m_Writer = New ObixWriter(session, targets)
      m_Delivered = delivered
      m_Counters = If(counters, New ObixDriverCounters)
      ' The default write log times its entries by Environment.TickCount64.
      m_WriteLog = If(writeLog, New ObixWriteLog(session.Log, Function() Environment.TickCount64))
    End Sub

    ''' <summary> Take the writes to be sent, failing those that cannot be queued, and start the worker when none is
    ''' running.</summary>
    ''' <param name="writes">The writes to take, in the order they were given.</param>
    Friend Sub Add(writes As IReadOnlyList(Of ObixQueuedWrite))
      Dim ended = New List(Of Ended)()
      Dim overflow = False
      SyncLock m_Lock
        For Each write As ObixQueuedWrite In writes
          ' Enqueue is called before OrElse so that it runs for every write; with the operands
          ' swapped, writes after the first overflow would never be queued or ended.
          overflow = Enqueue(write, ended) OrElse overflow
        Next
        ' Set under the lock before the worker starts, so two calls to Add never start two
        ' workers.
        If m_Waiting.Count > 0 AndAlso Not m_Running Then
          m_Running = True
          m_Worker = Task.Run(Function() RunAsync())
        End If
        ' Chained while the lock is held, so ended writes finish in the order they ended here.
        ' Their completions run on the delivery task, not inside this lock.
        Deliver(ended)
      End SyncLock
      If overflow Then
        ' Logged outside the lock, and once until the queue has room again.
        m_Session.Log.Error($"{Prefix()}the write queue is full at {Limit} writes, more writes will fail until it has room")
      End If
    End Sub

    ''' <summary> Stop taking and sending writes, and fail the writes waiting with the reason given. The task returned
    ''' completes once the worker and the pending deliveries have finished.</summary>
    ''' <param name="reason">Why the connection stopped.</param>
    Friend Function StopAsync(reason As String) As Task
      Dim running As Task
      Dim delivery As Task
      SyncLock m_Lock
        ' A second call changes nothing and only waits for the same worker and deliveries.
        If Not m_Stopped Then
          m_Stopped = True
          m_StopReason = reason
          Dim ended = New List(Of Ended)(m_Waiting.Count)
          For Each write As ObixQueuedWrite In m_Waiting
            ' Each waiting write ends with 23; the batch being sent is ended through the
            ' cancellation.
            ended.Add(New Ended(write, Outcome(23, reason)))
          Next
          m_Waiting.Clear()
          m_Latest.Clear()
          Deliver(ended)
        End If
        running = m_Worker
        delivery = m_Delivery
      End SyncLock
      ' Cancelled after the lock is released; the batch being sent then ends through
      ' OperationCanceledException with result 23 and the stop reason.
      m_Stop.Cancel()
      ' Waits for the worker and delivery chain as they were when the lock was held.
      Return Task.WhenAll(running, delivery)
    End Function

    ''' <summary> Take a write into the waiting writes, or end it because the queue is stopping or full instead.</summary>
    ''' <param name="write">The write to take, or end.</param>
    ''' <param name="ended">The writes ended here, to have their ends done on the delivery task.</param>
    ''' <returns>True when the write had to be dropped because the queue is full, and the log has not yet been told.</returns>
    ''' <remarks> When the latest value only setting is used, this write takes the place of a write still waiting for the
    ''' same tag. Called with the lock held.</remarks>
    Private Function Enqueue(write As ObixQueuedWrite, ended As List(Of Ended)) As Boolean
      ' After stopping, each new write ends with 23 and the stored reason, and the queue stays
      ' empty.
      If m_Stopped Then
        ended.Add(New Ended(write, Outcome(23, m_StopReason)))
        Return False
      End If
      Dim existing As LinkedListNode(Of ObixQueuedWrite) = Nothing
      ' Only a write still waiting can be replaced; once Take has removed a tag's entry, a newer
      ' write queues behind it. The replaced write ends with 14 and the node keeps its place, so
      ' the newer value goes out where the older one would have.
      If m_Latest.TryGetValue(write.Tag, existing) AndAlso m_Settings.WriteLatestValueOnly Then
        ended.Add(New Ended(existing.Value, Outcome(14,
                                                    "a newer value replaced this one")))
        existing.Value = write
        Return False
      End If
      ' Checked after replacement, so a replacing write still succeeds on a full queue, because it
      ' does not make the queue longer.
      If m_Waiting.Count >= Limit Then
        ended.Add(New Ended(write, Outcome(20, "the write queue is full")))
        Dim warn = Not m_FullLogged
        m_FullLogged = True
        Return warn
      End If
      ' The entry is kept whether or not latest value only is on, and points at the newest node
      ' for the tag. Earlier nodes for the same tag stay queued when they are not replaced.
      m_Latest(write.Tag) = m_Waiting.AddLast(write)
      Return False
    End Function

    ''' <summary> Finish the ended writes, in order, on the delivery task after the deliveries already queued.</summary>
    Private Sub Deliver(ended As List(Of Ended))
      If ended.Count = 0 Then Return
      ' Each batch runs after the one before it, whether that one completed or faulted; Finish
      ' catches what Complete throws, so one failure does not stop the chain. The default
      ' scheduler keeps these off any ambient scheduler.
      m_Delivery = m_Delivery.ContinueWith(Sub(previous)
                                             For Each write As Ended In ended
                                               Finish(write.Write, write.Outcome)
                                             Next
                                           End Sub, CancellationToken.None, TaskContinuationOptions.None, TaskScheduler.Default)
    End Sub

    ''' <summary> As many waiting writes as can be sent at once, taken off the queue, or none, which ends the worker.</summary>
    ''' <remarks> Uses the lock.</remarks>
    Private Function Take() As List(Of ObixQueuedWrite)
      SyncLock m_Lock
        If m_Waiting.Count = 0 Then
          ' Cleared under the same lock Add checks, so a write added after this sees no worker and
          ' starts one; none is left waiting with no worker.
          m_Running = False
          Return Nothing
        End If
        ' One write per request unless batching is used and single write is off. A
        ' MaxItemsPerRequest of zero or less still gives 1. With 50 and 120 waiting, the worker
        ' sends 50, then 50, then 20.
        Dim max = If(Not m_Settings.SingleWrite AndAlso m_Targets.UsesBatch,
                     Math.Max(1, m_ReadSettings.MaxItemsPerRequest),
                     1)
        Dim taken = New List(Of ObixQueuedWrite)(Math.Min(max, m_Waiting.Count))
        Do While taken.Count < max AndAlso m_Waiting.Count > 0
          Dim node = m_Waiting.First
          m_Waiting.RemoveFirst()
          taken.Add(node.Value)
          Dim latest As LinkedListNode(Of ObixQueuedWrite) = Nothing
          ' The entry is removed only if it still points at this node; a later write for the same
          ' tag may own it now.
          If m_Latest.TryGetValue(node.Value.Tag, latest) AndAlso latest Is node Then
            m_Latest.Remove(node.Value.Tag)
          End If
        Loop
        ' Cleared after taking, so the next overflow since the queue had room is logged again.
        If m_Waiting.Count < Limit Then m_FullLogged = False
        Return taken
      End SyncLock
    End Function

    ''' <summary> Finish each write of a batch by its answer, and return the writes that were accepted, in the order they
    ''' were sent.</summary>
    ''' <param name="prepared">The writes that went to the device.</param>
    ''' <param name="results">The answer to each write, in the order of the request.</param>
    Private Function TakeAnswer(prepared As List(Of Prepared), results As IReadOnlyList(Of ObixObject)) As List(Of Prepared)
      Dim accepted = New List(Of Prepared)(prepared.Count)
      For i = 0 To prepared.Count - 1
        Dim write = prepared(i).Write
        ' When the answer holds fewer results than writes, each write without one fails with 20.
        ' Extra results are ignored.
        If i >= results.Count Then
          Finish(write, Outcome(20,
                                $"the answer to a batch write has no result for {write.Request.Href}"))
          Continue For
        End If
        If results(i).Kind = ObixKind.Err Then
          m_Counters.Error()
          ' A write answered with an err also has its target dropped from the targets.
          m_Targets.Drop(write.Request.Href)
          Finish(write, Outcome(ObixWriteResults.ResultOfErr(results(i)),
                                $"the write was answered with an err: {results(i).Display}"))
          Continue For
        End If
        Finish(write, Outcome(0, ""))
        accepted.Add(prepared(i))
      Next
      Return accepted
    End Function

    ''' <summary> Compare a value given in a readback with the value that was sent, warning when the two are not the same.
    ''' </summary>
    ''' <param name="item">The write and its action to compare that with.</param>
    ''' <param name="target">The target holding the information read back from the device.</param>
    Private Sub Compare(item As Prepared, target As ObixWriteTarget)
      Dim sent = item.Action.Sent
      If sent Is Nothing Then Return
      Dim tag = item.Write.Tag
      Dim read = ObixValueConverter.FindValueObject(target.Addressed, item.Write.Request.ValueChild)
      If read Is Nothing OrElse read.Kind = ObixKind.Err Then
        Warn(tag, "no value", $"the readback of {tag} has no value to compare")
      ElseIf Not SameValue(sent, read) Then
        m_Counters.ReadbackDiffering()
        Warn(tag, "differs", $"the value read back from {tag} after a write, " &
                             $"{If(read.IsNull, "null", read.Val)}, differs from the {sent.Val} written")
      End If
    End Sub

    ''' <summary> Tell whether the value read back from a point after a write is the value that was sent, interpreted in the
    ''' same way: numbers are compared with a small allowance instead of exactly, values that cannot be read as the kind
    ''' written are compared as text.</summary>
    ''' <param name="sent">The value sent in the write.</param>
    ''' <param name="read">The value read back from the device.</param>
    ''' <returns>True when the value read back is the value that was sent.</returns>
    Private Shared Function SameValue(sent As ObixWriteValue, read As ObixObject) As Boolean
      ' A null readback never matches, whatever was sent.
      If read.IsNull OrElse read.Val Is Nothing Then Return False
      Select Case sent.Kind
        Case ObixKind.Bool
          Return Nullable.Equals(ObixObject.ParseBool(sent.Val), ObixObject.ParseBool(read.Val))
        Case ObixKind.Int, ObixKind.Real
          Return SameNumber(ObixObject.ParseReal(sent.Val), ObixObject.ParseReal(read.Val))
        ' Compares instants, so the same moment with different offsets matches. When either side
        ' fails to parse, the text comparison below decides.
        Case ObixKind.Abstime
          Dim sentTime As DateTimeOffset
          Dim readTime As DateTimeOffset
          If DateTimeOffset.TryParse(sent.Val, Globalization.CultureInfo.InvariantCulture,
                                     Globalization.DateTimeStyles.None, sentTime) AndAlso
             DateTimeOffset.TryParse(read.Val, Globalization.CultureInfo.InvariantCulture,
                                     Globalization.DateTimeStyles.None, readTime) Then
            Return sentTime = readTime
          End If
        Case ObixKind.Reltime
          Dim sentDuration = DurationOf(sent.Val)
          Dim readDuration = DurationOf(read.Val)
          If sentDuration IsNot Nothing AndAlso readDuration IsNot Nothing Then
            Return sentDuration.Value = readDuration.Value
          End If
      End Select
      Return String.Equals(sent.Val, read.Val, StringComparison.Ordinal)
    End Function

    ''' <summary> Tell whether two numbers are the same, with NaN equal to NaN, infinities compared exactly, and
    ''' differences within a small allowance in the case of the finite numbers.</summary>
    ''' <param name="written">The number sent, or nothing.</param>
    ''' <param name="kept">The number read back from the device, or nothing.</param>
    Private Shared Function SameNumber(written As Double?, kept As Double?) As Boolean
      If Not written.HasValue OrElse Not kept.HasValue Then Return False
      Dim w = written.Value
      Dim k = kept.Value
      ' NaN never equals itself as a Double, so it is handled first: two NaNs match, and NaN
      ' matches nothing else.
      If Double.IsNaN(w) OrElse Double.IsNaN(k) Then Return Double.IsNaN(w) AndAlso Double.IsNaN(k)
      If Double.IsInfinity(w) OrElse Double.IsInfinity(k) Then Return w = k
      ' Relative allowance of one part in a million: 100 and 100.00005 differ by 0.00005, within
      ' 0.0001, so they match. Zero matches only zero: 0 and 1E-300 differ.
      Return Math.Abs(w - k) <= 0.000001 * Math.Max(Math.Abs(w), Math.Abs(k))
    End Function

    ''' <summary> A reltime turned into a length of time, or nothing when the text is no reltime.</summary>
    Private Shared Function DurationOf(text As String) As TimeSpan?
      Try
        ' Reads xs:duration text such as PT15M. Only format and overflow errors mean no reltime;
        ' any other exception is thrown on.
        Return Xml.XmlConvert.ToTimeSpan(text)
      Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
        Return Nothing
      End Try
    End Function

    ''' <summary> The BatchIn holding the writes to send, in the order given.</summary>
    Private Shared Function BatchIn(prepared As List(Of Prepared)) As ObixObject
      Dim batch = New ObixObjectBuilder(ObixKind.List)
      batch.Is.Add("obix:BatchIn")
      batch.Of.Add("obix:uri")
      For Each item In prepared
        Dim action = item.Action
        Dim cmd = New ObixObjectBuilder(ObixKind.Uri) With {
              .Val = action.Uri.PathAndQuery
            }
        cmd.Is.Add(If(action.IsOp, "obix:Invoke", "obix:Write"))
        If action.Body IsNot Nothing Then
          Dim body = action.Body.ToBuilder
          ' The body is named "in", as the input of the Write or Invoke.
          body.Name = "in"
          cmd.Children.Add(body.Build)
        End If
        batch.Children.Add(cmd.Build)
      Next
      Return batch.Build
    End Function

    ''' <summary> The reason the connection stopped given with the writes that fail because of that, read safely.</summary>
    Private Function StopReason() As String
      SyncLock m_Lock
        Return m_StopReason
      End SyncLock
    End Function

    ''' <summary> Finish every write in the list with the given outcome, one after another.</summary>
    Private Sub FinishAll(writes As IEnumerable(Of ObixQueuedWrite), result As Integer, reason As String)
      For Each write As ObixQueuedWrite In writes
        Finish(write, Outcome(result, reason))
      Next
    End Sub

    ''' <summary> Complete a write with the given outcome, logging a failure to do so instead of throwing it back into the
    ''' driver.</summary>
    Private Sub Finish(write As ObixQueuedWrite, outcome As ObixWriteOutcome)
      Try
        write.Complete(outcome)
      Catch ex As Exception
        ' A failing Complete is logged, so it cannot end the worker or the delivery chain and
        ' leave the other writes unfinished.
        m_Session.Log.Error($"{Prefix()}the result of a write to {write.Tag} failed: {ex.GetBaseException.Message}")
      End Try
    End Sub

    ''' <summary> An outcome with the given result and reason.</summary>
    Private Shared Function Outcome(result As Integer, reason As String) As ObixWriteOutcome
      Return New ObixWriteOutcome() With {
            .Result = result,
            .Reason = reason
          }
    End Function

    Private Sub Warn(tag As String, kind As String, text As String)
      m_WriteLog.Warn(m_Session.InterfaceName, $"{tag}/{kind}", text)
    End Sub

    Private Function Prefix() As String
      Return $"oBIX driver interface {m_Session.InterfaceName}: "
    End Function

    ''' <summary> Send the waiting writes, as many at a time as can go together, until the queue is empty.</summary>
    ''' <remarks> Writes cancelled because the queue stopped fail with the reason it stopped; writes whose sending throws
    ''' fail with the error.</remarks>
    Private Async Function RunAsync() As Task
      ' Runs until Take finds the queue empty, which also clears m_Running.
      Dim taken = Take()
      Do While taken IsNot Nothing
        Try
          Await SendAsync(taken, m_Stop.Token).ConfigureAwait(False)
        Catch ex As OperationCanceledException
          FinishAll(taken, 23, StopReason())
        Catch ex As Exception
          ' Any other failure fails the whole batch taken with 20 and the error's message.
          FinishAll(taken, 20, ex.GetBaseException.Message)
        End Try
        taken = Take()
      Loop
    End Function

    ''' <summary> The writes taken sent, after those refused or that cannot be prepared are failed, either in one batch or
    ''' one by one.</summary>
    ''' <param name="taken">The writes taken off the queue to send.</param>
    ''' <param name="ct">Given when the queue is stopping.</param>
    Private Async Function SendAsync(taken As List(Of ObixQueuedWrite), ct As CancellationToken) As Task
      ' A queue already stopping sends nothing; the caller fails the writes with the stop reason.
      ct.ThrowIfCancellationRequested()
      Dim sendable = New List(Of ObixQueuedWrite)(taken.Count)
      For Each write As ObixQueuedWrite In taken
        Dim refusal = ObixWriter.Refusal(write.Request)
        If refusal Is Nothing Then
          sendable.Add(write)
        Else
          Finish(write, ObixWriter.OutcomeOf(refusal))
        End If
      Next
      ' When every write was refused there is nothing to prepare or send.
      If sendable.Count = 0 Then Return
      Dim actions = Await m_Targets.PrepareAsync(sendable.Select(Function(write) write.Request).ToList(), ct).ConfigureAwait(False)
      Dim prepared = New List(Of Prepared)(sendable.Count)
      For i = 0 To sendable.Count - 1
        ' Actions are matched to writes by position; a nonzero result fails that write alone.
        If actions(i).Result = 0 Then
          prepared.Add(New Prepared(sendable(i), actions(i)))
        Else
          Finish(sendable(i), ObixWriter.OutcomeOf(actions(i)))
        End If
      Next
      ' A single prepared write goes on its own even when batching is used.
      If prepared.Count > 1 AndAlso m_Targets.UsesBatch Then
        Await BatchAsync(prepared, ct).ConfigureAwait(False)
      Else
        Await OneByOneAsync(prepared, ct).ConfigureAwait(False)
      End If
    End Function

    ''' <summary> The writes sent each one on its own, in the order they were taken.</summary>
    ''' <param name="prepared">The writes prepared to be sent.</param>
    ''' <param name="ct">Given when the queue is stopping.</param>
    Private Async Function OneByOneAsync(prepared As List(Of Prepared), ct As CancellationToken) As Task
      For Each item In prepared
        Dim outcome = Await m_Writer.SendAsync(item.Write.Request, item.Action, ct).ConfigureAwait(False)
        Finish(item.Write, outcome)
        If outcome.Result = 0 Then
          ' Read back only after a write that succeeded, one point at a time.
          Await ReadBackAsync(New List(Of Prepared) From {item}, ct).ConfigureAwait(False)
        End If
      Next
    End Function

    ''' <summary> The writes sent in one BatchIn, or one by one when the device does not support batch.</summary>
    ''' <param name="prepared">The writes prepared to be sent as a batch.</param>
    ''' <param name="ct">Given when the queue is stopping.</param>
    Private Async Function BatchAsync(prepared As List(Of Prepared), ct As CancellationToken) As Task
      Dim result As ObixResponse = Await m_Session.WriteAsync(Net.Http.HttpMethod.Post, m_Lobby.BatchUri.AbsoluteUri,
                                                              BatchIn(prepared), ct).ConfigureAwait(False)
      ' After the batch is refused, the same writes go out one at a time, so none is lost.
      If ObixPollReader.IsUnsupported(result) Then
        m_Targets.RefuseBatch(result)
        Await OneByOneAsync(prepared, ct).ConfigureAwait(False)
        Return
      End If
      If Not result.Succeeded Then
        Dim failed = ObixWriteResults.ResultOf(result)
        FinishAll(prepared.Select(Function(item) item.Write),
                  If(failed = 21, 20, failed),
                  $"a batch write failed: {ObixReplies.Describe(result)}")
        Return
      End If
      ' Any successful answer whose root is not a list fails every write in the batch with 20.
      If result.Document Is Nothing OrElse result.Document.Root.Kind <> ObixKind.List Then
        FinishAll(prepared.Select(Function(item) item.Write), 20,
                  "the answer to a batch write is not a BatchOut")
        Return
      End If
      Await ReadBackAsync(TakeAnswer(prepared, result.Document.Root.Children), ct).ConfigureAwait(False)
    End Function

    ''' <summary> The points read again after writes that were accepted, when reading after a write is set: each readback is
    ''' compared with the value written and handed over to the write job.</summary>
    ''' <param name="accepted">The writes that just got a good answer.</param>
    ''' <param name="ct">Given when the queue is stopping.</param>
    Private Async Function ReadBackAsync(accepted As List(Of Prepared), ct As CancellationToken) As Task
      If accepted.Count = 0 OrElse Not m_Settings.ReadAfterWrite Then Return
      Dim byTag = New Dictionary(Of String, Prepared)(StringComparer.Ordinal)
      For Each item In accepted
        ' When several writes to one tag are accepted, only the last one is read back and
        ' compared, so each tag is read once.
        byTag(item.Write.Tag) = item
      Next
      Dim items = byTag.Values.ToList()
      ' The results are taken to be in the same order as items.
      Dim results = Await m_Targets.ReadAgainAsync(items.Select(Function(item) item.Write.Request.Href).ToList(), ct).ConfigureAwait(False)
      For i = 0 To items.Count - 1
        Dim read = results(i)
        ' A failed readback is only warned about, and is not handed over.
        If read.Target Is Nothing Then
          Warn(items(i).Write.Tag, "readback",
               $"the readback of {items(i).Write.Tag} failed: {read.Reason}")
          Continue For
        End If
        Compare(items(i), read.Target)
        Await HandOverAsync(items(i).Write, read.Target, ct).ConfigureAwait(False)
      Next
    End Function

    ''' <summary> The readback passed on to the write job that asked for it, warning when that fails.</summary>
    ''' <param name="write">The write whose readback is passed on.</param>
    ''' <param name="target">The target whose readback is passed on.</param>
    ''' <param name="ct">Given when the queue is stopping.</param>
    Private Async Function HandOverAsync(write As ObixQueuedWrite, target As ObixWriteTarget, ct As CancellationToken) As Task
      ' Copied to a local before the null check and the call.
      Dim deliver = m_Delivered
      If deliver Is Nothing Then Return
      Try
        Await deliver(write, target).ConfigureAwait(False)
      Catch ex As OperationCanceledException When ct.IsCancellationRequested
        Throw
      Catch ex As Exception
        Warn(write.Tag, "delivery", $"the delivery of a readback to {write.Tag} failed: {ex.GetBaseException.Message}")
      End Try
    End Function

  End Class

End Namespace
