Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.IO.BACnet
Imports System.Threading

Namespace BACnetDriver

   ''' <summary>
   ''' The BACnet polling engine of one interface. The points are grouped by device and polling repeat, and every group
   ''' is read with ReadPropertyMultiple requests.
   '''
   ''' Every device has its own request queue, and no more than MaxInFlightPerDevice requests of the same device are in
   ''' flight, so a slow device does not hold back the poll of another device. Every answer is reported to its own
   ''' device, so one device goes offline and comes back on its own.
   '''
   ''' A device that lacks ReadPropertyMultiple is read one property at a time, a request the device refuses as too big
   ''' is split, and an array too big for the device is read as its length and then its entries.
   ''' </summary>
   Public NotInheritable Class BACnetPollScheduler

      ''' <summary>
      ''' The ReadPropertyMultiple requests that may be in flight to one device at the same time. More than one, so a
      ''' device gets its next request while the first is still on its way back. Fewer than three, so a slow device is
      ''' not flooded with requests.
      ''' </summary>
      Public Const MaxInFlightPerDevice As Integer = 2

      ''' <summary>
      ''' The biggest array length the engine accepts. A length above this comes from a device that answers a wrong
      ''' property, and is not believed.
      ''' </summary>
      Public Const MaxArrayLength As UInteger = 65535

      Private ReadOnly m_Client As IBACnetClient
      Private ReadOnly m_Resolver As BACnetAddressResolver
      Private ReadOnly m_Dispatcher As BACnetValueDispatcher
      Private ReadOnly m_Status As BACnetStatus
      Private ReadOnly m_Clock As Func(Of DateTime)
      Private ReadOnly m_Log As Action(Of String)
      Private ReadOnly m_Lock As New Object
      Private m_Groups As New List(Of Group)
      Private ReadOnly m_Queues As New Dictionary(Of UInteger, DeviceQueue)
      Private m_InFlight As Integer

      Public Property MaxObjectsPerRead As Integer = 20
      Public Property TimeoutMs As Integer = 1000
      Public Property Retries As Integer = 3

      Public Sub New(client As IBACnetClient, resolver As BACnetAddressResolver, dispatcher As BACnetValueDispatcher, status As BACnetStatus, clock As Func(Of DateTime), log As Action(Of String))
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
         ' Without a clock the time is UTC, and without a log the messages are dropped.
         m_Clock = If(clock, Function() System.DateTime.UtcNow)
         m_Log = If(log, New Action(Of String)(AddressOf Ignore))
         ' A device that goes offline marks its tags bad.
         AddHandler m_Resolver.DeviceOnlineChanged, AddressOf OnDeviceOnlineChanged
      End Sub

      Private Shared Sub Ignore(message As String)
      End Sub

      ''' <summary>
      ''' The number of the requests this engine sent, that are not completed yet.
      ''' </summary>
      Public ReadOnly Property InFlight As Integer
         Get
            ' The count is changed with Interlocked from the completion threads. It counts each
            ' request from Start until its Complete has run.
            Return Volatile.Read(m_InFlight)
         End Get
      End Property

      ''' <summary>
      ''' Replaces the poll definition of all points of this interface. The points of one device and polling repeat are
      ''' combined into one group. A group that already existed keeps its state.
      ''' </summary>
      Public Sub SetTags(tags As IEnumerable(Of BACnetPolledTag))
         Dim groupByKey As New Dictionary(Of String, Group)(StringComparer.Ordinal)
         Dim groups As New List(Of Group)
         If tags IsNot Nothing Then
            For Each entry In tags
               If entry Is Nothing OrElse entry.Address Is Nothing Then
                  Continue For
               End If
               ' A rate that is zero, negative, NaN or infinite becomes one second.
               Dim rate As Double = If(entry.PollingRateSeconds > 0 AndAlso Double.IsFinite(entry.PollingRateSeconds), entry.PollingRateSeconds, 1)
               Dim key As String = entry.Address.DeviceInstance.ToString(CultureInfo.InvariantCulture) & "@" & rate.ToString("R", CultureInfo.InvariantCulture)
               Dim group As Group = Nothing
               If Not groupByKey.TryGetValue(key, group) Then
                  group = New Group() With {.Key = key, .DeviceInstance = entry.Address.DeviceInstance, .RateSeconds = rate}
                  groupByKey(key) = group
                  groups.Add(group)
               End If
               ' A point listed twice is read and dispatched once.
               If group.Keys.Add(entry.Address.Key) Then
                  group.Addresses.Add(entry.Address)
               End If
            Next
         End If
         SyncLock m_Lock
            Dim previous As New Dictionary(Of String, Group)(StringComparer.Ordinal)
            For Each existing In m_Groups
               previous(existing.Key) = existing
            Next
            Dim merged As New List(Of Group)(groups.Count)
            Dim used As New HashSet(Of Group)
            For Each incoming In groups
               Dim group As Group = Nothing
               If previous.TryGetValue(incoming.Key, group) Then
                  ' The comparison goes by order as well as by key, so the same points in another
                  ' order rebuild the batches. A rebuild drops the splits that Complete learned
                  ' for the group, while an unchanged group keeps them. A new MaxObjectsPerRead
                  ' takes effect only for groups that are new or rebuilt.
                  If Not SameAddresses(group.Addresses, incoming.Addresses) Then
                     group.Addresses = incoming.Addresses
                     group.Keys = incoming.Keys
                     group.Batches = BuildBatches(incoming.Addresses, MaxObjectsPerRead)
                  End If
                  ' A device that is still unresolved reports its points bad once more under the
                  ' new definition.
                  group.BadSentForUnresolved = False
               Else
                  group = incoming
                  group.Batches = BuildBatches(group.Addresses, MaxObjectsPerRead)
               End If
               merged.Add(group)
               used.Add(group)
            Next
            ' A waiting request of the old poll definition must not become in flight after the reconfiguration.
            For Each queue In m_Queues.Values
               Dim request = queue.Waiting.First
               While request IsNot Nothing
                  ' Next is taken before Remove, because a removed LinkedListNode no longer points
                  ' to the rest of the list.
                  Dim nextRequest = request.Next
                  ' The waiting requests of a kept group stay queued, and so do those of ReadNow.
                  ' Pending is lowered with each removal, so it still matches the requests queued
                  ' or in flight. Requests already in flight are not stopped and still report
                  ' their values.
                  If Not request.Value.Group.Transient AndAlso Not used.Contains(request.Value.Group) Then
                     request.Value.Group.Pending -= 1
                     queue.Waiting.Remove(request)
                  End If
                  request = nextRequest
               End While
            Next
            ' m_Groups is replaced, never changed in place, so Tick can walk the list it copied
            ' under the lock without holding the lock.
            m_Groups = merged
         End SyncLock
      End Sub

      Private Shared Function SameAddresses(a As List(Of BACnetTagAddress), b As List(Of BACnetTagAddress)) As Boolean
         If a.Count <> b.Count Then
            Return False
         End If
         For i = 0 To a.Count - 1
            If Not String.Equals(a(i).Key, b(i).Key, StringComparison.Ordinal) Then
               Return False
            End If
         Next
         Return True
      End Function

      Private Shared Sub AddIfMissing(refs As IList(Of BacnetPropertyReference), propertyId As UInteger)
         For Each pr In refs
            ' UInteger.MaxValue as the array index stands for the whole property, as it does in
            ' KeyFor.
            If pr.propertyIdentifier = propertyId AndAlso pr.propertyArrayIndex = UInteger.MaxValue Then
               Return
            End If
         Next
         refs.Add(New BacnetPropertyReference(propertyId, UInteger.MaxValue))
      End Sub

      Public Shared Function HasRequiredStatusFlags(objectType As BacnetObjectTypes) As Boolean
         Select Case objectType
            ' The ranges follow the numeric order of BacnetObjectTypes: every type whose value
            ' lies between the two ends of a range counts.
            Case BacnetObjectTypes.OBJECT_ANALOG_INPUT To BacnetObjectTypes.OBJECT_BINARY_VALUE,
                 BacnetObjectTypes.OBJECT_LOOP To BacnetObjectTypes.OBJECT_MULTI_STATE_OUTPUT,
                 BacnetObjectTypes.OBJECT_MULTI_STATE_VALUE,
                 BacnetObjectTypes.OBJECT_ACCUMULATOR To BacnetObjectTypes.OBJECT_PULSE_CONVERTER,
                 BacnetObjectTypes.OBJECT_BITSTRING_VALUE To BacnetObjectTypes.OBJECT_TIME_VALUE
               Return True
            Case Else
               Return False
         End Select
      End Function

      Public Shared Function BuildBatches(addresses As IEnumerable(Of BACnetTagAddress), maxObjectsPerRead As Integer) As List(Of List(Of BacnetReadAccessSpecification))
         Dim byObject As New Dictionary(Of String, BacnetReadAccessSpecification)(StringComparer.Ordinal)
         ' The objects keep the order in which they were first seen, so the same points always
         ' give the same batches in the same order.
         Dim order As New List(Of String)
         If addresses IsNot Nothing Then
            For Each address In addresses
               If address Is Nothing Then
                  Continue For
               End If
               Dim objectKey As String = CInt(address.ObjectType).ToString(CultureInfo.InvariantCulture) & ":" & address.ObjectInstance.ToString(CultureInfo.InvariantCulture)
               Dim spec As BacnetReadAccessSpecification = Nothing
               If Not byObject.TryGetValue(objectKey, spec) Then
                  spec = New BacnetReadAccessSpecification(address.ObjectId, New List(Of BacnetPropertyReference))
                  byObject(objectKey) = spec
                  order.Add(objectKey)
               End If
               Dim pr As BacnetPropertyReference = address.PropertyReference
               Dim alreadyThere As Boolean = False
               For Each item In spec.propertyReferences
                  ' The same property and index asked twice for one object is sent once.
                  If item.propertyIdentifier = pr.propertyIdentifier AndAlso item.propertyArrayIndex = pr.propertyArrayIndex Then
                     alreadyThere = True
                     Exit For
                  End If
               Next
               If Not alreadyThere Then
                  spec.propertyReferences.Add(pr)
               End If
               ' The status flags and the reliability are read with the present value, so the state of the point is
               ' known. Only the objects that must have both are asked for them.
               If address.PropertyId = BacnetPropertyIds.PROP_PRESENT_VALUE AndAlso HasRequiredStatusFlags(address.ObjectType) Then
                  AddIfMissing(spec.propertyReferences, CUInt(BacnetPropertyIds.PROP_STATUS_FLAGS))
                  AddIfMissing(spec.propertyReferences, CUInt(BacnetPropertyIds.PROP_RELIABILITY))
               End If
            Next
         End If
         Dim batches As New List(Of List(Of BacnetReadAccessSpecification))
         ' The limit counts objects, not properties, and a value below one is taken as one. With
         ' 45 objects and a limit of 20, the batches hold 20, 20 and 5 objects.
         Dim limit As Integer = Math.Max(1, maxObjectsPerRead)
         Dim current As New List(Of BacnetReadAccessSpecification)
         For Each objectKey In order
            If current.Count >= limit Then
               batches.Add(current)
               current = New List(Of BacnetReadAccessSpecification)
            End If
            current.Add(byObject(objectKey))
         Next
         If current.Count > 0 Then
            batches.Add(current)
         End If
         Return batches
      End Function

      Public Shared Function KeyOf(deviceInstance As UInteger, result As BacnetReadAccessResult, pv As BacnetPropertyValue) As String
         Return KeyFor(deviceInstance, result.objectIdentifier, pv.[property])
      End Function

      Private Shared Function KeyFor(deviceInstance As UInteger, objectId As BacnetObjectId, pr As BacnetPropertyReference) As String
         Dim index As Integer
         If pr.propertyArrayIndex = UInteger.MaxValue Then
            index = -1
         ElseIf pr.propertyArrayIndex > Integer.MaxValue Then
            Return Nothing
         Else
            index = CInt(pr.propertyArrayIndex)
         End If
         Return BACnetTagAddress.MakeKey(deviceInstance, CInt(BACnetObjectIds.ObjectType(objectId)), BACnetObjectIds.Instance(objectId), pr.propertyIdentifier, index)
      End Function

      ''' <summary>
      ''' Queues the requests of every group that is over its polling repeat, and starts every waiting request that may
      ''' be started now. Returns the number of requests that were started.
      ''' </summary>
      Public Function Tick(now As DateTime) As Integer
         Dim groups As List(Of Group)
         SyncLock m_Lock
            groups = m_Groups
         End SyncLock
         For Each group In groups
            SyncLock m_Lock
               ' A group with requests waiting or in flight, follow ups included, is not polled
               ' again, so a group never has two polls of itself queued. Pending is changed only
               ' under m_Lock.
               If group.Pending > 0 Then
                  Continue For
               End If
            End SyncLock
            Dim elapsed As Double = (now - group.LastRun).TotalSeconds
            ' A negative elapsed time means the clock went back, and the group is polled at once
            ' rather than waiting for the clock to catch up. LastRun starts at DateTime.MinValue,
            ' so a new group is polled on its first tick.
            If elapsed < 0 OrElse elapsed >= group.RateSeconds Then
               If m_Resolver.IsOffline(group.DeviceInstance) Then
                  ' An offline device is re-checked slowly, not every polling repeat.
                  If m_Resolver.ShouldRetryOffline(group.DeviceInstance) Then
                     Dim probeAddress As System.IO.BACnet.BacnetAddress = Nothing
                     If m_Resolver.TryGetAddress(group.DeviceInstance, probeAddress) Then
                        ' LastRun is set before the probe, so a probe goes out at most once per
                        ' polling repeat, and only when ShouldRetryOffline allows it.
                        group.LastRun = now
                        Enqueue(group, probeAddress, True)
                     End If
                  End If
                  Continue For
               End If
               Dim address As System.IO.BACnet.BacnetAddress = Nothing
               If Not m_Resolver.TryGetAddress(group.DeviceInstance, address) Then
                  ' A device that has not answered the WhoIs yet is resolved again. Meanwhile its points read bad,
                  ' reported once.
                  m_Resolver.RequestResolve(group.DeviceInstance)
                  If Not group.BadSentForUnresolved Then
                     group.BadSentForUnresolved = True
                     For Each entry In group.Addresses
                        m_Dispatcher.EnqueueBad(entry.Key, now, "device " & group.DeviceInstance & " has not answered WhoIs")
                     Next
                  End If
                  ' LastRun is set so that the resolve is asked again only once per polling
                  ' repeat.
                  group.LastRun = now
                  Continue For
               End If
               ' A device that resolves resets the flag, so a later unresolved spell reports its
               ' points bad again.
               group.BadSentForUnresolved = False
               group.LastRun = now
               Enqueue(group, address, False)
            End If
         Next
         Return StartWaiting()
      End Function

      Private Sub Enqueue(g As Group, addr As System.IO.BACnet.BacnetAddress, probe As Boolean)
         SyncLock m_Lock
            Dim queue = QueueOf(g.DeviceInstance)
            For Each batch In g.Batches
               queue.Waiting.AddLast(New Request() With {.Group = g, .Address = addr, .Batch = batch, .Probe = probe})
               g.Pending += 1
               If probe Then
                  ' A probe sends only the first batch of the group.
                  Exit For
               End If
            Next
         End SyncLock
      End Sub

      Private Function QueueOf(deviceInstance As UInteger) As DeviceQueue
         Dim queue As DeviceQueue = Nothing
         If Not m_Queues.TryGetValue(deviceInstance, queue) Then
            queue = New DeviceQueue
            m_Queues(deviceInstance) = queue
         End If
         Return queue
      End Function

      Private Function StartWaiting() As Integer
         Dim started As Integer
         While True
            Dim request As Request = Nothing
            SyncLock m_Lock
               For Each queue In m_Queues.Values
                  ' Each pass under the lock takes one request from the first device that has a
                  ' free slot and a waiting request. The loop runs until no device can start one,
                  ' and no device ever has more than MaxInFlightPerDevice requests in flight.
                  If queue.InFlight < MaxInFlightPerDevice AndAlso queue.Waiting.Count > 0 Then
                     request = queue.Waiting.First.Value
                     queue.Waiting.RemoveFirst()
                     queue.InFlight += 1
                     ' A device that lacks the ReadPropertyMultiple service is read one property at a time, until its
                     ' address changes.
                     If queue.LacksReadPropertyMultipleAt IsNot Nothing AndAlso Not BACnetAddressMatch.SameDevice(queue.LacksReadPropertyMultipleAt, request.Address) Then
                        queue.LacksReadPropertyMultipleAt = Nothing
                     End If
                     request.UseReadProperty = queue.LacksReadPropertyMultipleAt IsNot Nothing
                     ' A complete array the device refused as too big is read as its length and then its entries.
                     Dim wholeKey As String = WholeArrayKey(request.Group.DeviceInstance, request.Batch)
                     ' Only a request of one object with one whole property, whose key the device
                     ' once refused as too big, is read by entries. A ReadProperty request handles
                     ' such arrays itself in ReadEachPropertyAsync.
                     request.ReadArrayEntries = Not request.UseReadProperty AndAlso wholeKey IsNot Nothing AndAlso queue.EntriesPerRead.ContainsKey(wholeKey)
                     Exit For
                  End If
               Next
            End SyncLock
            If request Is Nothing Then
               Return started
            End If
            ' The offline state is asked at the time of the send, not at the enqueue, so a request of a device that
            ' went offline while it was waiting in the queue is not sent.
            Dim offline As Boolean = False
            ' A probe is meant for an offline device, so it skips this check; otherwise it would
            ' never reach the device.
            If Not request.Probe Then
               Try
                  offline = m_Resolver.IsOffline(request.Group.DeviceInstance)
               Catch ex As Exception
                  Log("device " & request.Group.DeviceInstance & ": " & ex.Message)
               End Try
            End If
            If offline Then
               ' A request dropped as offline is finished without Start, so InFlight is not
               ' touched. Its points are not set bad here.
               Finish(request)
            Else
               Start(request)
               started += 1
            End If
         End While
      End Function

      Private Sub Finish(req As Request)
         SyncLock m_Lock
            QueueOf(req.Group.DeviceInstance).InFlight -= 1
            req.Group.Pending -= 1
         End SyncLock
      End Sub

      ''' <summary>
      ''' Reads the given points once, and now. The points may be on any number of devices. The points of a device that
      ''' is offline or not resolved are set bad. Returns the number of requests that were started.
      ''' </summary>
      Public Function ReadNow(addresses As IEnumerable(Of BACnetTagAddress)) As Integer
         Try
            If addresses Is Nothing Then
               Return 0
            End If
            Dim groups As New Dictionary(Of UInteger, Group)
            Dim order As New List(Of Group)
            For Each entry In addresses
               If entry Is Nothing Then
                  Continue For
               End If
               Dim group As Group = Nothing
               If Not groups.TryGetValue(entry.DeviceInstance, group) Then
                  ' A ReadNow group has no key or polling repeat and is not in m_Groups. Tick
                  ' never polls it, and SetTags never drops its waiting requests.
                  group = New Group() With {.DeviceInstance = entry.DeviceInstance, .Transient = True}
                  groups(entry.DeviceInstance) = group
                  order.Add(group)
               End If
               If group.Keys.Add(entry.Key) Then
                  group.Addresses.Add(entry)
               End If
            Next
            If order.Count = 0 Then
               Return 0
            End If
            Dim now As DateTime = m_Clock()
            For Each group In order
               QueueGroupNow(group, now)
            Next
            Return StartWaiting()
         Catch ex As Exception
            Log("device read failed: " & ex.Message)
            ' Any failure while queuing is logged and counted as no requests started.
            Return 0
         End Try
      End Function

      Private Sub QueueGroupNow(g As Group, now As DateTime)
         Dim device As UInteger = g.DeviceInstance
         Dim address As System.IO.BACnet.BacnetAddress = Nothing
         Dim reason As String = Nothing
         Try
            If m_Resolver.IsOffline(device) Then
               reason = "device " & device & " is offline"
            ElseIf Not m_Resolver.TryGetAddress(device, address) Then
               reason = "device " & device & " has not answered WhoIs"
               m_Resolver.RequestResolve(device)
            End If
         Catch ex As Exception
            reason = "device " & device & " could not be resolved: " & ex.Message
            Log(reason)
         End Try
         ' An offline or unresolved device gets its points set bad at once, and nothing is queued
         ' for it.
         If reason IsNot Nothing Then
            For Each entry In g.Addresses
               m_Dispatcher.EnqueueBad(entry.Key, now, reason)
            Next
         Else
            ' The batches of a ReadNow group are built each time from its points, and its splits
            ' last only until the read ends.
            g.Batches = BuildBatches(g.Addresses, MaxObjectsPerRead)
            Enqueue(g, address, False)
         End If
      End Sub

      Private Sub Start(req As Request)
         Interlocked.Increment(m_InFlight)
         Dim done As Task(Of IList(Of BacnetReadAccessResult))
         Try
            If req.UseReadProperty Then
               done = ReadEachPropertyAsync(req)
            ElseIf req.ReadArrayEntries Then
               done = ReadWholeArrayAsync(req)
            Else
               done = m_Client.ReadPropertyMultipleAsync(req.Address, req.Batch, TimeoutMs, Retries)
            End If
            If done Is Nothing Then
               Throw New InvalidOperationException("the BACnet client returned no task")
            End If
         Catch ex As Exception
            ' A send that throws or returns no task becomes a failed task with a TimeoutException.
            ' It then takes the same path through Complete as a request that got no answer.
            done = Task.FromException(Of IList(Of BacnetReadAccessResult))(New TimeoutException("request not sent: " & ex.Message, ex))
         End Try
         ' Complete runs for every request that was started, even when the send threw, because a
         ' failed task takes its place. The Finally of Complete gives back the device slot, the
         ' group pending count and InFlight.
         done.ContinueWith(Sub(t) Complete(req, t), CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)
      End Sub

      Private Shared Function Refuse(req As Request, key As String, failure As Exception, prefix As String) As IList(Of BacnetValue)
         ' A timeout is thrown on, so the whole request fails as a timeout and counts against the
         ' device. Any other refusal sets only this point bad.
         If BACnetFailure.Classify(failure) = BACnetFailureKind.Timeout Then
            Throw failure
         End If
         Return Refuse(req, key, prefix & failure.Message)
      End Function

      Private Shared Function Refuse(req As Request, key As String, reason As String) As IList(Of BacnetValue)
         If key IsNot Nothing Then
            req.Refused.Add(New KeyValuePair(Of String, String)(key, reason))
         End If
         Return Nothing
      End Function

      Private Shared Function TryGetLength(values As IList(Of BacnetValue), ByRef length As ULong) As Boolean
         length = 0
         ' Index 0 of an array holds its length. An empty answer, an error value, or a value that
         ' is not a whole number from 0 up gives no length.
         If values Is Nothing OrElse values.Count = 0 OrElse values(0).Value Is Nothing Then
            Return False
         End If
         Dim errorName As String = Nothing
         If BACnetValueConverter.IsErrorValue(values(0), errorName) Then
            Return False
         End If
         Try
            length = Convert.ToUInt64(values(0).Value, CultureInfo.InvariantCulture)
            Return True
         Catch
            Return False
         End Try
      End Function

      Private Function SendReadProperty(address As System.IO.BACnet.BacnetAddress, objectId As BacnetObjectId, propertyId As UInteger, arrayIndex As UInteger) As Task(Of IList(Of BacnetValue))
         Dim sent As Task(Of IList(Of BacnetValue))
         Try
            sent = m_Client.ReadPropertyAsync(address, objectId, propertyId, arrayIndex, TimeoutMs, Retries)
         Catch ex As Exception
            Return Task.FromException(Of IList(Of BacnetValue))(New TimeoutException("request not sent: " & ex.Message, ex))
         End Try
         If sent Is Nothing Then
            Return Task.FromException(Of IList(Of BacnetValue))(New TimeoutException("request not sent: the BACnet client returned no task"))
         End If
         Return sent
      End Function

      Private Function SendReadPropertyMultiple(address As System.IO.BACnet.BacnetAddress, specs As IList(Of BacnetReadAccessSpecification)) As Task(Of IList(Of BacnetReadAccessResult))
         Dim sent As Task(Of IList(Of BacnetReadAccessResult))
         Try
            sent = m_Client.ReadPropertyMultipleAsync(address, specs, TimeoutMs, Retries)
         Catch ex As Exception
            Return Task.FromException(Of IList(Of BacnetReadAccessResult))(New TimeoutException("request not sent: " & ex.Message, ex))
         End Try
         If sent Is Nothing Then
            Return Task.FromException(Of IList(Of BacnetReadAccessResult))(New TimeoutException("request not sent: the BACnet client returned no task"))
         End If
         Return sent
      End Function

      Private Shared Function WholeArrayKey(deviceInstance As UInteger, batch As List(Of BacnetReadAccessSpecification)) As String
         If batch Is Nothing OrElse batch.Count <> 1 Then
            Return Nothing
         End If
         Dim properties As IList(Of BacnetPropertyReference) = batch(0).propertyReferences
         If properties Is Nothing OrElse properties.Count <> 1 OrElse properties(0).propertyArrayIndex <> UInteger.MaxValue Then
            Return Nothing
         End If
         Return KeyFor(deviceInstance, batch(0).objectIdentifier, properties(0))
      End Function

      Private Function RemembersArray(deviceInstance As UInteger, key As String) As Boolean
         SyncLock m_Lock
            Return QueueOf(deviceInstance).EntriesPerRead.ContainsKey(key)
         End SyncLock
      End Function

      Private Sub RememberArray(deviceInstance As UInteger, key As String, reason As String)
         Dim remembered As Boolean
         SyncLock m_Lock
            Dim perRead = QueueOf(deviceInstance).EntriesPerRead
            remembered = Not perRead.ContainsKey(key)
            If remembered Then
               ' Integer.MaxValue means no entry count has been learned yet, so the first read
               ' tries all entries in one request. The log line is written once per array.
               perRead(key) = Integer.MaxValue
            End If
         End SyncLock
         If remembered Then
            Log("device " & deviceInstance & " refused (" & key & ") as too big (" & reason & "); it is read as its length and then its entries")
         End If
      End Sub

      Private Function EntriesPerReadOf(deviceInstance As UInteger, key As String) As Integer
         SyncLock m_Lock
            Dim entries As Integer
            If QueueOf(deviceInstance).EntriesPerRead.TryGetValue(key, entries) Then
               Return entries
            End If
         End SyncLock
         Return Integer.MaxValue
      End Function

      Private Sub KeepEntriesPerRead(deviceInstance As UInteger, key As String, size As Integer, count As Integer)
         Dim previous As Integer
         SyncLock m_Lock
            Dim perRead = QueueOf(deviceInstance).EntriesPerRead
            If Not perRead.TryGetValue(key, previous) Then
               previous = Integer.MaxValue
            End If
            ' Only a read that had to be split keeps its size, and the kept size only ever
            ' shrinks. A read of 100 entries that was refused at 100 and 50 and fit at 25 keeps
            ' 25.
            If size < count Then
               perRead(key) = Math.Min(previous, size)
            End If
         End SyncLock
         If size < count AndAlso size < previous Then
            Log("device " & deviceInstance & " reads the " & count & " entries of (" & key & ") " & size & " per request")
         End If
      End Sub

      Private Shared Function SplitByProperty(spec As BacnetReadAccessSpecification) As List(Of List(Of BacnetReadAccessSpecification))
         Dim properties As IList(Of BacnetPropertyReference) = spec.propertyReferences
         Dim hasPresentValue As Boolean = False
         For Each pr In properties
            If IsWholePresentValue(pr) Then
               hasPresentValue = True
            End If
         Next
         ' Every property is read in a request of its own, but the status properties that go with the present value
         ' share the request of the present value.
         Dim groups As New List(Of List(Of BacnetPropertyReference))
         Dim statusFlags As New List(Of BacnetPropertyReference)
         Dim presentValueGroup As List(Of BacnetPropertyReference) = Nothing
         For Each pr In properties
            ' The status properties join the present value only when the same object has an
            ' unindexed present value; otherwise each is read alone. Present value, status flags,
            ' reliability and units give two requests: present value with status flags and
            ' reliability, and units alone.
            If hasPresentValue AndAlso pr.propertyArrayIndex = UInteger.MaxValue AndAlso BACnetValueDispatcher.IsStatusProperty(pr.propertyIdentifier) Then
               statusFlags.Add(pr)
            Else
               Dim newGroup As New List(Of BacnetPropertyReference) From {pr}
               If presentValueGroup Is Nothing AndAlso IsWholePresentValue(pr) Then
                  presentValueGroup = newGroup
               End If
               groups.Add(newGroup)
            End If
         Next
         If presentValueGroup IsNot Nothing Then
            presentValueGroup.AddRange(statusFlags)
         End If
         Dim batches As New List(Of List(Of BacnetReadAccessSpecification))(groups.Count)
         For Each g In groups
            batches.Add(New List(Of BacnetReadAccessSpecification) From {New BacnetReadAccessSpecification(spec.objectIdentifier, g)})
         Next
         Return batches
      End Function

      Private Shared Function IsWholePresentValue(pr As BacnetPropertyReference) As Boolean
         Return pr.propertyIdentifier = BacnetPropertyIds.PROP_PRESENT_VALUE AndAlso pr.propertyArrayIndex = UInteger.MaxValue
      End Function

      Private Shared Function IsUnrecognizedService(ex As Exception) As Boolean
         ' These tests look for the reason name in the exception message of the client.
         Return ex IsNot Nothing AndAlso ex.Message IsNot Nothing AndAlso ex.Message.IndexOf("UNRECOGNIZED_SERVICE", StringComparison.OrdinalIgnoreCase) >= 0
      End Function

      Public Shared Function IsTooBig(ex As Exception) As Boolean
         If ex Is Nothing OrElse ex.Message Is Nothing Then
            Return False
         End If
         Dim message As String = ex.Message
         Return message.IndexOf("SEGMENTATION_NOT_SUPPORTED", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                message.IndexOf("BUFFER_OVERFLOW", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                message.IndexOf("APDU_TOO_LONG", StringComparison.OrdinalIgnoreCase) >= 0
      End Function

      Private Sub Complete(req As Request, done As Task(Of IList(Of BacnetReadAccessResult)))
         Dim batch As List(Of BacnetReadAccessSpecification) = req.Batch
         Dim followUps As List(Of Request) = Nothing
         Dim removeAddress As Boolean = False
         Try
            Dim now As DateTime = m_Clock()
            Dim device As UInteger = req.Group.DeviceInstance
            If done.IsFaulted OrElse done.IsCanceled Then
               ' A cancelled task has no exception, so it is given a TimeoutException.
               Dim failure As Exception = If(done.Exception IsNot Nothing, done.Exception.GetBaseException(), New TimeoutException("cancelled"))
               Dim kind As BACnetFailureKind = BACnetFailure.Classify(failure)
               If kind = BACnetFailureKind.Timeout Then
                  m_Status.ReportError(device, failure.Message)
                  m_Resolver.RecordFailure(device)
               Else
                  ' Every answer of the device, a reject included, shows that the device is alive. Only the timeouts
                  ' make the device lost.
                  m_Resolver.RecordSuccess(device)
                  m_Status.ReportSuccess(device)
                  ' The check on UseReadProperty keeps a ReadProperty request that gets the same
                  ' refusal from being retried over and over. The same batch is queued again, and
                  ' QueueFollowUps marks the device before the request is picked, so it goes out
                  ' as ReadProperty.
                  If Not req.UseReadProperty AndAlso IsUnrecognizedService(failure) Then
                     ' A device without the ReadPropertyMultiple service. The properties are read one at a time from now
                     ' on, until the address of the device changes, or the driver interface is reconfigured.
                     removeAddress = True
                     followUps = New List(Of Request) From {New Request() With {.Group = req.Group, .Address = req.Address, .Batch = batch}}
                     Log("device " & device & " does not support ReadPropertyMultiple (" & failure.Message & "); its properties are read one at a time with ReadProperty until its address changes or the driver interface is reconfigured")
                     Return
                  End If
                  If batch.Count > 1 AndAlso IsTooBig(failure) Then
                     ' Too large a request for the device. It is cut in halves, and the halves take its place in the
                     ' poll.
                     Dim mid As Integer = (batch.Count + 1) \ 2
                     followUps = New List(Of Request) From {
                        New Request() With {.Group = req.Group, .Address = req.Address, .Batch = batch.GetRange(0, mid)},
                        New Request() With {.Group = req.Group, .Address = req.Address, .Batch = batch.GetRange(mid, batch.Count - mid)}}
                     Log("device " & device & " refused a ReadPropertyMultiple of " & batch.Count & " objects as too big (" & failure.Message & "); it is read as " & mid & " and " & (batch.Count - mid) & " objects")
                     Return
                  End If
                  If batch.Count = 1 AndAlso IsTooBig(failure) Then
                     ' A single object the device refused as too big is read one property per request.
                     Dim split As List(Of List(Of BacnetReadAccessSpecification)) = SplitByProperty(batch(0))
                     ' A batch that can not be split further, such as a present value with its
                     ' status properties, falls through to the array case.
                     If split.Count > 1 Then
                        followUps = New List(Of Request)(split.Count)
                        For Each part In split
                           followUps.Add(New Request() With {.Group = req.Group, .Address = req.Address, .Batch = part})
                        Next
                        Log("device " & device & " refused a ReadPropertyMultiple of object " & CInt(BACnetObjectIds.ObjectType(batch(0).objectIdentifier)).ToString(CultureInfo.InvariantCulture) & ":" & BACnetObjectIds.Instance(batch(0).objectIdentifier).ToString(CultureInfo.InvariantCulture) & " as too big (" & failure.Message & "); its properties are read one per request")
                        Return
                     End If
                     ' A complete array that is too big for the device is read as its length and then its entries from
                     ' now on.
                     Dim wholeKey As String = WholeArrayKey(device, batch)
                     ' ReadArrayEntries stops a request that was already read by entries from
                     ' being queued for that again. The same batch is queued once more, and
                     ' StartWaiting then finds its key remembered and reads it by entries.
                     If wholeKey IsNot Nothing AndAlso Not req.ReadArrayEntries Then
                        RememberArray(device, wholeKey, failure.Message)
                        followUps = New List(Of Request) From {New Request() With {.Group = req.Group, .Address = req.Address, .Batch = batch}}
                        Return
                     End If
                  End If
                  ' A rejected request of several objects is read one object per request, so one object does not spoil
                  ' the others.
                  If batch.Count > 1 Then
                     followUps = New List(Of Request)(batch.Count)
                     For Each spec In batch
                        followUps.Add(New Request() With {.Group = req.Group, .Address = req.Address, .Batch = New List(Of BacnetReadAccessSpecification) From {spec}})
                     Next
                     Log("device " & device & " rejected a ReadPropertyMultiple of " & batch.Count & " objects (" & failure.Message & "); its objects are read one per request")
                     Return
                  End If
                  ' A single rejected object reports an error for the device, though the device
                  ' did answer.
                  m_Status.ReportError(device, failure.Message)
               End If
               Log("device " & device & " ReadPropertyMultiple of " & batch.Count & " object(s) failed (" & If(kind = BACnetFailureKind.Timeout, "timeout", "rejected") & "): " & failure.Message)
               ' When the timeout made the device offline, the points are not set bad one by one
               ' here.
               If m_Resolver.IsOffline(device) Then
                  ' The device went offline. Not one by one, but in one step.
                  m_Status.ReportOffline(device)
                  Return
               End If
               For Each spec In batch
                  For Each pr In spec.propertyReferences
                     Dim key As String = KeyFor(device, spec.objectIdentifier, pr)
                     If key IsNot Nothing Then
                        m_Dispatcher.EnqueueBad(key, now, failure.Message)
                     End If
                  Next
               Next
               Return
            End If
            ' An answer shows that the device is alive.
            m_Resolver.RecordSuccess(device)
            m_Status.ReportSuccess(device)
            Dim objects As IList(Of BacnetReadAccessResult) = done.Result
            If objects IsNot Nothing Then
               For Each obj In objects
                  If obj.values Is Nothing Then
                     Continue For
                  End If
                  ' The status properties of an object are dispatched before its values of the same poll.
                  For phase = 0 To 1
                     For Each pv As BacnetPropertyValue In obj.values
                        ' Phase 0 takes the status properties, and phase 1 takes the rest.
                        If BACnetValueDispatcher.IsStatusProperty(pv.[property].propertyIdentifier) = (phase = 0) Then
                           ' KeyOf returns Nothing for an array index it can not key, and that
                           ' value is dropped.
                           Dim key As String = KeyOf(device, obj, pv)
                           If key IsNot Nothing Then
                              m_Dispatcher.Enqueue(key, pv.value, now)
                           End If
                        End If
                     Next
                  Next
               Next
            End If
            ' The points that a ReadProperty or array read refused are set bad after the values,
            ' each with its own reason.
            For Each entry In req.Refused
               m_Dispatcher.EnqueueBad(entry.Key, now, entry.Value)
            Next
         Finally
            ' Follow ups are queued before Finish lowers Pending. The group therefore never
            ' reaches zero pending between a refused request and its retry, and Tick can not queue
            ' a fresh poll of the group in between. Complete starts nothing itself; the follow ups
            ' go out at the next Tick or ReadNow.
            If followUps IsNot Nothing Then
               QueueFollowUps(req, followUps, removeAddress)
            End If
            Finish(req)
            Interlocked.Decrement(m_InFlight)
         End Try
      End Sub

      Private Sub QueueFollowUps(req As Request, followUps As List(Of Request), lacksReadPropertyMultiple As Boolean)
         SyncLock m_Lock
            ' The follow ups go ahead of the other waiting requests of the device, and the parts of a split request take
            ' its place in the poll, so the order of the batches does not change.
            Dim queue = QueueOf(req.Group.DeviceInstance)
            If lacksReadPropertyMultiple Then
               queue.LacksReadPropertyMultipleAt = req.Address
            End If
            ' Adding to the front in reverse order keeps the follow ups in their own order, ahead
            ' of the older waiting requests.
            For i = followUps.Count - 1 To 0 Step -1
               queue.Waiting.AddFirst(followUps(i))
               req.Group.Pending += 1
            Next
            ' Under the ReadProperty fallback the batches stay as they are; only the way they are
            ' read changes.
            If Not lacksReadPropertyMultiple AndAlso req.Group.Batches IsNot Nothing Then
               ' IndexOf finds the batch by reference. When SetTags rebuilt the batches after the
               ' request was queued, nothing is replaced and the new batches stand.
               Dim index As Integer = req.Group.Batches.IndexOf(req.Batch)
               If index >= 0 Then
                  ' A copy is changed and then assigned, so a list that a caller already holds is
                  ' not changed under it.
                  Dim replaced As New List(Of List(Of BacnetReadAccessSpecification))(req.Group.Batches)
                  replaced.RemoveAt(index)
                  For i = followUps.Count - 1 To 0 Step -1
                     replaced.Insert(index, followUps(i).Batch)
                  Next
                  req.Group.Batches = replaced
               End If
            End If
         End SyncLock
      End Sub

      Private Sub OnDeviceOnlineChanged(deviceInstance As UInteger, online As Boolean)
         If Not online Then
            ' Only going offline is reported here; a device that comes back gets its values from
            ' the next poll.
            m_Dispatcher.EnqueueBadForDevice(deviceInstance, m_Clock(), "device " & deviceInstance & " is offline")
         End If
      End Sub

      Private Sub Log(message As String)
         Try
            ' A throwing log callback is ignored, so logging can not stop a poll or the Finally of
            ' Complete.
            m_Log(message)
         Catch
         End Try
      End Sub

      Private NotInheritable Class Group
         Public Key As String = ""
         Public DeviceInstance As UInteger
         Public RateSeconds As Double
         Public Addresses As New List(Of BACnetTagAddress)
         Public Keys As New HashSet(Of String)(StringComparer.Ordinal)
         Public Batches As List(Of List(Of BacnetReadAccessSpecification))
         Public LastRun As DateTime = DateTime.MinValue
         Public Pending As Integer
         Public BadSentForUnresolved As Boolean
         Public Transient As Boolean
      End Class

      Private NotInheritable Class Request
         Public Group As Group
         Public Address As System.IO.BACnet.BacnetAddress
         Public Batch As List(Of BacnetReadAccessSpecification)
         Public Probe As Boolean
         ''' <summary>The device is read one property at a time with ReadProperty - it lacks ReadPropertyMultiple.</summary>
         Public UseReadProperty As Boolean
         ''' <summary>The complete array of this request is read as its length and then its entries.</summary>
         Public ReadArrayEntries As Boolean
         Public ReadOnly Refused As New List(Of KeyValuePair(Of String, String))
      End Class

      Private NotInheritable Class DeviceQueue
         Public ReadOnly Waiting As New LinkedList(Of Request)
         Public InFlight As Integer
         Public LacksReadPropertyMultipleAt As System.IO.BACnet.BacnetAddress
         ''' <summary>The entries read per request of every complete array the device refused as too big.</summary>
         Public ReadOnly EntriesPerRead As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
      End Class

      ''' <summary>
      ''' Reads every property of a request by itself, with ReadProperty. A device that lacks ReadPropertyMultiple reads
      ''' the properties one at a time. A property the device can not read now does no harm to the others.
      ''' </summary>
      Private Async Function ReadEachPropertyAsync(req As Request) As Task(Of IList(Of BacnetReadAccessResult))
         Dim objects As New List(Of BacnetReadAccessResult)
         For Each spec In req.Batch
            Dim values As New List(Of BacnetPropertyValue)
            For Each pr In spec.propertyReferences
               ' The reliability is read only when a tag is registered for it, it costs a request of its own.
               If pr.propertyIdentifier = BacnetPropertyIds.PROP_RELIABILITY AndAlso Not m_Dispatcher.HasRegistration(KeyFor(req.Group.DeviceInstance, spec.objectIdentifier, pr)) Then
                  Continue For
               End If
               ' A complete array the device refused as too big is read as its length and then its entries.
               Dim key As String = KeyFor(req.Group.DeviceInstance, spec.objectIdentifier, pr)
               Dim wholeArray As Boolean = pr.propertyArrayIndex = UInteger.MaxValue AndAlso key IsNot Nothing
               If wholeArray AndAlso RemembersArray(req.Group.DeviceInstance, key) Then
                  Dim entries As IList(Of BacnetValue) = Await ReadEntriesAsync(req, spec.objectIdentifier, pr.propertyIdentifier, key).ConfigureAwait(False)
                  If entries IsNot Nothing Then
                     values.Add(New BacnetPropertyValue() With {.[property] = pr, .value = entries})
                  End If
                  Continue For
               End If
               Dim failure As Exception = Nothing
               Dim data As IList(Of BacnetValue) = Nothing
               Try
                  ' Every property is awaited before the next is sent, so a request in the
                  ' fallback has one ReadProperty at a time.
                  data = Await SendReadProperty(req.Address, spec.objectIdentifier, pr.propertyIdentifier, pr.propertyArrayIndex).ConfigureAwait(False)
               Catch ex As Exception
                  failure = ex
               End Try
               If failure Is Nothing Then
                  values.Add(New BacnetPropertyValue() With {.[property] = pr, .value = data})
               Else
                  Select Case BACnetFailure.Classify(failure)
                     Case BACnetFailureKind.Timeout
                        ' A timeout fails the whole request. Any other refusal sets just this
                        ' point bad, and the rest are still read.
                        Throw failure
                     Case Else
                        If wholeArray AndAlso IsTooBig(failure) Then
                           RememberArray(req.Group.DeviceInstance, key, failure.Message)
                           Dim entries As IList(Of BacnetValue) = Await ReadEntriesAsync(req, spec.objectIdentifier, pr.propertyIdentifier, key).ConfigureAwait(False)
                           If entries IsNot Nothing Then
                              values.Add(New BacnetPropertyValue() With {.[property] = pr, .value = entries})
                           End If
                        ElseIf key IsNot Nothing Then
                           req.Refused.Add(New KeyValuePair(Of String, String)(key, failure.Message))
                        End If
                  End Select
               End If
            Next
            objects.Add(New BacnetReadAccessResult(spec.objectIdentifier, values))
         Next
         Return objects
      End Function

      ''' <summary>
      ''' Reads a complete array the device refused as too big, as its length and then its entries.
      ''' </summary>
      Private Async Function ReadWholeArrayAsync(req As Request) As Task(Of IList(Of BacnetReadAccessResult))
         ' ReadArrayEntries is only set for a batch of one object with one property, so these
         ' indexes exist.
         Dim spec As BacnetReadAccessSpecification = req.Batch(0)
         Dim pr As BacnetPropertyReference = spec.propertyReferences(0)
         Dim key As String = KeyFor(req.Group.DeviceInstance, spec.objectIdentifier, pr)
         Dim entries As IList(Of BacnetValue) = Await ReadEntriesAsync(req, spec.objectIdentifier, pr.propertyIdentifier, key).ConfigureAwait(False)
         Dim values As New List(Of BacnetPropertyValue)
         If entries IsNot Nothing Then
            values.Add(New BacnetPropertyValue() With {.[property] = pr, .value = entries})
         End If
         Return New List(Of BacnetReadAccessResult) From {New BacnetReadAccessResult(spec.objectIdentifier, values)}
      End Function

      ''' <summary>
      ''' Reads all entries of one array. The array length is read by its own (index 0), then the entries are read N at a
      ''' time. A request too big for the device halves N. The N that fits is kept, so the next read of the array is cut
      ''' the same way from the beginning. Returns nothing if the read failed; the point is then put on the refused list.
      ''' </summary>
      Private Async Function ReadEntriesAsync(req As Request, objectId As BacnetObjectId, propertyId As UInteger, key As String) As Task(Of IList(Of BacnetValue))
         Dim size As ULong = 0
         Dim sizeFailure As Exception = Nothing
         Dim sizeValues As IList(Of BacnetValue) = Nothing
         Try
            sizeValues = Await SendReadProperty(req.Address, objectId, propertyId, 0).ConfigureAwait(False)
         Catch ex As Exception
            sizeFailure = ex
         End Try
         If sizeFailure IsNot Nothing Then
            Return Refuse(req, key, sizeFailure, "the device refused the whole property as too big, and reading its length (index 0) failed: ")
         End If
         If Not TryGetLength(sizeValues, size) Then
            Return Refuse(req, key, "the device refused the whole property as too big and returned no array length")
         End If
         ' MaxArrayLength also keeps the CInt below in range.
         If size > MaxArrayLength Then
            Return Refuse(req, key, "the array has " & size.ToString(CultureInfo.InvariantCulture) & " entries; more than " & MaxArrayLength.ToString(CultureInfo.InvariantCulture) & " are not read")
         End If
         Dim entryCount As Integer = CInt(size)
         Dim arrayEntries As New List(Of BacnetValue)
         ' A device that lacks ReadPropertyMultiple is read one entry per ReadProperty.
         If req.UseReadProperty Then
            ' Each entry is a request of its own, from index 1 to the length, so a length of 0
            ' reads nothing.
            For index = 1 To entryCount
               Dim entry As IList(Of BacnetValue) = Nothing
               Dim entryFailure As Exception = Nothing
               Try
                  entry = Await SendReadProperty(req.Address, objectId, propertyId, CUInt(index)).ConfigureAwait(False)
               Catch ex As Exception
                  entryFailure = ex
               End Try
               If entryFailure IsNot Nothing Then
                  Return Refuse(req, key, entryFailure, "reading entry " & index & " failed: ")
               End If
               If entry IsNot Nothing Then
                  arrayEntries.AddRange(entry)
               End If
            Next
            Return arrayEntries
         End If
         ' The remembered count is capped at the length and kept at one or more, so an empty array
         ' still gives a valid count.
         Dim entriesPerRead As Integer = Math.Max(1, Math.Min(EntriesPerReadOf(req.Group.DeviceInstance, key), entryCount))
         Dim offset As Integer = 1
         While offset <= entryCount
            Dim count As Integer = Math.Min(entriesPerRead, entryCount - offset + 1)
            Dim entries As New List(Of BacnetPropertyReference)(count)
            For index = offset To offset + count - 1
               entries.Add(New BacnetPropertyReference(propertyId, CUInt(index)))
            Next
            Dim specs As New List(Of BacnetReadAccessSpecification) From {New BacnetReadAccessSpecification(objectId, entries)}
            Dim results As IList(Of BacnetReadAccessResult) = Nothing
            Dim failure As Exception = Nothing
            Try
               results = Await SendReadPropertyMultiple(req.Address, specs).ConfigureAwait(False)
            Catch ex As Exception
               failure = ex
            End Try
            If failure IsNot Nothing Then
               ' A refused chunk of several entries is tried again at the same offset with half
               ' the entries. A single entry that is too big, or a timeout, ends the read. With 10
               ' entries, a refusal of 10 leads to 5, then to entries 1 to 5 and 6 to 10.
               If count > 1 AndAlso
                  BACnetFailure.Classify(failure) <> BACnetFailureKind.Timeout AndAlso
                  IsTooBig(failure) Then
                  entriesPerRead = (count + 1) \ 2
                  Continue While
               End If
               Return Refuse(req, key, failure, "reading entries " & offset & " to " & (offset + count - 1) & " failed: ")
            End If
            Dim values(count - 1) As IList(Of BacnetValue)
            If results IsNot Nothing Then
               For Each result In results
                  If result.values Is Nothing Then
                     Continue For
                  End If
                  For Each pv As BacnetPropertyValue In result.values
                     ' Positions are counted from the first entry of the chunk, and an answer for
                     ' another property or outside the chunk is ignored.
                     Dim position As Long = CLng(pv.[property].propertyArrayIndex) - offset
                     If pv.[property].propertyIdentifier <> propertyId OrElse position < 0 OrElse position >= count Then
                        Continue For
                     End If
                     Dim errorName As String = Nothing
                     ' One error entry refuses the whole array, so a partial array is never
                     ' dispatched.
                     If pv.value IsNot Nothing AndAlso pv.value.Count > 0 AndAlso BACnetValueConverter.IsErrorValue(pv.value(0), errorName) Then
                        Return Refuse(req, key, "the device returned error " & errorName & " for entry " & (offset + position))
                     End If
                     values(CInt(position)) = pv.value
                  Next
               Next
            End If
            For index = 0 To count - 1
               If values(index) Is Nothing Then
                  ' A missing entry also refuses the whole array.
                  Return Refuse(req, key, "the device left out entry " & (offset + index))
               End If
               arrayEntries.AddRange(values(index))
            Next
            offset += count
         End While
         ' The number of entries that fits the device is used from now on.
         KeepEntriesPerRead(req.Group.DeviceInstance, key, entriesPerRead, entryCount)
         Return arrayEntries
      End Function

   End Class

End Namespace
