Imports System.Globalization
Imports System.IO.BACnet
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports ToolboxVB

Namespace BACnetDriver

    ''' <summary>
    ''' The BACnet discovery and browse operations that need more than a single request: who-is /
    ''' I-Am broadcast discovery and device object-list enumeration. Every member works through
    ''' <see cref="IBACnetClient"/>.
    ''' </summary>
    Public NotInheritable Class BACnetBrowser

        ' Discovery reads the details of this many discovered devices at a time rather than one
        ' round trip after another.
        Private Const DetailReadsInParallel As Integer = 16

        ''' <summary>
        ''' Every number formatted or parsed here uses the invariant culture, so a value such as
        ''' 21.5 never comes out as "21,5" on a machine with another locale.
        ''' </summary>
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>
        ''' Only shared members, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A discovered device's address as text. A routed address shows the remote network
        ''' number and MAC address, followed by the address of the router that delivered it.
        ''' </summary>
        Friend Shared Function DisplayAddress(address As BacnetAddress) As String
            ' A missing address gives a blank rather than an exception, so one bad entry never
            ' fails a whole listing.
            If address Is Nothing Then
                Return ""
            End If
            Dim routed = address.RoutedSource
            If routed Is Nothing Then
                Return address.ToString()
            End If
            ' MAC bytes are joined as hex without dashes. For example, network 5 with MAC bytes 0A
            ' 01 gives "5:0A01 via " followed by the router's address.
            Dim mac As String = If(routed.adr Is Nothing, "", BitConverter.ToString(routed.adr).Replace("-", ""))
            Return routed.net.ToString(Inv) & ":" & mac & " via " & address.ToString()
        End Function

        ''' <summary>
        ''' Observes the fault of a task nobody awaits any more, so that it is never reported as
        ''' an unobserved task exception.
        ''' </summary>
        Private Shared Sub DropOutcome(dropped As Task)
            ' NotOnRanToCompletion together with NotOnCanceled means the continuation runs only
            ' when the task faulted. CancellationToken.None makes sure it is always scheduled.
            dropped.ContinueWith(AddressOf ObserveFault, CancellationToken.None,
                                 TaskContinuationOptions.NotOnRanToCompletion Or
                                 TaskContinuationOptions.NotOnCanceled Or
                                 TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)
        End Sub

        Private Shared Sub ObserveFault(dropped As Task)
            ' Reading Exception is what marks the fault as observed; the value itself is not used.
            Dim unreadFailure = dropped.Exception
        End Sub

        Private Shared Function Describe(id As BacnetObjectId, name As String, description As String, units As String) As BACnetObjectInfo
            Dim type = BACnetObjectIds.ObjectType(id)
            Return New BACnetObjectInfo() With {
                .ObjectType = CInt(type),
                .ObjectTypeName = ObjectTypeName(CInt(type)),
                .ObjectInstance = BACnetObjectIds.Instance(id),
                .Name = name,
                .Description = description,
                .Units = units,
                .SuggestedDataType = SuggestedDataType(type)
            }
        End Function

        Public Shared Function ObjectTypeName(objectType As Integer) As String
            ' A type number the enum does not define gives a blank name instead of a bare number.
            If [Enum].IsDefined(GetType(ClassOASProperties.BACnetObjectTypes), objectType) Then
                Return CType(objectType, ClassOASProperties.BACnetObjectTypes).ToString()
            End If
            Return ""
        End Function

        Public Shared Function SuggestedDataType(objectType As BacnetObjectTypes) As String
            Select Case objectType
                Case BacnetObjectTypes.OBJECT_ANALOG_INPUT,
                     BacnetObjectTypes.OBJECT_ANALOG_OUTPUT,
                     BacnetObjectTypes.OBJECT_ANALOG_VALUE,
                     BacnetObjectTypes.OBJECT_LOOP,
                     BacnetObjectTypes.OBJECT_LARGE_ANALOG_VALUE
                    Return "Double Float"
                Case BacnetObjectTypes.OBJECT_BINARY_INPUT,
                     BacnetObjectTypes.OBJECT_BINARY_OUTPUT,
                     BacnetObjectTypes.OBJECT_BINARY_VALUE
                    Return "Boolean"
                Case BacnetObjectTypes.OBJECT_MULTI_STATE_INPUT,
                     BacnetObjectTypes.OBJECT_MULTI_STATE_OUTPUT,
                     BacnetObjectTypes.OBJECT_MULTI_STATE_VALUE,
                     BacnetObjectTypes.OBJECT_ACCUMULATOR,
                     BacnetObjectTypes.OBJECT_INTEGER_VALUE,
                     BacnetObjectTypes.OBJECT_POSITIVE_INTEGER_VALUE
                    Return "Integer"
                Case Else
                    ' Every other object type, including ones the enum does not define, is
                    ' suggested as text.
                    Return "String"
            End Select
        End Function

        Private Shared Function HasValue(values As IList(Of BacnetValue)) As Boolean
            ' Only the yes/no answer matters here, so the error text is discarded.
            Dim unused As String = ""
            Return values IsNot Nothing AndAlso values.Count > 0 AndAlso Not BACnetValueConverter.IsErrorValue(values(0), unused)
        End Function

        Private Shared Function FirstText(values As IList(Of BacnetValue)) As String
            ' A null payload gives a blank rather than the text of Nothing.
            If values Is Nothing OrElse values.Count = 0 OrElse values(0).Value Is Nothing Then
                Return ""
            End If
            Return Convert.ToString(values(0).Value, Inv)
        End Function

        ''' <summary>
        ''' The measuring unit displayed for an object: the Units property read as a
        ''' BacnetUnitsId and rendered in lower case words ("degrees celsius", "percent").
        ''' No units gives a blank; a value that is not a defined unit gives its plain text.
        ''' </summary>
        Private Shared Function UnitsText(values As IList(Of BacnetValue)) As String
            If values Is Nothing OrElse values.Count = 0 Then
                Return ""
            End If
            Dim payload = values(0).Value
            ' Only integer payloads are looked up as units; any other payload falls through to its
            ' plain text.
            If TypeOf payload Is UInteger OrElse TypeOf payload Is Integer OrElse
               TypeOf payload Is UShort OrElse TypeOf payload Is Byte Then
                Dim raw = Convert.ToInt64(payload, Inv)
                ' The range check comes before CInt, because a UInteger above Integer.MaxValue
                ' would overflow the conversion.
                If raw >= 0 AndAlso raw <= Integer.MaxValue AndAlso [Enum].IsDefined(GetType(BacnetUnitsId), CInt(raw)) Then
                    Dim unit = CType(CInt(raw), BacnetUnitsId)
                    If unit = BacnetUnitsId.UNITS_NO_UNITS Then Return ""
                    Dim label = unit.ToString()
                    ' UNITS_DEGREES_CELSIUS becomes "degrees celsius".
                    If label.StartsWith("UNITS_", StringComparison.Ordinal) Then label = label.Substring(6)
                    Return label.Replace("_"c, " "c).ToLowerInvariant()
                End If
            End If
            Return FirstText(values)
        End Function

        ''' <summary>
        ''' A device's complete object list. The whole array is asked for first. When the device
        ''' cannot send it that way (any failure but a rejection), the entry count at index 0 is
        ''' read and then every entry by its own index; if the count cannot be read either, the
        ''' failure of the whole read is thrown.
        ''' </summary>
        Private Shared Async Function ReadObjectListAsync(client As IBACnetClient, address As BacnetAddress, devObj As BacnetObjectId, timeoutMs As Integer, cancellationToken As CancellationToken) As Task(Of IList(Of BacnetValue))
            cancellationToken.ThrowIfCancellationRequested()
            Dim objectList As UInteger = CUInt(BacnetPropertyIds.PROP_OBJECT_LIST)
            Dim listFailure As ExceptionDispatchInfo = Nothing
            Try
                ' Array index UInteger.MaxValue asks for the whole array in a single reply.
                Return Await OrCancelledAsync(client.ReadPropertyAsync(address, devObj, objectList, UInteger.MaxValue, timeoutMs, 1), cancellationToken).ConfigureAwait(False)
            Catch ex As Exception
                ' A rejection means the device refuses the property itself, so reading it index by
                ' index would be refused too.
                If BACnetFailure.Classify(ex) = BACnetFailureKind.Rejected Then Throw
                listFailure = ExceptionDispatchInfo.Capture(ex)
            End Try
            Dim count As UInteger
            Try
                ' Index 0 of a BACnet array holds its entry count. An empty reply fails at
                ' countValues(0) and is handled like any other count failure.
                Dim countValues = Await OrCancelledAsync(client.ReadPropertyAsync(address, devObj, objectList, 0UI, timeoutMs, 1), cancellationToken).ConfigureAwait(False)
                count = Convert.ToUInt32(countValues(0).Value, Inv)
            Catch e As OperationCanceledException
                ' Cancellation passes through as it is, rather than being replaced by the earlier
                ' failure.
                Throw
            Catch ex As Exception
                ' The caller sees the whole-array failure with its original stack, not the failure
                ' of the count read.
                listFailure.Throw()
            End Try

            If count > MaxObjectListLength Then
                Throw New InvalidOperationException("The device reports " & count.ToString(Inv) & " entries in its object list, which it can only send one at a time; the browser reads at most " & MaxObjectListLength.ToString(Inv) & " that way.")
            End If
            ' CInt cannot overflow here, because count is at most 65535 at this point.
            Dim values As New List(Of BacnetValue)(CInt(count))
            ' Entries start at index 1. A count of 0 gives an empty list.
            For index As UInteger = 1UI To count
                values.AddRange(Await OrCancelledAsync(client.ReadPropertyAsync(address, devObj, objectList, index, timeoutMs, 1), cancellationToken).ConfigureAwait(False))
            Next
            Return values
        End Function

        ''' <summary>
        ''' True when the work finishes before the token is cancelled, False when cancellation
        ''' comes first. The work itself is not awaited, so its fault is not thrown here.
        ''' </summary>
        Private Shared Async Function FinishesBeforeCancelAsync(work As Task, cancellationToken As CancellationToken) As Task(Of Boolean)
            ' Work that has already finished counts as finished even when the token is already
            ' cancelled.
            If work.IsCompleted Then
                Return True
            End If
            If cancellationToken.IsCancellationRequested Then
                Return False
            End If
            ' Continuations run asynchronously so the awaiting code never runs inline on the
            ' thread that calls Cancel.
            Dim cancelled = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            ' Disposing the registration unhooks the callback once the wait ends, so the token no
            ' longer holds the completion source.
            Using registration = cancellationToken.Register(Sub() cancelled.TrySetResult(True))
                Dim first = Await Task.WhenAny(work, cancelled.Task).ConfigureAwait(False)
                Return first Is work
            End Using
        End Function

        ''' <summary>
        ''' Awaits the work unless the token is cancelled first; then the work is dropped and
        ''' the call ends as cancelled.
        ''' </summary>
        Private Shared Async Function OrCancelledAsync(Of T)(work As Task(Of T), cancellationToken As CancellationToken) As Task(Of T)
            If Not Await FinishesBeforeCancelAsync(work, cancellationToken).ConfigureAwait(False) Then
                ' The abandoned work keeps running; its later fault is observed so it is never
                ' reported as unobserved.
                DropOutcome(work)
                Throw New OperationCanceledException(cancellationToken)
            End If
            ' Awaiting the work rethrows its own fault or cancellation.
            Return Await work.ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' Broadcasts who-is and gathers the devices that answer for <paramref name="windowMs"/>.
        ''' </summary>
        Public Shared Async Function DiscoverDevicesAsync(client As IBACnetClient, windowMs As Integer, timeoutMs As Integer, Optional cancellationToken As CancellationToken = Nothing) As Task(Of List(Of BACnetDiscoveredDevice))
            Dim found As New List(Of BACnetDiscoveredDevice)
            If cancellationToken.IsCancellationRequested Then
                Return found
            End If
            ' The dictionary is keyed by instance, so a device that answers twice is listed once,
            ' under the address of its last reply.
            Dim seen As New System.Collections.Generic.Dictionary(Of UInteger, BacnetAddress)
            ' An I-Am invocation already running can still finish after RemoveHandler, so the
            ' snapshot below takes the same lock.
            Dim gate As New Object
            Dim handler = New BACnetIAmHandler(Sub(adr, dev)
                                                   SyncLock gate
                                                       seen(dev) = adr
                                                   End SyncLock
                                               End Sub)
            AddHandler client.IAmReceived, handler
            Try
                ' Both limits set to -1 send an unbounded who-is, so any device may answer.
                client.WhoIs(-1, -1)
                Try
                    ' The window is at least 500 ms; a windowMs of 200 still waits 500.
                    ' Cancellation only shortens the wait, and the devices heard so far are still
                    ' returned.
                    Await Task.Delay(Math.Max(500, windowMs), cancellationToken).ConfigureAwait(False)
                Catch ex As OperationCanceledException
                End Try
            Finally
                RemoveHandler client.IAmReceived, handler
            End Try
            Dim snapshot As KeyValuePair(Of UInteger, BacnetAddress)()
            SyncLock gate
                snapshot = seen.ToArray()
            End SyncLock
            ' Batches of DetailReadsInParallel. With 40 devices the batches are 0-15, 16-31 and
            ' 32-39.
            For first = 0 To snapshot.Length - 1 Step DetailReadsInParallel
                Dim last = Math.Min(snapshot.Length, first + DetailReadsInParallel) - 1
                Dim pending As New List(Of Task(Of BACnetDiscoveredDevice))
                ' After cancellation no further detail reads start, and the devices of later
                ' batches keep only instance and address.
                If Not cancellationToken.IsCancellationRequested Then
                    For index = first To last
                        pending.Add(DescribeDeviceAsync(client, snapshot(index).Value, snapshot(index).Key, timeoutMs))
                    Next
                    ' The result is ignored; each task's status is checked below. Reads still
                    ' running at cancellation are left unawaited.
                    Await FinishesBeforeCancelAsync(Task.WhenAll(pending), cancellationToken).ConfigureAwait(False)
                End If
                ' A device whose detail read has not finished is still listed by its instance
                ' and address.
                For index = first To last
                    ' pending is empty only when the batch started no reads, and index - first
                    ' maps a device to its own read.
                    Dim description = If(pending.Count > 0, pending(index - first), Nothing)
                    If description IsNot Nothing AndAlso description.Status = TaskStatus.RanToCompletion Then
                        found.Add(description.Result)
                    Else
                        found.Add(New BACnetDiscoveredDevice() With {.DeviceInstance = snapshot(index).Key, .Address = DisplayAddress(snapshot(index).Value)})
                    End If
                Next
            Next
            ' Sorting by instance makes the order independent of the order in which replies
            ' arrived.
            found.Sort(Function(a, b) a.DeviceInstance.CompareTo(b.DeviceInstance))
            Return found
        End Function

        ''' <summary>
        ''' Never throws. Any failure leaves name, model and vendor unset, while instance and
        ''' address stay filled. The reads are bounded by timeoutMs, not by the browse token.
        ''' </summary>
        Private Shared Async Function DescribeDeviceAsync(client As IBACnetClient, address As BacnetAddress, deviceInstance As UInteger, timeoutMs As Integer) As Task(Of BACnetDiscoveredDevice)
            Dim result As New BACnetDiscoveredDevice()
            result.DeviceInstance = deviceInstance
            result.Address = DisplayAddress(address)
            Try
                Dim device As New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, deviceInstance)
                Dim props As New List(Of BacnetPropertyReference)
                props.Add(New BacnetPropertyReference(CUInt(BacnetPropertyIds.PROP_OBJECT_NAME), UInteger.MaxValue))
                props.Add(New BacnetPropertyReference(CUInt(BacnetPropertyIds.PROP_MODEL_NAME), UInteger.MaxValue))
                props.Add(New BacnetPropertyReference(CUInt(BacnetPropertyIds.PROP_VENDOR_IDENTIFIER), UInteger.MaxValue))
                Dim results = Await client.ReadPropertyMultipleAsync(address, New List(Of BacnetReadAccessSpecification)() From {
                    New BacnetReadAccessSpecification(device, props)
                }, timeoutMs, 0).ConfigureAwait(False)
                If results IsNot Nothing Then
                    For Each accessResult In results
                        If accessResult.values Is Nothing Then Continue For
                        For Each prop In accessResult.values
                            ' An error value is skipped, so it never fills a field with error
                            ' text.
                            If Not HasValue(prop.value) Then Continue For
                            Select Case CType(prop.property.propertyIdentifier, BacnetPropertyIds)
                                Case BacnetPropertyIds.PROP_OBJECT_NAME
                                    result.ObjectName = FirstText(prop.value)
                                Case BacnetPropertyIds.PROP_MODEL_NAME
                                    result.ModelName = FirstText(prop.value)
                                Case BacnetPropertyIds.PROP_VENDOR_IDENTIFIER
                                    Dim vendor As UInteger
                                    ' A vendor value that is not a whole number leaves VendorId
                                    ' unset.
                                    If UInteger.TryParse(FirstText(prop.value), NumberStyles.Integer, Inv, vendor) Then result.VendorId = vendor
                            End Select
                        Next
                    Next
                End If
            Catch ex As Exception
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Finds the address a device instance currently answers on: who-is is sent for the
        ''' instance alone and the first reply that names it ends the wait early. Nothing when no
        ''' reply names the instance within the window.
        ''' </summary>
        Public Shared Async Function FindDeviceAsync(client As IBACnetClient, deviceInstance As UInteger, windowMs As Integer, Optional cancellationToken As CancellationToken = Nothing) As Task(Of BacnetAddress)
            cancellationToken.ThrowIfCancellationRequested()
            Dim answered = New TaskCompletionSource(Of BacnetAddress)(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim handler = New BACnetIAmHandler(Sub(adr, dev)
                                                   ' Other devices may answer the same who-is; only the
                                                   ' requested instance completes the wait.
                                                   If dev = deviceInstance Then
                                                       answered.TrySetResult(adr)
                                                   End If
                                               End Sub)
            AddHandler client.IAmReceived, handler
            Try
                ' WhoIs takes Integer limits, so the clamp keeps CInt from overflowing for
                ' instances above Integer.MaxValue.
                Dim wanted As Integer = CInt(Math.Min(deviceInstance, 2147483647UI))
                client.WhoIs(wanted, wanted)
                ' The window is at least 1 ms. When the token is cancelled, the delay task
                ' completes as cancelled and wins, because WhenAny does not throw.
                Dim first = Await Task.WhenAny(CType(answered.Task, Task), Task.Delay(Math.Max(1, windowMs), cancellationToken)).ConfigureAwait(False)
                ' Result does not block here, because the task has already completed.
                If first Is answered.Task Then Return answered.Task.Result
                ' This turns a cancelled window into OperationCanceledException; an expired window
                ' returns Nothing instead.
                cancellationToken.ThrowIfCancellationRequested()
                Return Nothing
            Finally
                RemoveHandler client.IAmReceived, handler
            End Try
        End Function

        ''' <summary>The most object-list entries read one index at a time.</summary>
        Public Const MaxObjectListLength As UInteger = 65535UI

        ''' <summary>
        ''' Lists a device's objects. The object list is read first; then the names, descriptions
        ''' and units are read a page at a time. When a page's read fails, each name of that page
        ''' is read on its own, and a rejection stops name reads for the rest of the browse.
        ''' </summary>
        Public Shared Async Function ListObjectsAsync(client As IBACnetClient, address As BacnetAddress, deviceInstance As UInteger, maxObjectsPerRead As Integer, timeoutMs As Integer, Optional cancellationToken As CancellationToken = Nothing) As Task(Of List(Of BACnetObjectInfo))
            Dim device As New BacnetObjectId(BacnetObjectTypes.OBJECT_DEVICE, deviceInstance)
            ' Failures of the object-list read propagate, so the browse fails only when the list
            ' itself cannot be read.
            Dim values = Await ReadObjectListAsync(client, address, device, timeoutMs, cancellationToken).ConfigureAwait(False)
            Dim ids As New List(Of BacnetObjectId)
            For Each value In values
                ' Entries that are not object identifiers are skipped.
                If value.Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_OBJECT_ID AndAlso TypeOf value.Value Is BacnetObjectId Then
                    Dim id = CType(value.Value, BacnetObjectId)
                    ' Device objects, the device's own entry among them, are not listed.
                    If BACnetObjectIds.ObjectType(id) <> BacnetObjectTypes.OBJECT_DEVICE Then ids.Add(id)
                End If
            Next
            Dim objects As New List(Of BACnetObjectInfo)

            ' Once cancellation is requested or names are rejected, the remaining objects are
            ' listed without names.
            Dim [step] As Integer = Math.Max(1, maxObjectsPerRead)
            Dim withNames = True
            For first = 0 To ids.Count - 1 Step [step]
                Dim page = ids.GetRange(first, Math.Min([step], ids.Count - first))
                ' Cancellation during the browse returns the objects without names instead of
                ' throwing.
                If cancellationToken.IsCancellationRequested Then
                    withNames = False
                End If
                If Not withNames Then
                    For Each id In page
                        objects.Add(Describe(id, "", "", ""))
                    Next
                    Continue For
                End If
                Dim request = New List(Of BacnetReadAccessSpecification)
                For Each id In page
                    request.Add(New BacnetReadAccessSpecification(id, New List(Of BacnetPropertyReference)() From {
                        New BacnetPropertyReference(CUInt(BacnetPropertyIds.PROP_OBJECT_NAME), UInteger.MaxValue),
                        New BacnetPropertyReference(CUInt(BacnetPropertyIds.PROP_DESCRIPTION), UInteger.MaxValue),
                        New BacnetPropertyReference(CUInt(BacnetPropertyIds.PROP_UNITS), UInteger.MaxValue)
                    }))
                Next
                Dim accessResults As IList(Of BacnetReadAccessResult) = Nothing
                Dim accessFailure As Exception = Nothing
                ' A failed or cancelled page falls back to the single name reads below instead of
                ' throwing.
                Try
                    accessResults = Await OrCancelledAsync(client.ReadPropertyMultipleAsync(address, request, timeoutMs, 1), cancellationToken).ConfigureAwait(False)
                Catch ex As Exception
                    accessFailure = ex
                End Try
                ' On success, each object is taken from the reply's identifiers, one per access
                ' result.
                If accessFailure Is Nothing AndAlso accessResults IsNot Nothing Then
                    For Each accessResult In accessResults
                        Dim objectName = ""
                        Dim description = ""
                        Dim units = ""
                        If accessResult.values IsNot Nothing Then
                            For Each prop In accessResult.values
                                If Not HasValue(prop.value) Then Continue For
                                Select Case CType(prop.property.propertyIdentifier, BacnetPropertyIds)
                                    Case BacnetPropertyIds.PROP_OBJECT_NAME
                                        objectName = FirstText(prop.value)
                                    Case BacnetPropertyIds.PROP_DESCRIPTION
                                        description = FirstText(prop.value)
                                    Case BacnetPropertyIds.PROP_UNITS
                                        units = UnitsText(prop.value)
                                End Select
                            Next
                        End If
                        objects.Add(Describe(accessResult.objectIdentifier, objectName, description, units))
                    Next
                    Continue For
                End If
                ' A rejected page stops name reads at once, so this page's objects are listed
                ' without names too. A timeout or cancellation still tries each name on its own.
                If accessFailure IsNot Nothing AndAlso BACnetFailure.Classify(accessFailure) = BACnetFailureKind.Rejected Then
                    withNames = False
                End If
                For Each id In page
                    Dim objectName = ""
                    ' Cancellation is checked before each single read, so a cancelled browse stops
                    ' waiting on the device.
                    If withNames AndAlso Not cancellationToken.IsCancellationRequested Then
                        Try
                            Dim nameValues = Await OrCancelledAsync(client.ReadPropertyAsync(address, id, CUInt(BacnetPropertyIds.PROP_OBJECT_NAME), UInteger.MaxValue, timeoutMs, 0), cancellationToken).ConfigureAwait(False)
                            objectName = FirstText(nameValues)
                        Catch ex As Exception
                            ' A rejection stops all remaining name reads. Any other failure leaves
                            ' only this object's name blank.
                            If BACnetFailure.Classify(ex) = BACnetFailureKind.Rejected Then withNames = False
                        End Try
                    End If
                    ' Objects listed this way never have a description or units.
                    objects.Add(Describe(id, objectName, "", ""))
                Next
            Next
            ' Sorting by type and then by instance makes the order independent of page results and
            ' fallbacks.
            objects.Sort(Function(a, b)
                             If a.ObjectType = b.ObjectType Then Return a.ObjectInstance.CompareTo(b.ObjectInstance)
                             Return a.ObjectType.CompareTo(b.ObjectType)
                         End Function)
            Return objects
        End Function
    End Class

End Namespace
