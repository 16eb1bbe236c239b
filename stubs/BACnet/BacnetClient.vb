' Stands in for BacnetClient of the System.IO.BACnet library: the BACnet network and
' application layers over a BacnetIpUdpProtocolTransport. NPDU (clause 6) and APDU (clause 20)
' encoding for the services the engine's driver calls: Who-Is/I-Am, ReadProperty,
' ReadPropertyMultiple, WriteProperty, SubscribeCOV and COV notifications; foreign-device
' registration with a BBMD. Segmented answers are not reassembled (none is asked for).

Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Net
Imports System.Threading
Imports System.Threading.Tasks

Namespace System.IO.BACnet

    Public Delegate Sub IamHandler(sender As BacnetClient, adr As BacnetAddress, deviceId As UInteger, maxAPDU As UInteger, segmentation As BacnetSegmentations, vendorId As UShort)
    Public Delegate Sub COVNotificationHandler(sender As BacnetClient, adr As BacnetAddress, invokeId As Byte, subscriberProcessIdentifier As UInteger, initiatingDeviceIdentifier As BacnetObjectId, monitoredObjectIdentifier As BacnetObjectId, timeRemaining As UInteger, needConfirm As Boolean, values As ICollection(Of BacnetPropertyValue), maxSegments As BacnetMaxSegments)
    Public Delegate Sub SimpleAckHandler(sender As BacnetClient, adr As BacnetAddress, type As BacnetPduTypes, service As BacnetConfirmedServices, invokeId As Byte, data As Byte(), dataOffset As Integer, dataLength As Integer)
    Public Delegate Sub ComplexAckHandler(sender As BacnetClient, adr As BacnetAddress, type As BacnetPduTypes, service As BacnetConfirmedServices, invokeId As Byte, buffer As Byte(), offset As Integer, length As Integer)
    Public Delegate Sub ErrorHandler(sender As BacnetClient, adr As BacnetAddress, type As BacnetPduTypes, service As BacnetConfirmedServices, invokeId As Byte, errorClass As BacnetErrorClasses, errorCode As BacnetErrorCodes, buffer As Byte(), offset As Integer, length As Integer)
    Public Delegate Sub AbortHandler(sender As BacnetClient, adr As BacnetAddress, type As BacnetPduTypes, invokeId As Byte, reason As BacnetAbortReason, buffer As Byte(), offset As Integer, length As Integer)
    Public Delegate Sub RejectHandler(sender As BacnetClient, adr As BacnetAddress, type As BacnetPduTypes, invokeId As Byte, reason As BacnetRejectReason, buffer As Byte(), offset As Integer, length As Integer)
    Public Delegate Sub SegmentHandler(sender As BacnetClient, adr As BacnetAddress, type As BacnetPduTypes, service As BacnetConfirmedServices, invokeId As Byte, maxSegments As BacnetMaxSegments, maxAdpu As BacnetMaxAdpu, sequenceNumber As Byte, buffer As Byte(), offset As Integer, length As Integer)

    ''' <summary>A device answered a request with an Error, Reject or Abort PDU.</summary>
    Public Class BacnetServiceException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class BacnetClient
        Implements IDisposable

        Private ReadOnly m_Transport As BacnetIpUdpProtocolTransport
        Private ReadOnly m_TimeoutMs As Integer
        Private ReadOnly m_Retries As Integer

        ''' <summary>A confirmed request waiting for its answer, by invoke id.</summary>
        Private NotInheritable Class Pending
            Public Service As BacnetConfirmedServices
            Public ReadOnly Done As New TaskCompletionSource(Of ArraySegment(Of Byte))(TaskCreationOptions.RunContinuationsAsynchronously)
        End Class
        Private ReadOnly m_Pending As New ConcurrentDictionary(Of Byte, Pending)

        Public Event OnIam As IamHandler
        Public Event OnCOVNotification As COVNotificationHandler
        Public Event OnSimpleAck As SimpleAckHandler
        Public Event OnComplexAck As ComplexAckHandler
        Public Event OnError As ErrorHandler
        Public Event OnAbort As AbortHandler
        Public Event OnReject As RejectHandler
        Public Event OnSegment As SegmentHandler

        ''' <summary>
        ''' Only the UDP/IP transport is accepted here. The library's constructor accepts any
        ''' IBacnetTransport, such as MS/TP or Ethernet.
        ''' </summary>
        Public Sub New(transport As BacnetIpUdpProtocolTransport, Optional timeout As Integer = 1000, Optional retries As Integer = 3)
            m_Transport = transport
            m_TimeoutMs = Math.Max(1, timeout)
            m_Retries = Math.Max(1, retries)
            AddHandler m_Transport.MessageReceived, AddressOf OnMessage
        End Sub

        Public Sub Start()
            m_Transport.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler m_Transport.MessageReceived, AddressOf OnMessage
            m_Transport.Dispose()
            For Each key In m_Pending.Keys
                Dim p As Pending = Nothing
                If m_Pending.TryRemove(key, p) Then p.Done.TrySetException(New ObjectDisposedException(NameOf(BacnetClient)))
            Next
        End Sub

