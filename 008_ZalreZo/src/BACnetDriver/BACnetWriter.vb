Imports System.Globalization
Imports System.IO.BACnet

Namespace BACnetDriver

    ''' <summary>
    ''' Carries the outgoing writes to their devices. Each write is placed on its device's
    ''' own write queue. The queues are drained concurrently, with at most one write per
    ''' device at a time. The writes to one device keep their order, and a slow device
    ''' holds up only its own writes. A write to a device that is offline or cannot be
    ''' reached is answered at once instead of filling a queue. The
    ''' <see cref="BACnetStatus">BACnetStatus</see> of the device reflects the outcome of
    ''' every write. A write whose address carries a Release After period goes through
    ''' here as well. Once its value is on the wire, the writer releases the property
    ''' again after the demanded number of seconds by writing the Null value to it.
    ''' </summary>
    Public NotInheritable Class BACnetWriter

        Private ReadOnly m_Client As IBACnetClient
        Private ReadOnly m_Resolver As BACnetAddressResolver
        Private ReadOnly m_Dispatcher As BACnetValueDispatcher
        Private ReadOnly m_Status As BACnetStatus
        Private ReadOnly m_Log As Action(Of String)

        ''' <summary>
        ''' m_Lock guards the queues, m_Busy, m_QueueLength, the holds, the pending counts and
        ''' m_Closed. m_QueueLength always equals the number of requests in all queues.
        ''' </summary>
        Private ReadOnly m_Lock As New Object
        Private ReadOnly m_Queues As New Dictionary(Of UInteger, Queue(Of BACnetWriteRequest))
        Private ReadOnly m_Busy As New HashSet(Of UInteger)
        Private m_QueueLength As Integer
        ' The open Release After holds, one per address and write priority. A hold is
        ' released after its time has passed, or by the driver when it stops.
        Private ReadOnly m_Holds As New Dictionary(Of String, BACnetHold)
        ' How many writes to an address are still pending, counted per hold key. A
        ' property stays commanded as long as a write to it is pending, so such an
        ' address is not released while a later write is still pending.
        Private ReadOnly m_PendingWrites As New Dictionary(Of String, Integer)
        Private m_Closed As Boolean

        ' The longest time a hold waits for its release. A Release After higher than a day
        ' is clamped to a day.
        Public Const MaxReleaseAfterSeconds As Double = 86400
        ' A release is retried after this time when it is not answered.
        Public Const ReleaseRetrySeconds As Double = 5

        ''' <summary>
        ''' The time a confirmed request waits for the device, passed to every read and
        ''' write.
        ''' </summary>
        Public Property TimeoutMs As Integer = 1000

        ''' <summary>
        ''' How often a confirmed request is sent again before it counts as lost.
        ''' </summary>
        Public Property Retries As Integer = 3

        ''' <summary>
        ''' The clock that the hold times are read from.
        ''' </summary>
        Public Property Clock As Func(Of Date) = Function() Date.UtcNow

        ''' <summary>
        ''' Creates the writer.
        ''' </summary>
        ''' <param name="client">Carries the reads and writes of a device, normally a
        ''' <see cref="BACnetClient">BACnetClient</see>.</param>
        ''' <param name="resolver">Resolves a BACnet device instance to its address and
        ''' answers whether it is offline.</param>
        ''' <param name="dispatcher">Knows the last application tag of a property and receives
        ''' the values that are read to learn it.</param>
        ''' <param name="status">Records the outcome of a write on the device.</param>
        ''' <param name="log">Receives the trace messages, see <see cref="Log">Log</see>.</param>
        Public Sub New(client As IBACnetClient, resolver As BACnetAddressResolver,
            dispatcher As BACnetValueDispatcher, status As BACnetStatus,
            log As Action(Of String))
            If client Is Nothing Then
                Throw New ArgumentNullException(NameOf(client))
            End If
            If resolver Is Nothing Then
                Throw New ArgumentNullException(NameOf(resolver))
            End If
            If dispatcher Is Nothing Then
                Throw New ArgumentNullException(NameOf(dispatcher))
            End If
            If status Is Nothing Then
                Throw New ArgumentNullException(NameOf(status))
            End If
            m_Client = client
            m_Resolver = resolver
            m_Dispatcher = dispatcher
            m_Status = status
            ' A missing log callback is replaced by one that drops the messages, so m_Log is never
            ' Nothing.
            m_Log = If(log, AddressOf Ignore)
        End Sub

        Private Shared Sub Ignore(message As String)
        End Sub

        ''' <summary>
        ''' How many write requests wait for their device, for the status Service.
        ''' </summary>
        Public ReadOnly Property QueueLength As Integer
            Get
                SyncLock m_Lock
                    Return m_QueueLength
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Queues a write. The request is held until <see cref="Tick">Tick</see> sends it,
        ''' so the caller never waits for the wire.
        ''' </summary>
        ''' <param name="request">The write to place. A request without an address is
        ''' completed right away with <see cref="BACnetWriteOutcome.Failed">Failed</see>.</param>
        Public Sub Enqueue(request As BACnetWriteRequest)
            ' A null request is dropped without any callback.
            If request Is Nothing Then
                Return
            End If
            If request.Address Is Nothing Then
                ' Without an address there is no device queue and no hold key, so Finish only
                ' calls the Completed callback.
                Finish(request, BACnetWriteOutcome.Failed, "the write has no BACnet address")
                Return
            End If
            Dim dev = request.Address.DeviceInstance
            SyncLock m_Lock
                Dim q As Queue(Of BACnetWriteRequest) = Nothing
                If Not m_Queues.TryGetValue(dev, q) Then
                    q = New Queue(Of BACnetWriteRequest)
                    m_Queues(dev) = q
                End If
                q.Enqueue(request)
                m_QueueLength += 1
                ' A demanded write to a holdable property keeps the pending release of the
                ' property back until this write itself is finished. A release sent by the
                ' writer is not such a demanded write and does not hold back the release
                ' it carries.
                If request.Release Is Nothing AndAlso Holdable(request.Address) Then
                    ' The count is raised under the same lock that queues the request. A hold that
                    ' comes due between queueing and sending is therefore not released over this
                    ' write.
                    request.HoldKey = MakeHoldKey(request.Address)
                    Dim pending As Integer = 0
                    m_PendingWrites.TryGetValue(request.HoldKey, pending)
                    m_PendingWrites(request.HoldKey) = pending + 1
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' How many holds wait for their release, for the status Service.
        ''' </summary>
        Public ReadOnly Property HoldCount As Integer
            Get
                SyncLock m_Lock
                    Return m_Holds.Count
                End SyncLock
            End Get
        End Property

        ' Only the Present Value property is holdable, and only as a whole, never one Array
        ' index of it, so the hold key is the address key with its write priority.
        Private Shared Function Holdable(a As BACnetTagAddress) As Boolean
            ' 85 is the BACnet property identifier of Present Value. An ArrayIndex below zero
            ' means the whole property, not one element.
            Return a.PropertyId = 85UI AndAlso a.ArrayIndex < 0
        End Function

        Private Shared Function MakeHoldKey(a As BACnetTagAddress) As String
            Return a.Key & "@" & a.WritePriority.ToString(CultureInfo.InvariantCulture)
        End Function

        ' The release period demanded at the address of a write, clamped to the legal range.
        Private Shared Function ReleaseSeconds(value As Double) As Double
            ' NaN, infinity and negative periods become 0, which means no hold is taken. A period
            ' of 100000 s is clamped to 86400 s.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 0 Then
                Return 0
            End If
            Return Math.Min(value, MaxReleaseAfterSeconds)
        End Function

        ' The current time. The clock can be replaced, so a faulting clock does not take the
        ' hold down with it. In that case the real time is read instead.
        Private Function UtcNow() As Date
            Try
                Return Clock.Invoke()
            Catch
                Return Date.UtcNow
            End Try
        End Function

        ''' <summary>
        ''' Fails all queued writes with the outcome
        ''' <see cref="BACnetWriteOutcome.Offline">Offline</see>. Used when the driver
        ''' stops. The holds stay held; they are released by <see cref="ReleaseHeldNow">ReleaseHeldNow</see>.
        ''' </summary>
        ''' <param name="message">The reason the writes were not carried.</param>
        Public Sub FailQueued(message As String)
            Dim requests As New List(Of BACnetWriteRequest)
            SyncLock m_Lock
                For Each q In m_Queues.Values
                    requests.AddRange(q)
                Next
                m_Queues.Clear()
                ' The count drops by exactly the requests taken, which keeps it equal to the sum
                ' of the queue lengths.
                m_QueueLength -= requests.Count
            End SyncLock
            For Each request In requests
                Finish(request, BACnetWriteOutcome.Offline, message)
            Next
        End Sub

        ''' <summary>
        ''' Sends the writes, at most one per device at a time. A write to an offline or
        ''' unresolved device is answered at once instead of filling its queue. A queued
        ''' device whose last write is still on the wire is not touched. A hold whose release
        ''' time has passed places its release on the device's write queue. The release is
        ''' written like a demanded write and keeps the order of the device's writes.
        ''' </summary>
        ''' <returns>How many writes were started.</returns>
        Public Function Tick() As Integer
            ' Due releases are placed first, so a release that comes due is sent in this same tick
            ' when its device is idle.
            QueueDueReleases()
            Dim devices As List(Of UInteger)
            SyncLock m_Lock
                If m_Queues.Count = 0 Then
                    Return 0
                End If
                ' The device keys are copied, so the lock is not held while TickDevice calls the
                ' resolver.
                devices = New List(Of UInteger)(m_Queues.Keys)
            End SyncLock
            Dim started As Integer = 0
            For Each dev In devices
                If TickDevice(dev) Then
                    started += 1
                End If
            Next
            Return started
        End Function

        ' Places the releases of all holds whose time has passed on the write queue of their
        ' device. A release that is already on its way is not placed again.
        Private Sub QueueDueReleases()
            Dim due As List(Of BACnetHold)
            Dim now = UtcNow()
            SyncLock m_Lock
                If m_Holds.Count = 0 OrElse m_Closed Then
                    Return
                End If
                due = New List(Of BACnetHold)
                For Each hold In m_Holds.Values
                    ' A hold is released only once no write to its address is still
                    ' pending. A write that comes after the hold belongs to the commanded state.
                    If Not hold.Releasing AndAlso hold.DueUtc <= now _
                            AndAlso Not m_PendingWrites.ContainsKey(hold.Key) Then
                        due.Add(hold)
                    End If
                Next
            End SyncLock
            For Each hold In due
                Dim offline As Boolean
                Try
                    ' A fault of the resolver counts as offline. The release is skipped this time,
                    ' but the hold stays due and is tried again on a later tick.
                    offline = m_Resolver.IsOffline(hold.Address.DeviceInstance)
                Catch
                    ' The device state cannot be answered, so the release is not sent now.
                    ' It is placed again on a later tick.
                    offline = True
                End Try
                If offline Then
                    Continue For
                End If
                SyncLock m_Lock
                    Dim current As BACnetHold = Nothing
                    ' The hold is checked again under the lock, because the resolver was called
                    ' without it. In the meantime the stop may have cleared the holds, or a new
                    ' write may have replaced this hold or become pending. Another tick may also
                    ' have placed the release already.
                    If m_Closed OrElse Not m_Holds.TryGetValue(hold.Key, current) _
                            OrElse current IsNot hold OrElse hold.Releasing _
                            OrElse m_PendingWrites.ContainsKey(hold.Key) Then
                        Continue For
                    End If
                    ' Releasing is set before the lock is left, so a concurrent tick skips this
                    ' hold. ReleaseFinished clears it again.
                    hold.Releasing = True
                End SyncLock
                ' Enqueue sets a HoldKey only when Release is Nothing, so this release request
                ' gets none. It therefore never counts as a pending write of its own address.
                Enqueue(New BACnetWriteRequest With {
                    .Address = hold.Address,
                    .Release = hold})
            Next
        End Sub

        Private Function TickDevice(dev As UInteger) As Boolean
            ' Resolve the address of the device first, then take a request. Only the queue
            ' is taken under the lock, so the resolver is never called with the lock held.
            Dim addr As BacnetAddress = Nothing
            Dim fail As String = Nothing
            Try
                If m_Resolver.IsOffline(dev) Then
                    fail = "device " & dev & " is offline"
                ElseIf Not m_Resolver.TryGetAddress(dev, addr) Then
                    fail = "device " & dev & " has not answered WhoIs"
                    ' A resolve is asked for, so a later tick may find the address. The writes
                    ' queued now still fail as offline.
                    m_Resolver.RequestResolve(dev)
                End If
            Catch ex As Exception
                ' Resolving a device address can fault. A request must never hang
                ' because of it.
                addr = Nothing
                fail = "device " & dev & " could not be resolved: " & ex.Message
                Log(fail)
            End Try
            Dim failedAtOnce As List(Of BACnetWriteRequest) = Nothing
            Dim request As BACnetWriteRequest = Nothing
            SyncLock m_Lock
                Dim q As Queue(Of BACnetWriteRequest) = Nothing
                If m_Queues.TryGetValue(dev, q) Then
                    ' When the device is offline or unresolved, its whole waiting queue is failed
                    ' at once instead of waiting for the device to come back.
                    If fail IsNot Nothing Then
                        failedAtOnce = New List(Of BACnetWriteRequest)(q)
                        q.Clear()
                        m_QueueLength -= failedAtOnce.Count
                    ElseIf q.Count > 0 AndAlso Not m_Busy.Contains(dev) Then
                        request = q.Dequeue()
                        m_QueueLength -= 1
                        m_Busy.Add(dev)
                    End If
                    ' An empty queue is dropped, also while the device is busy, so Tick returns
                    ' early when nothing waits. The next Enqueue creates it again.
                    If q.Count = 0 Then
                        m_Queues.Remove(dev)
                    End If
                End If
            End SyncLock
            ' The callbacks of the failed writes run outside of the lock.
            If failedAtOnce IsNot Nothing Then
                For Each r In failedAtOnce
                    Finish(r, BACnetWriteOutcome.Offline, fail)
                Next
            End If
            If request Is Nothing Then
                Return False
            End If
            ' The task of RunAsync is not awaited. RunAsync catches every fault itself and frees
            ' the device in its Finally block.
            RunAsync(request, addr)
            Return True
        End Function

        ' Starts a read. A fault while starting it comes back as a faulted task, so the
        ' caller handles it like a failed read.
        Private Function StartRead(addr As BacnetAddress, a As BACnetTagAddress) As Task(Of IList(Of BacnetValue))
            Try
                Dim read = m_Client.ReadPropertyAsync(addr, a.ObjectId, a.PropertyId,
                    a.PropertyReference.propertyArrayIndex,
                    TimeoutMs, Retries)
                If read Is Nothing Then
                    ' A missing task becomes a faulted task with a clear message, so the caller
                    ' handles it as a failed request rather than meeting a null reference.
                    Throw New InvalidOperationException("the BACnet client returned no task")
                End If
                Return read
            Catch ex As Exception
                ' The message is never sent. The data type stays unknown, and another device
                ' is not held back.
                Dim fault = NotSent(ex)
                Return Task.FromException(Of IList(Of BacnetValue))(fault)
            End Try
        End Function

        Private Function StartWrite(addr As BacnetAddress, a As BACnetTagAddress, bv As BacnetValue) As Task
            Try
                Dim write = m_Client.WritePropertyAsync(addr, a.ObjectId, a.PropertyId,
                    New List(Of BacnetValue) From {bv}, a.WritePriority,
                    a.PropertyReference.propertyArrayIndex,
                    TimeoutMs, Retries)
                If write Is Nothing Then
                    Throw New InvalidOperationException("the BACnet client returned no task")
                End If
                Return write
            Catch ex As Exception
                ' The message is never sent. The value does not go on the wire, and another
                ' device is not held back.
                Dim fault = NotSent(ex)
                Return Task.FromException(fault)
            End Try
        End Function

        ' The value a release writes to the property: the Null value.
        Private Shared Function NullValue() As BacnetValue
            Return New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL, Nothing)
        End Function

        ' Wraps a fault raised while a request is being started, so it reports why the
        ' message never reached the wire.
        Private Shared Function NotSent(ex As Exception) As Exception
            ' The original fault stays as the inner exception. The message states that nothing
            ' went on the wire.
            Return New TimeoutException("request not sent: " & ex.Message, ex)
        End Function

        ' The application tag a property is answered in, so the value is written in the tag
        ' of the property. When the tag is missing, the reason names the reply of the device.
        Private Shared Function UsableTag(values As IList(Of BacnetValue),
            ByRef reason As String) As BacnetApplicationTags?
            reason = Nothing
            Dim error_code As String = ""
            If values Is Nothing OrElse values.Count = 0 Then
                reason = "reading the property returned no value"
            ElseIf BACnetValueConverter.IsErrorValue(values(0), error_code) Then
                reason = "reading the property returned error " & error_code
            ElseIf values(0).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_NULL Then
                reason = "reading the property returned NULL"
            Else
                Return values(0).Tag
            End If
            reason = reason & ", so its BACnet data type is unknown and the value cannot be written"
            Return Nothing
        End Function

        ' Handles a fault of a confirmed BACnet request: the read that learns the type, the
        ' write itself, or a release. A timeout is recorded on the device and can take the
        ' device offline. A rejection shows that the device answered, so only the value fails.
        Private Function RequestFailed(dev As UInteger, a As BACnetTagAddress, what As String,
            failure As Exception, ByRef message As String) As BACnetWriteOutcome
            Dim timeout = BACnetFailure.Classify(failure) = BACnetFailureKind.Timeout
            ' Only a failed read gets the prefix, so the caller can tell a failed type lookup from
            ' a failed write.
            message = (If(what = "read", "reading the property to learn its BACnet data type failed: ", "")) & failure.Message
            Log("device " & dev & " " & what & " " & a.Key & " failed (" &
                If(timeout, "timeout", "rejected") & "): " & failure.Message)
            ' A rejection proves the device answered, so the device is recorded as answering and
            ' only the write fails.
            If Not timeout Then
                DeviceAnswered(dev)
                Return BACnetWriteOutcome.Failed
            End If
            Try
                m_Status.ReportError(dev, failure.Message)
                m_Resolver.RecordFailure(dev)
                If m_Resolver.IsOffline(dev) Then
                    m_Status.ReportOffline(dev)
                    Return BACnetWriteOutcome.Offline
                End If
            Catch ex As Exception
                ' When recording the timeout faults, the outcome stays Failed even if the device
                ' has gone offline.
                Log("device " & dev & ": recording the timeout failed: " & ex.Message)
            End Try
            Return BACnetWriteOutcome.Failed
        End Function

        ' Records the answer of the device. A fault while recording it is only logged and
        ' does not abort the confirmation of the write.
        Private Sub DeviceAnswered(dev As UInteger)
            Try
                m_Resolver.RecordSuccess(dev)
                m_Status.ReportSuccess(dev)
            Catch ex As Exception
                Log("device " & dev & ": recording the answer failed: " & ex.Message)
            End Try
        End Sub

        ' Runs the Release After bookkeeping of a write and then confirms the write on its
        ' Completed callback. A fault in the bookkeeping is caught here and never interrupts
        ' the confirmation.
        Private Sub Finish(req As BACnetWriteRequest, outcome As BACnetWriteOutcome, message As String)
            Try
                If req.Release IsNot Nothing Then
                    ReleaseFinished(req, outcome, message)
                ElseIf req.HoldKey IsNot Nothing Then
                    WriteFinished(req, outcome)
                End If
            Catch ex As Exception
                Log("write " & req.Address.Key & ": the Release After bookkeeping failed: " & ex.Message)
            End Try
            Dim done = req.Completed
            If done IsNot Nothing Then
                Try
                    ' The callback never receives Nothing as its message.
                    done(outcome, If(message, ""))
                Catch ex As Exception
                    Log("write " & If(req.Address Is Nothing, "(no address)", req.Address.Key) &
                        " completion failed: " & ex.Message)
                End Try
            End If
        End Sub

        ' After a demanded write, the count of its pending writes drops. A successful write
        ' with a Release After starts a hold that releases the property after the demanded
        ' time. A successful write without one ends an open hold of the property.
        Private Sub WriteFinished(req As BACnetWriteRequest, outcome As BACnetWriteOutcome)
            Dim releaseAfter = ReleaseSeconds(req.ReleaseAfterSeconds)
            Dim releaseNow As Boolean
            SyncLock m_Lock
                Dim pending As Integer = 0
                If m_PendingWrites.TryGetValue(req.HoldKey, pending) Then
                    ' When the count reaches zero the key is removed, because QueueDueReleases
                    ' only tests whether the key exists. FailQueued and an offline device also end
                    ' their writes through Finish, so their counts drop too.
                    If pending <= 1 Then
                        m_PendingWrites.Remove(req.HoldKey)
                    Else
                        m_PendingWrites(req.HoldKey) = pending - 1
                    End If
                End If
                If outcome <> BACnetWriteOutcome.Success Then
                    ' A failed write leaves the property as the device answered it before,
                    ' so nothing is released.
                    Return
                End If
                ' A write can finish after the stop. If it carries a Release After, it is
                ' released directly so that the release still reaches the device.
                releaseNow = m_Closed AndAlso releaseAfter > 0
                If Not m_Closed AndAlso releaseAfter > 0 Then
                    m_Holds(req.HoldKey) = New BACnetHold(req.HoldKey, req.Address,
                        UtcNow().AddSeconds(releaseAfter))
                ElseIf Not m_Closed Then
                    ' A successful write without a Release After now commands the property. Any
                    ' older hold of the same key is dropped, so it will not write Null over this
                    ' value.
                    m_Holds.Remove(req.HoldKey)
                End If
            End SyncLock
            If releaseNow Then
                ReleaseAfterClose(req.Address)
            End If
        End Sub

        ' Enters the outcome of a release in the hold state and logs it. A confirmed or
        ' rejected release ends its hold, and an unanswered one is retried later. A newer
        ' hold of the same address is not touched.
        Private Sub ReleaseFinished(req As BACnetWriteRequest, outcome As BACnetWriteOutcome, message As String)
            Dim hold = req.Release
            Dim result As String
            SyncLock m_Lock
                hold.Releasing = False
                Dim current As BACnetHold = Nothing
                ' The hold is compared by reference. A successful write during the release may
                ' have put a newer hold under the same key, and that one must stay. Releasing is
                ' cleared on this instance either way.
                Dim owned = m_Holds.TryGetValue(hold.Key, current) AndAlso current Is hold
                If outcome = BACnetWriteOutcome.Success OrElse req.Rejected Then
                    ' Confirmed, or rejected by the device, so a later release would not
                    ' do any better.
                    If owned Then
                        m_Holds.Remove(hold.Key)
                    End If
                    result = If(outcome = BACnetWriteOutcome.Success, "released",
                        "release rejected, hold dropped: " & message)
                Else
                    ' A lost release is sent again, and the value stays commanded until
                    ' then.
                    hold.DueUtc = UtcNow().AddSeconds(ReleaseRetrySeconds)
                    result = "release not answered, retried in " &
                        ReleaseRetrySeconds.ToString(CultureInfo.InvariantCulture) & " s: " & message
                End If
            End SyncLock
            Log("write " & hold.Key & " (Release After): " & result)
        End Sub

        ''' <summary>
        ''' Releases all holds right now by writing the Null value to their properties,
        ''' and waits until the releases are answered or the request time has passed. Used
        ''' when the driver stops. Afterwards no new hold is taken, and a write that finishes
        ''' later with a Release After is released directly. A hold whose device is offline
        ''' or unresolved is not released.
        ''' </summary>
        ''' <returns>How many releases were confirmed.</returns>
        Public Function ReleaseHeldNow() As Integer
            Dim holds As List(Of BACnetHold)
            SyncLock m_Lock
                ' m_Closed is set under the same lock that empties m_Holds. From now on
                ' QueueDueReleases places no more releases, and WriteFinished takes no new hold. A
                ' release already on a queue finds its hold gone and leaves m_Holds alone.
                m_Closed = True
                holds = New List(Of BACnetHold)(m_Holds.Values)
                m_Holds.Clear()
            End SyncLock
            If holds.Count = 0 Then
                Return 0
            End If
            Dim held As New List(Of BACnetHold)
            Dim releases As New List(Of Task)
            For Each hold In holds
                ' held and releases are filled together, so index i names the same hold in both
                ' lists.
                Dim release = StartRelease(hold.Address, hold.Key)
                If release IsNot Nothing Then
                    held.Add(hold)
                    releases.Add(release)
                End If
            Next
            If releases.Count = 0 Then
                Return 0
            End If
            ' The wait covers every send of one request: the first send plus Retries resends, each
            ' up to TimeoutMs. With 1000 ms and 3 retries that is 1000 * 4 = 4000 ms. A zero or
            ' negative setting counts as 1 ms and no resends. The product is a Long and is
            ' clamped, so it cannot overflow an Integer.
            Dim timeout As Long = Math.Max(TimeoutMs, 1) * (Math.Max(Retries, 0) + 1L)
            Try
                ' WaitAll throws when a release faults or is cancelled. That is ignored here
                ' because the status of each task is read one by one below. A release still
                ' running after the wait is reported as not answered in time.
                Task.WaitAll(releases.ToArray(), CInt(Math.Min(timeout, Integer.MaxValue)))
            Catch
            End Try
            Dim released As Integer = 0
            For i As Integer = 0 To releases.Count - 1
                Dim release = releases(i)
                If release.Status = TaskStatus.RanToCompletion Then
                    released += 1
                    Log("write " & held(i).Key & " (Release After): released on stop")
                ElseIf release.IsFaulted Then
                    Log("write " & held(i).Key & " (Release After): release on stop failed, the value stays commanded: " &
                        release.Exception.GetBaseException().Message)
                Else
                    Log("write " & held(i).Key & " (Release After): release on stop not answered in time, the value may stay commanded")
                End If
            Next
            Return released
        End Function

        ' Releases the value of an address whose write finished while the writer is already
        ' closed. No request runs on the write queue anymore, so the release is sent
        ' directly and its answer is only logged.
        Private Sub ReleaseAfterClose(a As BACnetTagAddress)
            Dim key = MakeHoldKey(a)
            Dim release = StartRelease(a, key)
            If release IsNot Nothing Then
                release.ContinueWith(
                    Sub(done)
                        If done.IsFaulted Then
                            Log("write " & key & " (Release After): release on stop failed, the value stays commanded: " &
                                done.Exception.GetBaseException().Message)
                        Else
                            Log("write " & key & " (Release After): released on stop")
                        End If
                    End Sub, TaskContinuationOptions.ExecuteSynchronously)
            End If
        End Sub

        ' Starts the release at an address by writing the Null value to the property.
        ' Returns Nothing when the device cannot be reached right now.
        Private Function StartRelease(a As BACnetTagAddress, key As String) As Task
            Dim dev = a.DeviceInstance
            Dim addr As BacnetAddress = Nothing
            Try
                If m_Resolver.IsOffline(dev) OrElse Not m_Resolver.TryGetAddress(dev, addr) Then
                    Log("write " & key & " (Release After): device " & dev &
                        " is offline or unresolved, the value stays commanded")
                    Return Nothing
                End If
            Catch ex As Exception
                Log("write " & key & " (Release After): device " & dev &
                    " could not be resolved, the value stays commanded: " & ex.Message)
                Return Nothing
            End Try
            Return StartWrite(addr, a, NullValue())
        End Function

        ' Traces the message. A faulting trace callback must never take a device request
        ' down with it.
        Private Sub Log(message As String)
            Try
                m_Log(message)
            Catch
            End Try
        End Sub

        ' Carries out a single write. A release writes the Null value. Otherwise the value
        ' is converted in the application tag the property is answered in. When that tag
        ' is not known yet, the property is read first, and its reply is handed to the
        ' Dispatcher. The address of the device was resolved by the caller.
        Private Async Function RunAsync(req As BACnetWriteRequest, addr As BacnetAddress) As Task
            Dim a = req.Address
            Dim dev = a.DeviceInstance
            Dim outcome As BACnetWriteOutcome = BACnetWriteOutcome.Failed
            Dim message As String = ""
            Try
                If req.Release IsNot Nothing Then
                    Dim releaseFailure As Exception = Nothing
                    Try
                        Await StartWrite(addr, a, NullValue()).ConfigureAwait(False)
                    Catch ex As Exception
                        releaseFailure = ex
                    End Try
                    If releaseFailure IsNot Nothing Then
                        ' Rejected tells ReleaseFinished to drop the hold instead of retrying it.
                        ' It is taken from the classification of the same fault that RequestFailed
                        ' receives.
                        req.Rejected = CInt(BACnetFailure.Classify(releaseFailure)) <> 0
                        outcome = RequestFailed(dev, a, "release", releaseFailure, message)
                        Exit Try
                    End If
                    outcome = BACnetWriteOutcome.Success
                    DeviceAnswered(dev)
                    Exit Try
                End If
                Dim tag = m_Dispatcher.LastApplicationTag(a.Key)
                Dim tagRejected As String = Nothing
                ' Properties handled by the object type rule need no reply, so no read is sent for
                ' them.
                If Not tag.HasValue AndAlso Not BACnetValueConverter.UsesObjectTypeRule(a.ObjectType, a.PropertyId) Then
                    Dim values As IList(Of BacnetValue) = Nothing
                    Dim readFailure As Exception = Nothing
                    Try
                        values = Await StartRead(addr, a).ConfigureAwait(False)
                    Catch ex As Exception
                        readFailure = ex
                    End Try
                    If readFailure IsNot Nothing Then
                        outcome = RequestFailed(dev, a, "read", readFailure, message)
                        Exit Try
                    End If
                    DeviceAnswered(dev)
                    tag = UsableTag(values, tagRejected)
                    If tag.HasValue Then
                        ' The reply goes to the Dispatcher only when it gave a usable tag, so a
                        ' later write to this address can skip the read.
                        m_Dispatcher.Enqueue(a.Key, values, Date.UtcNow)
                    End If
                End If
                Dim bv As BacnetValue
                Try
                    bv = BACnetValueConverter.ToBacnetValue(req.Value, a.ObjectType, tag, a.PropertyId)
                Catch ex As Exception
                    ' The data type of the property is unknown or the value does not fit
                    ' it, so the value is not written to the wire at all.
                    Dim reason = If(tagRejected IsNot Nothing AndAlso TypeOf ex Is InvalidOperationException,
                        tagRejected, ex.Message)
                    message = reason
                    Log("write " & a.Key & " failed: " & reason)
                    ' The Return leaves outcome at Failed. The Finally block still frees the
                    ' device and calls Finish.
                    Return
                End Try
                Dim writeFailure As Exception = Nothing
                Try
                    Await StartWrite(addr, a, bv).ConfigureAwait(False)
                Catch ex As Exception
                    writeFailure = ex
                End Try
                If writeFailure IsNot Nothing Then
                    outcome = RequestFailed(dev, a, "write", writeFailure, message)
                    Exit Try
                End If
                outcome = BACnetWriteOutcome.Success
                message = ""
                DeviceAnswered(dev)
            Catch ex As Exception
                ' An unexpected fault ends the write with the value as the device answered
                ' it before. It is traced and reported as the reason of the failure.
                message = ex.Message
                Log("write " & a.Key & " failed: " & ex.Message)
            Finally
                SyncLock m_Lock
                    ' The device is freed before Finish runs. A write enqueued from the Completed
                    ' callback, or the next one in the queue, can then be started by the next
                    ' tick. Finish runs on every path, also after the early Return when the value
                    ' cannot be converted.
                    m_Busy.Remove(dev)
                End SyncLock
                Finish(req, outcome, message)
            End Try
        End Function

    End Class

End Namespace
