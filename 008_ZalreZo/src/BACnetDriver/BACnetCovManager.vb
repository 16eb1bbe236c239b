Imports System.Globalization
Imports System.IO.BACnet
Imports System.Threading

Namespace BACnetDriver

    ''' <summary>
    ''' Keeps one BACnet COV subscription per watched object and turns its notifications
    ''' into tag values, so a tag is pushed when its value changes rather than polled.
    ''' </summary>
    Public NotInheritable Class BACnetCovManager

        ''' <summary>A BACnet object, its watched addresses and its liveness.</summary>
        Private NotInheritable Class Subscription
            Public DeviceInstance As UInteger
            Public ObjectId As BacnetObjectId
            Public ObjectKey As String
            Public ReadOnly Addresses As New List(Of BACnetTagAddress)
            Public SubscribedAt As DateTime = DateTime.MinValue
            Public Active As Boolean
            Public Rejected As Boolean
            Public InFlight As Boolean
            Public ResubscribeDue As Boolean
        End Class

        ''' <summary>
        ''' Raised when a device refused COV for one object, once for each of its addresses,
        ''' so the tags can be handed back to ordinary reading at once.
        ''' </summary>
        Public Event SubscriptionRejected As BACnetCovFallbackHandler

        ''' <summary>
        ''' Raised with the addresses that need one reading, because their subscription was
        ''' just established or renewed after its device announced itself.
        ''' </summary>
        Public Event InitialReadNeeded As BACnetCovReadHandler

        'A property that a COV notification carries: the present value or the status
        'flags of the whole property, not an array element.
        Public Shared Function CanUseCov(ByVal address As BACnetTagAddress) As Boolean
            ' A negative ArrayIndex means the whole property, not one element.
            Return address IsNot Nothing AndAlso address.ArrayIndex < 0 AndAlso
                   (address.PropertyId = CType(BacnetPropertyIds.PROP_PRESENT_VALUE, UInteger) OrElse
                    address.PropertyId = CType(BacnetPropertyIds.PROP_STATUS_FLAGS, UInteger))
        End Function

        Private ReadOnly m_Client As IBACnetClient
        Private ReadOnly m_Resolver As BACnetAddressResolver
        Private ReadOnly m_Dispatcher As BACnetValueDispatcher
        Private ReadOnly m_Status As BACnetStatus
        Private ReadOnly m_Clock As Func(Of DateTime)
        Private ReadOnly m_Log As Action(Of String)

        'The subscription table: one per watched object, keyed by ObjectKeyOf.
        Private ReadOnly m_Lock As New Object
        ''' <summary>
        ''' Replaced as a whole by SetTags, so it is not ReadOnly, and it is read and written only
        ''' under m_Lock.
        ''' </summary>
        Private m_Subs As Dictionary(Of String, Subscription) = New Dictionary(Of String, Subscription)(StringComparer.Ordinal)
        'Nonzero once this instance has been detached. A detached instance starts no new
        'work, and whatever it leaves in flight is discarded on completion.
        Private m_Detached As Integer

        'The initial reads owed to tags, until RaiseInitialReads raises them.
        Private ReadOnly m_ReadsDue As New List(Of BACnetTagAddress)
        Private ReadOnly m_ReadsDueKeys As New HashSet(Of String)(StringComparer.Ordinal)

        'The number of subscription requests in flight per device, kept at or below
        'MaxInFlightPerDevice; work beyond the budget waits for a freed slot.
        Private ReadOnly m_InFlightByDevice As New Dictionary(Of UInteger, Integer)
        Public Const MaxInFlightPerDevice As Integer = 2

        'The subscriptions whose cancel is queued or in flight, and the queue of cancels
        'still to send.
        Private ReadOnly m_Cancelling As New HashSet(Of String)(StringComparer.Ordinal)
        Private ReadOnly m_CancelQueue As New List(Of Subscription)
        'Set once CancelAllNow has begun: no new subscription is started after it.
        Private m_Closed As Boolean

        'Lifetime in seconds written with every SubscribeCOV request.
        Public Property LifetimeSeconds As UInteger = 300
        'Transaction timeout and retries of a COV request.
        Public Property TimeoutMs As Integer = 1000
        Public Property Retries As Integer = 3

        'The subscriber process identifier sent with every request; notifications for
        'another identifier are ignored.
        Public Property SubscriberProcessId As UInteger = 1

        Public Sub New(ByVal client As IBACnetClient,
                       ByVal resolver As BACnetAddressResolver,
                       ByVal dispatcher As BACnetValueDispatcher,
                       ByVal status As BACnetStatus,
                       ByVal clock As Func(Of DateTime),
                       ByVal log As Action(Of String))
            If client Is Nothing Then Throw New ArgumentNullException(NameOf(client))
            If resolver Is Nothing Then Throw New ArgumentNullException(NameOf(resolver))
            If dispatcher Is Nothing Then Throw New ArgumentNullException(NameOf(dispatcher))
            If status Is Nothing Then Throw New ArgumentNullException(NameOf(status))

            m_Client = client
            m_Resolver = resolver
            m_Dispatcher = dispatcher
            m_Status = status
            ' Without a clock the manager uses UTC, and without a log its messages are dropped.
            m_Clock = If(clock, New Func(Of DateTime)(Function() DateTime.UtcNow))
            m_Log = If(log, New Action(Of String)(AddressOf Ignore))

            AddHandler m_Client.CovReceived, AddressOf OnCov
            AddHandler m_Resolver.DeviceOnlineChanged, AddressOf OnDeviceOnlineChanged
            AddHandler m_Resolver.DeviceAnnounced, AddressOf OnDeviceAnnounced
        End Sub

        Private Shared Sub Ignore(ByVal message As String)
        End Sub

        'Stops handling notifications and device events. Cancelling the outstanding
        'subscriptions is a separate operation, CancelAllNow.
        Public Sub Detach()
            ' The exchange makes Detach idempotent, so the handlers are removed only once.
            If Interlocked.Exchange(m_Detached, 1) = 0 Then
                RemoveHandler m_Client.CovReceived, AddressOf OnCov
                RemoveHandler m_Resolver.DeviceOnlineChanged, AddressOf OnDeviceOnlineChanged
                RemoveHandler m_Resolver.DeviceAnnounced, AddressOf OnDeviceAnnounced
            End If
        End Sub

        Private ReadOnly Property IsDetached As Boolean
            Get
                Return Volatile.Read(m_Detached) <> 0
            End Get
        End Property

        Private Shared Function ObjectKeyOf(ByVal deviceInstance As UInteger,
                                            ByVal objectTypeNumber As Integer,
                                            ByVal objectInstance As UInteger) As String
            ' Example: device 5, object type 0, instance 3 gives "5:0:3". The invariant culture
            ' keeps the key the same on every machine.
            Return String.Format(CultureInfo.InvariantCulture, "{0}:{1}:{2}", deviceInstance, objectTypeNumber, objectInstance)
        End Function

#Region "The subscription table, seen by the scheduler"

        ''' <summary>
        ''' Brings the subscriptions in line with the tags currently in the configuration:
        ''' one subscription per watched object. A subscription that is already watched is
        ''' carried over, and one that no tag watches any more is cancelled.
        ''' </summary>
        Public Sub SetTags(ByVal tags As IEnumerable(Of BACnetTagAddress))
            Dim tagList As List(Of BACnetTagAddress) = New List(Of BACnetTagAddress)
            ' The caller's sequence is copied before the lock, so enumerating it never runs under
            ' m_Lock.
            If tags IsNot Nothing Then tagList.AddRange(tags)

            SyncLock m_Lock
                Dim subs As Dictionary(Of String, Subscription) = New Dictionary(Of String, Subscription)(StringComparer.Ordinal)
                Dim carried As Dictionary(Of Subscription, HashSet(Of String)) = New Dictionary(Of Subscription, HashSet(Of String))
                For Each address As BACnetTagAddress In tagList
                    If address Is Nothing Then Continue For
                    Dim key As String = ObjectKeyOf(address.DeviceInstance, CInt(address.ObjectType), address.ObjectInstance)
                    Dim sub1 As Subscription = Nothing
                    If Not subs.TryGetValue(key, sub1) Then
                        If m_Subs.TryGetValue(key, sub1) Then
                            'Already watched - its watch is carried over, and only the
                            'addresses it just gained need a first reading.
                            Dim watchedKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)
                            For Each watched As BACnetTagAddress In sub1.Addresses
                                watchedKeys.Add(watched.Key)
                            Next
                            carried(sub1) = watchedKeys
                            ' The same Subscription instance is reused, so its Active, InFlight
                            ' and Rejected state survive, and a request in flight still passes
                            ' IsCurrent. Its addresses are rebuilt from the current tags, so
                            ' removed tags drop out.
                            sub1.Addresses.Clear()
                        Else
                            sub1 = New Subscription With {.DeviceInstance = address.DeviceInstance, .ObjectId = address.ObjectId, .ObjectKey = key}
                        End If
                        subs(key) = sub1
                    End If
                    ' An address listed twice is kept once.
                    If Not sub1.Addresses.Contains(address) Then sub1.Addresses.Add(address)
                Next
                'An object no longer watched has its subscription cancelled, unless the
                'manager is closed; a carried-over active subscription that gained an
                'address has its addresses read once.
                If Not m_Closed Then
                    For Each sub1 As Subscription In m_Subs.Values
                        ' An in-flight subscription is left alone here. Complete queues its cancel
                        ' once the request has finished.
                        If Not subs.ContainsKey(sub1.ObjectKey) AndAlso sub1.Active AndAlso Not sub1.Rejected AndAlso
                           Not sub1.InFlight Then QueueCancel(sub1)
                    Next
                End If
                ' Subscriptions left out of the new table stop being current. From then on
                ' TryClaim refuses them, and a completion for one of them raises no reads or
                ' fallbacks.
                m_Subs = subs
                For Each entry As KeyValuePair(Of Subscription, HashSet(Of String)) In carried
                    ' A carried subscription that is not yet active gets its reads when it is
                    ' accepted, since Complete queues them for any subscription that was inactive.
                    If Not entry.Key.Active Then Continue For
                    For Each address As BACnetTagAddress In entry.Key.Addresses
                        ' One new address is enough. QueueInitialRead then queues every address of
                        ' the subscription, and Exit For stops the scan.
                        If Not entry.Value.Contains(address.Key) Then QueueInitialRead(entry.Key) : Exit For
                    Next
                Next
            End SyncLock
        End Sub

        'Queues the addresses of a subscription, once each, for the driver to read.
        Private Sub QueueInitialRead(ByVal s As Subscription)
            For Each address As BACnetTagAddress In s.Addresses
                If m_ReadsDueKeys.Add(address.Key) Then m_ReadsDue.Add(address)
            Next
        End Sub

        ''' <summary>
        ''' True when the object of this key or tag address has an active subscription,
        ''' so the tags naming it can be excluded from the polling schedule.
        ''' </summary>
        Public Function IsSubscribed(ByVal objectKey As String) As Boolean
            If objectKey Is Nothing Then Return False
            Dim key As String = objectKey
            Dim parsedAddress As BACnetTagAddress = Nothing
            ' A string that parses as a tag address is reduced to its object key. Any other string
            ' is looked up as it stands.
            If BACnetTagAddress.TryParse(objectKey, parsedAddress) Then key = ObjectKeyOf(parsedAddress.DeviceInstance, CInt(parsedAddress.ObjectType), parsedAddress.ObjectInstance)
            SyncLock m_Lock
                Dim s As Subscription = Nothing
                Return m_Subs.TryGetValue(key, s) AndAlso s.Active
            End SyncLock
        End Function

        'Whether the device has a request slot free; called under m_Lock.
        Private Function HasSlot(ByVal deviceInstance As UInteger) As Boolean
            Dim inFlight As Integer
            ' A device without an entry has no request in flight.
            Return Not m_InFlightByDevice.TryGetValue(deviceInstance, inFlight) OrElse inFlight < MaxInFlightPerDevice
        End Function

        Private Sub TakeSlot(ByVal deviceInstance As UInteger)
            Dim inFlight As Integer
            m_InFlightByDevice.TryGetValue(deviceInstance, inFlight)
            m_InFlightByDevice(deviceInstance) = inFlight + 1
        End Sub

        Private Sub ReleaseSlot(ByVal deviceInstance As UInteger)
            Dim inFlight As Integer
            If m_InFlightByDevice.TryGetValue(deviceInstance, inFlight) Then
                ' The entry is removed at zero, so the table holds only devices that have requests
                ' outstanding. A release without an entry changes nothing.
                If inFlight <= 1 Then m_InFlightByDevice.Remove(deviceInstance) Else m_InFlightByDevice(deviceInstance) = inFlight - 1
            End If
            ' PulseAll needs m_Lock to be held, so ReleaseSlot must only be called inside SyncLock
            ' m_Lock.
            Monitor.PulseAll(m_Lock) 'Work that waits for a freed slot proceeds.
        End Sub

        Private Function IsCurrent(ByVal s As Subscription) As Boolean
            Dim current As Subscription = Nothing
            Return m_Subs.TryGetValue(s.ObjectKey, current) AndAlso current Is s
        End Function