#Region "Network layer"

        ''' <summary>NPDU header: version 1, control, and the destination of a routed device.</summary>
        Private Shared Function Npdu(destination As BacnetAddress, expectingReply As Boolean, apdu As Byte()) As Byte()
            Dim b As New List(Of Byte) From {1}
            Dim routed = If(destination Is Nothing, Nothing, destination.RoutedSource)
            Dim control As Byte = If(expectingReply, CByte(4), CByte(0))
            If routed IsNot Nothing Then control = control Or CByte(&H20)
            b.Add(control)
            If routed IsNot Nothing Then
                b.Add(CByte(routed.net >> 8)) : b.Add(CByte(routed.net And &HFF))
                Dim mac = If(routed.adr, New Byte() {})
                b.Add(CByte(mac.Length)) : b.AddRange(mac)
                b.Add(255) ' hop count
            End If
            b.AddRange(apdu)
            Return b.ToArray()
        End Function

        ''' <summary>A global broadcast NPDU (DNET 0xFFFF) is not needed: a local broadcast reaches the BBMD's network.</summary>
        Private Sub Send(destination As BacnetAddress, expectingReply As Boolean, apdu As Byte())
            m_Transport.SendUnicast(Npdu(destination, expectingReply, apdu), destination)
        End Sub

        Private Sub OnMessage(buffer As Byte(), offset As Integer, length As Integer, source As BacnetAddress)
            If length < 2 OrElse buffer(offset) <> 1 Then Return
            Dim control As Byte = buffer(offset + 1)
            Dim p As Integer = offset + 2
            If (control And &H80) <> 0 Then Return ' network layer message
            If (control And &H20) <> 0 Then
                Dim dlen As Integer = buffer(p + 2)
                p += 3 + dlen
            End If
            If (control And &H8) <> 0 Then
                Dim snet As UShort = CUShort((CInt(buffer(p)) << 8) Or buffer(p + 1))
                Dim slen As Integer = buffer(p + 2)
                Dim sadr(slen - 1) As Byte
                Array.Copy(buffer, p + 3, sadr, 0, slen)
                source.RoutedSource = New BacnetAddress(BacnetAddressTypes.None, snet, sadr)
                p += 3 + slen
            End If
            If (control And &H20) <> 0 Then p += 1 ' hop count
            Dim apduLength As Integer = offset + length - p
            If apduLength < 1 Then Return
            OnApdu(buffer, p, apduLength, source)
        End Sub

#End Region

#Region "Application layer: receive"

        Private Sub OnApdu(b As Byte(), offset As Integer, length As Integer, adr As BacnetAddress)
            Dim pduType = CType(b(offset) And BacnetPduTypes.PDU_TYPE_MASK, BacnetPduTypes)
            Dim flags = CType(b(offset), BacnetPduTypes)
            Select Case pduType
                Case BacnetPduTypes.PDU_TYPE_UNCONFIRMED_SERVICE_REQUEST
                    OnUnconfirmed(CType(b(offset + 1), BacnetUnconfirmedServices), New ApduDecoder(b, offset + 2, length - 2), adr)
                Case BacnetPduTypes.PDU_TYPE_CONFIRMED_SERVICE_REQUEST
                    If (b(offset) And BacnetPduTypes.SEGMENTED_MESSAGE) <> 0 Then Return ' segmented requests are not taken
                    Dim maxSegments = CType(b(offset + 1) And &H70, BacnetMaxSegments)
                    Dim invokeId As Byte = b(offset + 2)
                    Dim service = CType(b(offset + 3), BacnetConfirmedServices)
                    ' Any other confirmed service is dropped with no event and no reply. The
                    ' library instead raises request events, such as OnReadPropertyRequest, for
                    ' the application to answer.
                    If service = BacnetConfirmedServices.SERVICE_CONFIRMED_COV_NOTIFICATION Then
                        OnCov(New ApduDecoder(b, offset + 4, length - 4), adr, invokeId, True, maxSegments)
                    End If
                Case BacnetPduTypes.PDU_TYPE_SIMPLE_ACK
                    Dim invokeId As Byte = b(offset + 1)
                    Dim service = CType(b(offset + 2), BacnetConfirmedServices)
                    RaiseEvent OnSimpleAck(Me, adr, flags, service, invokeId, b, offset + 3, length - 3)
                    Complete(invokeId, service, New ArraySegment(Of Byte)(b, offset + 3, 0))
                Case BacnetPduTypes.PDU_TYPE_COMPLEX_ACK
                    Dim invokeId As Byte = b(offset + 1)
                    ' Here one OnSegment is raised and the waiting request fails at once instead
                    ' of timing out. The library acknowledges each segment and completes the
                    ' request with the reassembled answer.
                    If (b(offset) And BacnetPduTypes.SEGMENTED_MESSAGE) <> 0 Then
                        Dim sequence As Byte = b(offset + 2)
                        Dim service = CType(b(offset + 4), BacnetConfirmedServices)
                        RaiseEvent OnSegment(Me, adr, flags, service, invokeId, BacnetMaxSegments.MAX_SEG0, m_Transport.MaxAdpuLength, sequence, b, offset + 5, length - 5)
                        Fail(invokeId, New BacnetServiceException("the device sent a segmented answer, which was not asked for"))
                    Else
                        Dim service = CType(b(offset + 2), BacnetConfirmedServices)
                        RaiseEvent OnComplexAck(Me, adr, flags, service, invokeId, b, offset + 3, length - 3)
                        ' The answer is copied: the transport reuses its receive buffer.
                        Dim copy(length - 4) As Byte
                        Array.Copy(b, offset + 3, copy, 0, length - 3)
                        Complete(invokeId, service, New ArraySegment(Of Byte)(copy))
                    End If
                Case BacnetPduTypes.PDU_TYPE_ERROR
                    Dim invokeId As Byte = b(offset + 1)
                    Dim service = CType(b(offset + 2), BacnetConfirmedServices)
                    Dim e As BacnetError
                    Try
                        e = New ApduDecoder(b, offset + 3, length - 3).ErrorValue()
                    Catch
                        e = New BacnetError(BacnetErrorClasses.ERROR_CLASS_DEVICE, BacnetErrorCodes.ERROR_CODE_OTHER)
                    End Try
                    RaiseEvent OnError(Me, adr, flags, service, invokeId, e.error_class, e.error_code, b, offset + 3, length - 3)
                    Fail(invokeId, New BacnetServiceException("Error from device: " & e.error_class.ToString() & " - " & e.error_code.ToString()))
                Case BacnetPduTypes.PDU_TYPE_REJECT
                    Dim invokeId As Byte = b(offset + 1)
                    Dim reason = CType(CInt(b(offset + 2)), BacnetRejectReason)
                    RaiseEvent OnReject(Me, adr, flags, invokeId, reason, b, offset + 3, length - 3)
                    Fail(invokeId, New BacnetServiceException("Reject from device: " & reason.ToString()))
                Case BacnetPduTypes.PDU_TYPE_ABORT
                    Dim invokeId As Byte = b(offset + 1)
                    Dim reason = CType(CInt(b(offset + 2)), BacnetAbortReason)
                    RaiseEvent OnAbort(Me, adr, flags, invokeId, reason, b, offset + 3, length - 3)
                    Fail(invokeId, New BacnetServiceException("Abort from device: " & reason.ToString()))
            End Select
        End Sub

        Private Sub Complete(invokeId As Byte, service As BacnetConfirmedServices, data As ArraySegment(Of Byte))
            Dim p As Pending = Nothing
            If m_Pending.TryGetValue(invokeId, p) AndAlso p.Service = service AndAlso m_Pending.TryRemove(invokeId, p) Then p.Done.TrySetResult(data)
        End Sub

        Private Sub Fail(invokeId As Byte, ex As Exception)
            Dim p As Pending = Nothing
            If m_Pending.TryRemove(invokeId, p) Then p.Done.TrySetException(ex)
        End Sub

        Private Sub OnUnconfirmed(service As BacnetUnconfirmedServices, d As ApduDecoder, adr As BacnetAddress)
            ' Only I-Am and COV notifications are read here. Who-Is, Who-Has, I-Have and the other
            ' unconfirmed services raise nothing, unlike the library, which has OnWhoIs, OnWhoHas
            ' and OnIhave events for them.
            Select Case service
                Case BacnetUnconfirmedServices.SERVICE_UNCONFIRMED_I_AM
                    Dim device = d.AppValue()
                    Dim maxApdu = d.AppValue()
                    Dim segmentation = d.AppValue()
                    Dim vendor = d.AppValue()
                    Dim id = DirectCast(device.Value, BacnetObjectId)
                    If id.Type <> BacnetObjectTypes.OBJECT_DEVICE Then Return
                    RaiseEvent OnIam(Me, adr, id.Instance, Convert.ToUInt32(maxApdu.Value), CType(CInt(Convert.ToUInt32(segmentation.Value)), BacnetSegmentations), CUShort(Convert.ToUInt32(vendor.Value)))
                Case BacnetUnconfirmedServices.SERVICE_UNCONFIRMED_COV_NOTIFICATION
                    OnCov(d, adr, 0, False, BacnetMaxSegments.MAX_SEG0)
            End Select
        End Sub

        Private Sub OnCov(d As ApduDecoder, adr As BacnetAddress, invokeId As Byte, confirmed As Boolean, maxSegments As BacnetMaxSegments)
            Dim subscriber = CUInt(d.ContextUnsigned(0))
            Dim device = d.ContextObjectId(1)
            Dim monitored = d.ContextObjectId(2)
            Dim remaining = CUInt(d.ContextUnsigned(3))
            d.Expect(4, True, False)
            Dim values = d.PropertyValues(4)
            RaiseEvent OnCOVNotification(Me, adr, invokeId, subscriber, device, monitored, remaining, confirmed, values, maxSegments)
        End Sub