#End Region

#Region "Subscribing and cancelling"

        ''' <summary>
        ''' Sends the queued cancels, then starts the subscription of every object that is
        ''' due and whose device is reachable, inactive ones first, within each device's
        ''' budget. Returns the number of subscription requests started.
        ''' </summary>
        Public Function Tick(ByVal now As DateTime) As Integer
            If IsDetached Then Return 0
            Dim renewAfter As Double
            Dim started As Integer
            SyncLock m_Lock
                ' Checked again after the cancels are sent, since CancelAllNow may close the
                ' manager in between.
                If m_Closed Then Return 0
            End SyncLock
            ' Queued cancels are sent before new requests, so they claim device slots first.
            SendQueuedCancels(Nothing)
            Dim runList As List(Of Subscription) = New List(Of Subscription)
            SyncLock m_Lock
                If m_Closed Then Return 0
                Dim activeSubs As List(Of Subscription) = New List(Of Subscription)
                For Each sub1 As Subscription In m_Subs.Values
                    If sub1.Active Then activeSubs.Add(sub1) Else runList.Add(sub1)
                Next
                ' Inactive subscriptions come first, so the device budget goes to objects still
                ' polled before renewals of live ones.
                runList.AddRange(activeSubs)
            End SyncLock
            ' Example: a lifetime of 300 s renews after 200 s. A lifetime of 0 or 1 still waits at
            ' least 1 s.
            renewAfter = Math.Max(1.0R, LifetimeSeconds * 2.0R / 3.0R) 'Renewed well before it lapses.
            started = 0
            For Each s1 As Subscription In runList
                If Not IsDue(s1, now, renewAfter) Then Continue For
                Dim deviceInstance As UInteger = s1.DeviceInstance
                Dim addressCandidate As BacnetAddress = Nothing
                ' An offline device is only tried again when the resolver allows a retry. An
                ' online device without an address gets a resolve request and waits for a later
                ' Tick.
                If m_Resolver.IsOffline(deviceInstance) Then
                    If Not m_Resolver.ShouldRetryOffline(deviceInstance) Then Continue For
                    If Not m_Resolver.TryGetAddress(deviceInstance, addressCandidate) Then Continue For
                ElseIf Not m_Resolver.TryGetAddress(deviceInstance, addressCandidate) Then
                    m_Resolver.RequestResolve(deviceInstance)
                    Continue For
                End If
                Dim announced As Boolean
                ' TryClaim repeats the checks under the lock. IsDue and the resolver calls ran
                ' without it, and SetTags or CancelAllNow may have changed the table in between.
                If TryClaim(s1, announced) Then
                    Start(s1, addressCandidate, now, announced)
                    started += 1
                End If
            Next
            RaiseInitialReads()
            Return started
        End Function

        'Raises the initial reads owed, outside the lock.
        Private Sub RaiseInitialReads()
            Dim due As BACnetTagAddress()
            SyncLock m_Lock
                If m_ReadsDue.Count = 0 Then Return
                due = m_ReadsDue.ToArray()
                m_ReadsDue.Clear()
                m_ReadsDueKeys.Clear()
            End SyncLock
            ' Reads taken off the queue after detaching are discarded.
            If IsDetached Then Return 'A detached instance raises nothing.
            Try
                RaiseEvent InitialReadNeeded(due)
            Catch ex As Exception
                ' A handler failure is logged so that it does not escape Tick.
                Log("the initial read of " & due.Length.ToString(CultureInfo.InvariantCulture) & " COV address(es) could not be requested: " & ex.Message)
            End Try
        End Sub

        'A subscription is due when it is not active, when its device announced itself
        'again, or when renewAfter seconds of its lifetime have gone by - never while it
        'is rejected, in flight, being cancelled or its device has no slot free.
        Private Function IsDue(ByVal s As Subscription, ByVal now As DateTime, ByVal renewAfter As Double) As Boolean
            SyncLock m_Lock
                ' A cancel is tracked by object key. An object added back while its cancel is
                ' outstanding is not subscribed again until that cancel completes.
                If s.Rejected OrElse s.InFlight OrElse m_Closed OrElse m_Cancelling.Contains(s.ObjectKey) Then Return False
                'At the device's budget, the renewal waits its turn.
                If Not HasSlot(s.DeviceInstance) Then Return False
                If Not s.Active OrElse s.ResubscribeDue Then Return True
                ' SubscribedAt of MinValue yields a very large age, so a reset subscription is
                ' always past renewAfter.
                Dim ageSeconds As Double = (now - s.SubscribedAt).TotalSeconds
                ' A negative age means the clock went back since SubscribedAt, so the subscription
                ' is renewed rather than left waiting.
                Return ageSeconds < 0R OrElse ageSeconds >= renewAfter
            End SyncLock
        End Function

        'Takes a slot of the device's request budget for the subscription, if one is free.
        Private Function TryClaim(ByVal s As Subscription, ByRef announced As Boolean) As Boolean
            announced = False
            SyncLock m_Lock
                If s.Rejected OrElse s.InFlight OrElse Not IsCurrent(s) OrElse Not HasSlot(s.DeviceInstance) Then Return False
                If m_Closed OrElse m_Cancelling.Contains(s.ObjectKey) Then Return False
                s.InFlight = True
                TakeSlot(s.DeviceInstance)
                ' The flag is cleared on claim. Complete sets it again if this renewal times out,
                ' so the next Tick retries it.
                announced = s.ResubscribeDue
                s.ResubscribeDue = False
                Return True
            End SyncLock
        End Function

        Private Sub Start(ByVal s As Subscription, ByVal addr As BacnetAddress, ByVal sentAt As DateTime, ByVal announced As Boolean)
            Dim done As Task
            Try
                done = m_Client.SubscribeCovAsync(addr, s.ObjectId, SubscriberProcessId, False, LifetimeSeconds, TimeoutMs, Retries)
                If done Is Nothing Then Throw New InvalidOperationException("the BACnet client returned no task")
            Catch ex As Exception
                ' A call that throws or returns no task still ends in Complete through a faulted
                ' task, so the slot taken in TryClaim is always released.
                done = Task.FromException(New TimeoutException("request not sent: " & ex.Message, ex))
            End Try
            ' The continuation may run before Start returns, when the task is already complete.
            ' Start is never called under m_Lock, so Complete can take the lock.
            done.ContinueWith(Sub(t As Task) Complete(s, sentAt, announced, t), CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)
        End Sub

        Private Sub Complete(ByVal s As Subscription, ByVal sentAt As DateTime, ByVal announced As Boolean, ByVal done As Task)
            Try
                ' Returning here still runs the Finally below, which clears InFlight and releases
                ' the slot. Only the follow-up cancel is skipped, through the IsDetached check
                ' there.
                If IsDetached Then Return 'The request of a detached instance is not accounted for.
                Dim deviceInstance As UInteger = s.DeviceInstance
                If done.IsFaulted OrElse done.IsCanceled Then
                    ' A cancelled task carries no exception, so it is treated as a timeout.
                    Dim e As Exception = If(done.Exception IsNot Nothing, done.Exception.GetBaseException(), New TimeoutException("cancelled"))
                    'A timeout is a request that got no answer: the device counts as failing
                    'and an announced renewal stays due.
                    If BACnetFailure.Classify(e) = BACnetFailureKind.Timeout Then
                        If announced Then
                            SyncLock m_Lock
                                ' Without this, the announced renewal would be lost after a
                                ' timeout, because TryClaim already cleared the flag.
                                s.ResubscribeDue = True
                            End SyncLock
                        End If
                        m_Status.ReportError(deviceInstance, e.Message)
                        m_Resolver.RecordFailure(deviceInstance)
                        If m_Resolver.IsOffline(deviceInstance) Then m_Status.ReportOffline(deviceInstance)
                        Log("device " & deviceInstance & " SubscribeCOV for " & s.ObjectKey & " failed (timeout): " & e.Message)
                        Return
                    End If
                    'Any other failure is an answer: the device is reachable but refused
                    'the subscription, so its tags fall back to polling.
                    m_Resolver.RecordSuccess(deviceInstance)
                    m_Status.ReportSuccess(deviceInstance)
                    Dim orphans As BACnetTagAddress() = Nothing
                    SyncLock m_Lock
                        ' Rejected keeps the object out of IsDue and TryClaim until its device
                        ' comes back online.
                        s.Rejected = True
                        s.Active = False
                        'Only a subscription still in the table hands its addresses back.
                        If IsCurrent(s) Then orphans = s.Addresses.ToArray()
                    End SyncLock
                    Log("device " & deviceInstance & " rejected COV for " & s.ObjectKey & ", falling back to polling: " & e.Message)
                    ' A rejected subscription that left the table has no tags to hand back.
                    If orphans Is Nothing Then Return
                    For Each orphan As BACnetTagAddress In orphans
                        Try
                            ' Each handler failure is logged and the remaining addresses are still
                            ' handed back.
                            RaiseEvent SubscriptionRejected(orphan)
                        Catch fallbackFailure As Exception
                            Log("device " & deviceInstance & " COV fallback to polling for " & orphan.Key & " failed: " & fallbackFailure.Message)
                        End Try
                    Next
                    Return
                End If
                'The subscription was accepted.
                m_Resolver.RecordSuccess(deviceInstance)
                m_Status.ReportSuccess(deviceInstance)
                SyncLock m_Lock
                    'A new or re-announced subscription owes its addresses a first reading.
                    If Not s.Active OrElse announced Then
                        If IsCurrent(s) Then QueueInitialRead(s)
                    End If
                    s.Active = True
                    ' The age counts from when the request was sent, not when it was answered. The
                    ' renewal therefore never comes later than renewAfter after the device's
                    ' lifetime began.
                    s.SubscribedAt = sentAt
                End SyncLock
            Catch ex As Exception
                Log("device " & s.DeviceInstance & " SubscribeCOV completion for " & s.ObjectKey & " failed: " & ex.Message)
            Finally
                SyncLock m_Lock
                    s.InFlight = False
                    ' In the next line, a subscription that is inactive or rejected is not
                    ' cancelled, because the device holds nothing for it.
                    ReleaseSlot(s.DeviceInstance)
                    'A subscription that left the table while its request was in flight
                    'is cancelled.
                    If s.Active AndAlso Not s.Rejected AndAlso Not IsCurrent(s) AndAlso Not m_Closed AndAlso Not IsDetached Then QueueCancel(s)
                End SyncLock
            End Try
        End Sub
#End Region

#Region "Stopping: the last word"

        ''' <summary>
        ''' Closes the manager and cancels every subscription that is active or in flight,
        ''' within each device's budget, waiting at most one request's timeout times its
        ''' attempts. A subscription that is not cancelled lapses at the device within its
        ''' lifetime. Returns the number of subscriptions cancelled.
        ''' </summary>
        Public Function CancelAllNow() As Integer
            Dim queued As Integer
            SyncLock m_Lock
                If m_Closed Then Return 0
                m_Closed = True
                For Each s As Subscription In m_Subs.Values
                    If s.Active OrElse s.InFlight Then
                        ' In-flight subscriptions are cancelled too, since their request may still
                        ' be accepted by the device.
                        If Not s.Rejected Then QueueCancel(s)
                    End If
                Next
                ' Counts every cancel queued at close, including those SetTags queued earlier that
                ' were not yet sent.
                queued = m_CancelQueue.Count
            End SyncLock
            If queued = 0 Then Return 0
            Dim sentOnStop As List(Of Task) = New List(Of Task)
            Dim abandoned As Integer = 0
            ' Example: TimeoutMs 1000 and Retries 3 give 1000 * 4 = 4000 ms for the whole stop.
            ' The Long operand keeps a large timeout times many attempts from overflowing Integer.
            Dim timeout As Long = Math.Max(TimeoutMs, 1) * (Math.Max(Retries, 0) + 1L)
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Do
                abandoned += SendQueuedCancels(sentOnStop)
                SyncLock m_Lock
                    If m_CancelQueue.Count = 0 AndAlso sentOnStop.TrueForAll(Function(t As Task) t.IsCompleted) Then Exit Do
                    Dim remaining As Long = timeout - clock.ElapsedMilliseconds
                    If remaining <= 0 Then Exit Do
                    ' With no queued cancel able to use a slot, the loop sleeps until ReleaseSlot
                    ' pulses. A finished cancel always releases a slot, so each completion wakes
                    ' the loop to send more or to see that all tasks are done.
                    If Not QueuedCancelHasSlot() Then Monitor.Wait(m_Lock, CInt(Math.Min(remaining, Integer.MaxValue)))
                End SyncLock
            Loop
            'The cancels still queued when the wait ends are not sent.
            SyncLock m_Lock
                For Each s As Subscription In m_CancelQueue
                    m_Cancelling.Remove(s.ObjectKey)
                Next
                m_CancelQueue.Clear()
            End SyncLock
            Dim finished As Integer = 0
            For Each t As Task In sentOnStop
                ' Only a cancel that ran to completion counts as cancelled.
                If t.Status = TaskStatus.RanToCompletion Then finished += 1
            Next
            Dim notCancelled As Integer = queued - finished
            Dim outcome As String = finished.ToString(CultureInfo.InvariantCulture) & " of " & queued.ToString(CultureInfo.InvariantCulture) & " COV subscription(s) cancelled on stop"
            If notCancelled > 0 Then
                Dim notAnswered As Integer = sentOnStop.Count - finished
                ' Covers both the cancels dropped in CancelCompleted after a device timed out and
                ' the cancels still queued when the wait ran out.
                Dim notSent As Integer = queued - abandoned - sentOnStop.Count
                outcome = outcome & "; " & notCancelled.ToString(CultureInfo.InvariantCulture) & " not cancelled (" & abandoned.ToString(CultureInfo.InvariantCulture) &
                " on a device offline or unresolved, " & notAnswered.ToString(CultureInfo.InvariantCulture) &
                " unanswered or refused, " & notSent.ToString(CultureInfo.InvariantCulture) &
                " not sent because their device did not answer a cancel or the wait ran out) lapse at the device within " &
                LifetimeSeconds.ToString(CultureInfo.InvariantCulture) & " s"
            End If
            Log(outcome)
            Return finished
        End Function

        'Queues a cancel once: while one is outstanding for a subscription, no other is added.
        Private Sub QueueCancel(ByVal s As Subscription)
            If m_Cancelling.Add(s.ObjectKey) Then m_CancelQueue.Add(s)
        End Sub

        'Whether the device of any queued cancel has a slot free; called under m_Lock.
        Private Function QueuedCancelHasSlot() As Boolean
            For Each s As Subscription In m_CancelQueue
                If HasSlot(s.DeviceInstance) Then Return True
            Next
            Return False
        End Function

        'Sends the queued cancels whose device has a slot free and drops those whose device
        'is offline or unresolved. The tasks sent are added to sentOnStop when it is given;
        'otherwise each outcome is logged. Returns the number of cancels dropped.
        Private Function SendQueuedCancels(ByVal sentOnStop As List(Of Task)) As Integer
            Dim devices As List(Of UInteger) = New List(Of UInteger)
            SyncLock m_Lock
                If m_CancelQueue.Count = 0 Then Return 0
                For Each s As Subscription In m_CancelQueue
                    If Not devices.Contains(s.DeviceInstance) Then devices.Add(s.DeviceInstance)
                Next
            End SyncLock
            Dim addresses As Dictionary(Of UInteger, BacnetAddress) = New Dictionary(Of UInteger, BacnetAddress)
            For Each deviceInstance As UInteger In devices
                Dim addressCandidate As BacnetAddress = Nothing
                Try
                    ' Resolver calls run outside m_Lock. A resolver that throws leaves the device
                    ' unresolved, and its cancels are dropped.
                    If m_Resolver.IsOffline(deviceInstance) OrElse Not m_Resolver.TryGetAddress(deviceInstance, addressCandidate) Then addressCandidate = Nothing
                Catch
                    addressCandidate = Nothing
                End Try
                addresses(deviceInstance) = addressCandidate
            Next
            Dim sent As List(Of Subscription) = New List(Of Subscription)
            Dim abandoned As List(Of Subscription) = New List(Of Subscription)
            SyncLock m_Lock
                Dim i As Integer = 0
                Do While i < m_CancelQueue.Count
                    Dim s As Subscription = m_CancelQueue(i)
                    Dim addressCandidate As BacnetAddress = Nothing
                    If Not addresses.TryGetValue(s.DeviceInstance, addressCandidate) Then
                        ' A device missing from the snapshot had its cancel queued after the
                        ' snapshot was taken.
                        i += 1 'Queued meanwhile - it waits for the next call.
                    ElseIf addressCandidate Is Nothing Then
                        m_CancelQueue.RemoveAt(i)
                        m_Cancelling.Remove(s.ObjectKey)
                        abandoned.Add(s)
                    ElseIf HasSlot(s.DeviceInstance) Then
                        m_CancelQueue.RemoveAt(i)
                        TakeSlot(s.DeviceInstance)
                        sent.Add(s)
                    Else
                        i += 1 'The device has no slot free - the cancel waits.
                    End If
                Loop
            End SyncLock
            If sentOnStop Is Nothing Then
                For Each s As Subscription In abandoned
                    Log("device " & s.DeviceInstance & " COV for " & s.ObjectKey & " not cancelled, the device is offline or unresolved: it lapses within " & LifetimeSeconds.ToString(CultureInfo.InvariantCulture) & " s")
                Next
            End If
            For Each s As Subscription In sent
                Dim done As Task = StartCancel(s, addresses(s.DeviceInstance), sentOnStop Is Nothing)
                If sentOnStop IsNot Nothing Then sentOnStop.Add(done)
            Next
            Return abandoned.Count
        End Function

        'Cancels a subscription by a SubscribeCOV request for the same object with a
        'lifetime of 0. Returns the request's task.
        Private Function StartCancel(ByVal s As Subscription, ByVal addr As BacnetAddress, ByVal logOutcome As Boolean) As Task
            Dim done As Task
            Try
                done = m_Client.SubscribeCovAsync(addr, s.ObjectId, SubscriberProcessId, True, 0UI, TimeoutMs, Retries)
                If done Is Nothing Then Throw New InvalidOperationException("the BACnet client returned no task")
            Catch ex As Exception
                done = Task.FromException(New TimeoutException("request not sent: " & ex.Message, ex))
            End Try
            done.ContinueWith(Sub(t As Task) CancelCompleted(s, t, logOutcome), CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)
            ' Returns the request task itself, not the continuation.
            Return done
        End Function

        Private Sub CancelCompleted(ByVal s As Subscription, ByVal done As Task, ByVal logOutcome As Boolean)
            Dim deviceInstance As UInteger = s.DeviceInstance
            Dim reason As String = Nothing
            Dim timedOut As Boolean = False
            Dim waiting As Integer = 0
            Dim stopping As Boolean = True
            Try
                If done.Status <> TaskStatus.RanToCompletion Then
                    Dim failure As Exception = If(done.Exception IsNot Nothing, done.Exception.GetBaseException(), New TimeoutException("cancelled"))
                    reason = failure.Message
                    timedOut = BACnetFailure.Classify(failure) = BACnetFailureKind.Timeout
                End If
            Finally
                'A device that did not answer has its other queued cancels dropped; those
                'subscriptions lapse at the device instead.
                SyncLock m_Lock
                    m_Cancelling.Remove(s.ObjectKey)
                    ' A timeout drops every other queued cancel of the same device. This keeps the
                    ' stop from spending its wait on a device that does not answer.
                    If timedOut Then
                        Dim idx As Integer = 0
                        Do While idx < m_CancelQueue.Count
                            If m_CancelQueue(idx).DeviceInstance = deviceInstance Then
                                m_Cancelling.Remove(m_CancelQueue(idx).ObjectKey)
                                m_CancelQueue.RemoveAt(idx)
                                waiting += 1
                            Else
                                idx += 1
                            End If
                        Loop
                    End If
                    ' Read under the lock. On stop, the dropped cancels are counted in
                    ' CancelAllNow's summary and not logged here.
                    stopping = m_Closed
                    ReleaseSlot(deviceInstance)
                End SyncLock
            End Try
            If logOutcome Then
                If reason Is Nothing Then
                    Log("device " & deviceInstance & " COV for " & s.ObjectKey & " cancelled: no tag uses it any more")
                Else
                    Log("device " & deviceInstance & " COV for " & s.ObjectKey & " could not be cancelled, it lapses within " & LifetimeSeconds.ToString(CultureInfo.InvariantCulture) & " s: " & reason)
                End If
            End If
            If waiting > 0 AndAlso Not stopping Then
                Log("device " & deviceInstance & " did not answer a COV cancel: " & waiting.ToString(CultureInfo.InvariantCulture) & " more cancel(s) not sent, they lapse within " & LifetimeSeconds.ToString(CultureInfo.InvariantCulture) & " s")
            End If
        End Sub

        'The tag key of a property in a notification; Nothing for an array index that
        'cannot be addressed.
        Private Shared Function KeyFor(ByVal deviceInstance As UInteger,
                                       ByVal objectTypeNumber As Integer,
                                       ByVal objectInstance As UInteger,
                                       ByVal pr As BacnetPropertyReference) As String
            Dim arrayIndex As Integer
            ' UInteger.MaxValue means the whole property, stored as -1 to match
            ' BACnetTagAddress.ArrayIndex.
            If pr.propertyArrayIndex = UInteger.MaxValue Then
                arrayIndex = -1
            ElseIf pr.propertyArrayIndex > Integer.MaxValue Then
                Return Nothing
            Else
                arrayIndex = CInt(pr.propertyArrayIndex)
            End If
            Return BACnetTagAddress.MakeKey(deviceInstance, objectTypeNumber, objectInstance, pr.propertyIdentifier, arrayIndex)
        End Function
#End Region

        ''' <summary>
        ''' Distributes the property values of a COV notification for a subscribed object to
        ''' the tags that watch them, the status properties before the other values.
        ''' </summary>
        Private Sub OnCov(ByVal n As BACnetCovNotification)
            If IsDetached Then Return
            Try
                'A notification for another subscriber process is not ours.
                If n Is Nothing OrElse n.SubscriberProcessId <> SubscriberProcessId Then Return
                Dim deviceInstance As UInteger = n.DeviceInstance
                Dim objectTypeNumber As Integer = CInt(BACnetObjectIds.ObjectType(n.ObjectId))
                Dim objectInstance As UInteger = BACnetObjectIds.Instance(n.ObjectId)
                SyncLock m_Lock
                    ' Any object in the table is accepted, active or not. Notifications for other
                    ' objects are dropped before the device is counted as reachable.
                    If Not m_Subs.ContainsKey(ObjectKeyOf(deviceInstance, objectTypeNumber, objectInstance)) Then Return
                End SyncLock
                Dim receivedAt As DateTime = m_Clock()
                m_Resolver.RecordSuccess(deviceInstance)
                m_Status.ReportSuccess(deviceInstance)
                If n.Values Is Nothing Then Return
                'Status properties on the first pass, the other values on the second.
                For pass As Integer = 0 To 1
                    For Each pv As BacnetPropertyValue In n.Values
                        ' Status values are enqueued first, so they are stored before the values
                        ' they qualify.
                        If BACnetValueDispatcher.IsStatusProperty(pv.property.propertyIdentifier) = (pass = 0) Then
                            Dim key As String = KeyFor(deviceInstance, objectTypeNumber, objectInstance, pv.property)
                            If key IsNot Nothing Then m_Dispatcher.Enqueue(key, pv.value, receivedAt)
                        End If
                    Next
                Next
            Catch ex As Exception
                Log("COV notification could not be handled: " & ex.Message)
            End Try
        End Sub

        'A device that went offline or came back has its subscriptions made due again;
        'coming back also lifts a rejection.
        Private Sub OnDeviceOnlineChanged(ByVal deviceInstance As UInteger, ByVal online As Boolean)
            If IsDetached Then Return
            SyncLock m_Lock
                For Each s As Subscription In m_Subs.Values
                    If s.DeviceInstance <> deviceInstance Then Continue For
                    ' Going offline or coming back makes IsSubscribed false, which returns the
                    ' tags to polling until a new subscription is accepted.
                    s.Active = False
                    s.SubscribedAt = DateTime.MinValue
                    If online Then s.Rejected = False
                Next
            End SyncLock
        End Sub

        'A device that announces itself has its subscriptions renewed, unless it rejected COV.
        Private Sub OnDeviceAnnounced(ByVal deviceInstance As UInteger)
            If IsDetached Then Return
            SyncLock m_Lock
                For Each s As Subscription In m_Subs.Values
                    ' Rejected objects stay rejected. Only a device coming back online lifts a
                    ' rejection.
                    If s.DeviceInstance = deviceInstance AndAlso Not s.Rejected Then s.ResubscribeDue = True
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' A failing log sink is ignored, so logging never breaks a completion or a notification.
        ''' </summary>
        Private Sub Log(ByVal message As String)
            Try
                m_Log(message)
            Catch
            End Try
        End Sub

    End Class

End Namespace