#End Region

#Region "Application layer: send"

        ''' <summary>Header of a confirmed request (no segmentation, max APDU of the transport).</summary>
        Private Function ConfirmedHeader(invokeId As Byte, service As BacnetConfirmedServices) As ApduEncoder
            Dim e As New ApduEncoder()
            e.Add(CByte(BacnetPduTypes.PDU_TYPE_CONFIRMED_SERVICE_REQUEST), CByte(m_Transport.MaxAdpuLength), invokeId, CByte(service))
            Return e
        End Function

        ''' <summary>Sends a confirmed request and waits for its answer; the ComplexACK service data, or an empty segment for a SimpleACK.</summary>
        Private Async Function RequestAsync(adr As BacnetAddress, invokeId As Byte, service As BacnetConfirmedServices, apdu As Byte(), ct As CancellationToken) As Task(Of ArraySegment(Of Byte))
            If adr Is Nothing Then Throw New ArgumentNullException(NameOf(adr))
            Dim p As New Pending With {.Service = service}
            ' The invoke id is used exactly as given, including 0. The library replaces an id of 0
            ' with the next value of its own counter.
            m_Pending(invokeId) = p
            Try
                For attempt As Integer = 1 To m_Retries
                    Send(adr, True, apdu)
                    Using wait = CancellationTokenSource.CreateLinkedTokenSource(ct)
                        Dim finished = Await Task.WhenAny(p.Done.Task, Task.Delay(m_TimeoutMs, wait.Token)).ConfigureAwait(False)
                        wait.Cancel()
                        If finished Is p.Done.Task Then Return Await p.Done.Task.ConfigureAwait(False)
                    End Using
                    ct.ThrowIfCancellationRequested()
                Next
                Throw New TimeoutException("BACnet " & service.ToString() & " to " & adr.ToString() & ": no answer (timeout)")
            Finally
                m_Pending.TryRemove(New KeyValuePair(Of Byte, Pending)(invokeId, p))
            End Try
        End Function

        Private Shared Sub PropertyAndIndex(e As ApduEncoder, propertyId As UInteger, arrayIndex As UInteger, propertyTag As Integer)
            e.ContextUnsigned(propertyTag, propertyId)
            If arrayIndex <> UInteger.MaxValue Then e.ContextUnsigned(propertyTag + 1, arrayIndex)
        End Sub

        Public Async Function ReadPropertyAsync(adr As BacnetAddress, objectId As BacnetObjectId, propertyId As BacnetPropertyIds, invokeId As Byte, Optional arrayIndex As UInteger = UInteger.MaxValue, Optional ct As CancellationToken = Nothing) As Task(Of IList(Of BacnetValue))
            Dim e = ConfirmedHeader(invokeId, BacnetConfirmedServices.SERVICE_CONFIRMED_READ_PROPERTY)
            e.ContextObjectId(0, objectId)
            PropertyAndIndex(e, CUInt(propertyId), arrayIndex, 1)
            Dim answer = Await RequestAsync(adr, invokeId, BacnetConfirmedServices.SERVICE_CONFIRMED_READ_PROPERTY, e.ToArray(), ct).ConfigureAwait(False)
            Dim d As New ApduDecoder(answer.Array, answer.Offset, answer.Count)
            d.ContextObjectId(0)
            Dim prop = CUInt(d.ContextUnsigned(1))
            If d.IsContext(2) Then d.ContextUnsigned(2)
            d.Expect(3, True, False)
            Return d.ValuesUntilClosing(3, prop)
        End Function

        Public Async Function ReadPropertyMultipleAsync(adr As BacnetAddress, properties As IList(Of BacnetReadAccessSpecification), invokeId As Byte, Optional ct As CancellationToken = Nothing) As Task(Of IList(Of BacnetReadAccessResult))
            Dim e = ConfirmedHeader(invokeId, BacnetConfirmedServices.SERVICE_CONFIRMED_READ_PROP_MULTIPLE)
            For Each spec In properties
                e.ContextObjectId(0, spec.objectIdentifier)
                e.Opening(1)
                For Each pr In spec.propertyReferences
                    PropertyAndIndex(e, pr.propertyIdentifier, pr.propertyArrayIndex, 0)
                Next
                e.Closing(1)
            Next
            Dim answer = Await RequestAsync(adr, invokeId, BacnetConfirmedServices.SERVICE_CONFIRMED_READ_PROP_MULTIPLE, e.ToArray(), ct).ConfigureAwait(False)
            Dim d As New ApduDecoder(answer.Array, answer.Offset, answer.Count)
            Dim results As New List(Of BacnetReadAccessResult)
            While Not d.AtEnd
                Dim id = d.ContextObjectId(0)
                d.Expect(1, True, False)
                Dim values As New List(Of BacnetPropertyValue)
                While Not d.IsContext(1, closing:=True)
                    Dim pv As New BacnetPropertyValue()
                    pv.property.propertyIdentifier = CUInt(d.ContextUnsigned(2))
                    pv.property.propertyArrayIndex = If(d.IsContext(3), CUInt(d.ContextUnsigned(3)), UInteger.MaxValue)
                    If d.IsContext(4, opening:=True) Then
                        d.ReadTag()
                        pv.value = d.ValuesUntilClosing(4, pv.property.propertyIdentifier)
                    Else
                        ' [5] propertyAccessError
                        d.Expect(5, True, False)
                        Dim err = d.ErrorValue()
                        d.Expect(5, False, True)
                        pv.value = New List(Of BacnetValue) From {New BacnetValue(BacnetApplicationTags.BACNET_APPLICATION_TAG_ERROR, err)}
                    End If
                    values.Add(pv)
                End While
                d.ReadTag()
                results.Add(New BacnetReadAccessResult(id, values))
            End While
            Return results
        End Function

        Public Async Function WritePropertyAsync(adr As BacnetAddress, objectId As BacnetObjectId, propertyId As BacnetPropertyIds, values As IEnumerable(Of BacnetValue), invokeId As Byte, Optional priority As Byte? = Nothing, Optional arrayIndex As UInteger = UInteger.MaxValue, Optional ct As CancellationToken = Nothing) As Task
            Dim e = ConfirmedHeader(invokeId, BacnetConfirmedServices.SERVICE_CONFIRMED_WRITE_PROPERTY)
            e.ContextObjectId(0, objectId)
            PropertyAndIndex(e, CUInt(propertyId), arrayIndex, 1)
            e.Opening(3)
            For Each v In values
                e.AppValue(v)
            Next
            e.Closing(3)
            If priority.HasValue Then e.ContextUnsigned(4, priority.Value)
            Await RequestAsync(adr, invokeId, BacnetConfirmedServices.SERVICE_CONFIRMED_WRITE_PROPERTY, e.ToArray(), ct).ConfigureAwait(False)
        End Function

        Public Async Function SubscribeCOVAsync(adr As BacnetAddress, objectId As BacnetObjectId, subscribeId As UInteger, cancel As Boolean, issueConfirmedNotifications As Boolean, lifetime As UInteger, invokeId As Byte, Optional ct As CancellationToken = Nothing) As Task
            Dim e = ConfirmedHeader(invokeId, BacnetConfirmedServices.SERVICE_CONFIRMED_SUBSCRIBE_COV)
            e.ContextUnsigned(0, subscribeId)
            e.ContextObjectId(1, objectId)
            If Not cancel Then
                e.ContextBoolean(2, issueConfirmedNotifications)
                e.ContextUnsigned(3, lifetime)
            End If
            Await RequestAsync(adr, invokeId, BacnetConfirmedServices.SERVICE_CONFIRMED_SUBSCRIBE_COV, e.ToArray(), ct).ConfigureAwait(False)
        End Function

        ''' <summary>Acknowledges a confirmed request (a confirmed COV notification).</summary>
        Public Sub SimpleAckResponse(adr As BacnetAddress, service As BacnetConfirmedServices, invokeId As Byte)
            Send(adr, False, New Byte() {CByte(BacnetPduTypes.PDU_TYPE_SIMPLE_ACK), invokeId, CByte(service)})
        End Sub

        Private Shared Function WhoIsApdu(lowLimit As Integer, highLimit As Integer) As Byte()
            Dim e As New ApduEncoder()
            e.Add(CByte(BacnetPduTypes.PDU_TYPE_UNCONFIRMED_SERVICE_REQUEST), CByte(BacnetUnconfirmedServices.SERVICE_UNCONFIRMED_WHO_IS))
            If lowLimit >= 0 AndAlso highLimit >= 0 Then
                e.ContextUnsigned(0, CULng(lowLimit))
                e.ContextUnsigned(1, CULng(highLimit))
            End If
            Return e.ToArray()
        End Function

        ''' <summary>Who-Is, broadcast (receiver Nothing) or to one address; limits below 0 ask every device.</summary>
        Public Sub WhoIs(Optional lowLimit As Integer = -1, Optional highLimit As Integer = -1, Optional receiver As BacnetAddress = Nothing, Optional source As BacnetAddress = Nothing)
            ' The source argument is ignored here. The library writes it into the NPDU as the
            ' source address.
            Dim apdu = WhoIsApdu(lowLimit, highLimit)
            If receiver Is Nothing Then
                m_Transport.SendBroadcast(Npdu(Nothing, False, apdu))
            Else
                Send(receiver, False, apdu)
            End If
        End Sub

        ''' <summary>Who-Is broadcast on a remote network through its BBMD (Distribute-Broadcast-To-Network).</summary>
        Public Sub RemoteWhoIs(bbmdIp As String, port As Integer, Optional lowLimit As Integer = -1, Optional highLimit As Integer = -1, Optional source As BacnetAddress = Nothing)
            ' As in WhoIs, source is ignored here; the library encodes it into the NPDU.
            m_Transport.SendDistributeBroadcast(Npdu(Nothing, False, WhoIsApdu(lowLimit, highLimit)), New IPEndPoint(IPAddress.Parse(bbmdIp), port))
        End Sub

        ''' <summary>Registers this endpoint as a foreign device with a BBMD; later broadcasts go through it.</summary>
        Public Sub RegisterAsForeignDevice(bbmdIp As String, ttl As Short, Optional port As Integer = BacnetIpUdpProtocolTransport.DefaultPort)
            Dim ep As New IPEndPoint(IPAddress.Parse(bbmdIp), port)
            m_Transport.SendRegisterForeignDevice(ep, ttl)
            m_Transport.ForeignBbmd = ep
        End Sub

#End Region

    End Class

End Namespace
