Imports System.Globalization
Imports System.IO.BACnet
Imports System.Net.Sockets
Imports System.Collections.Concurrent
Imports ZalreZo.BACnetDriver

Namespace BACnetDriver

#Region "BACnetValueDispatcher.vb"
    ''' <summary>
    ''' Queues values read on the BACnet reader thread and delivers them to the
    ''' registered tags when Pump is called.
    ''' </summary>
    Public NotInheritable Class BACnetValueDispatcher

        ' Property ids of PresentValue and of the status records that accompany a
        ' COV notification. The good/bad decision combines both status properties
        ' from their last seen values.
        Private Const PropPresentValue As UInteger = 85UI
        Private Const PropStatusFlags As UInteger = 111UI
        Private Const PropReliability As UInteger = 103UI
        Private Const StatusFlagFault As Byte = 1          ' StatusFlags bit 1 = Fault

        ''' <summary>True for the Status Flags and Reliability properties.</summary>
        Public Shared Function IsStatusProperty(propertyId As UInteger) As Boolean
            Return propertyId = PropStatusFlags OrElse propertyId = PropReliability
        End Function

        Private NotInheritable Class Registration
            Public Address As BACnetTagAddress
            Public FullTagPath As String
            Public TargetType As BACnetTargetType
            Public Callback As BACnetValueCallback
            Public Failed As Boolean           ' set after one delivery error; the tag stops until reconfigured
            Public LastReason As String = ""   ' most recent bad reason actually logged; "" after a good read
        End Class

        ''' <summary>Per-object status accumulated from status records.</summary>
        Private NotInheritable Class ObjectStatus
            Public Fault As Boolean      ' StatusFlags.Fault
            Public Reliability As UInteger  ' 0 = no fault; any other value = some error
        End Class

        Private Structure Pending
            Public Key As String
            Public Values As IList(Of BacnetValue)
            ''' <summary>
            ''' Empty when Values is set; may also be empty for a bad entry, which then logs
            ''' nothing.
            ''' </summary>
            Public Reason As String          ' set when Values Is Nothing
            Public TimeStamp As Date
        End Structure

        Private ReadOnly m_DriverName As String
        Private ReadOnly m_Log As Action(Of String)
        Private ReadOnly m_Lock As New Object
        ''' <summary>
        ''' Keys compare ordinally; keys differing only in case are distinct.
        ''' </summary>
        Private ReadOnly m_ByKey As New Dictionary(Of String, List(Of Registration))(StringComparer.Ordinal)
        Private ReadOnly m_LastTag As New Dictionary(Of String, BacnetApplicationTags)(StringComparer.Ordinal)
        Private ReadOnly m_Queue As New ConcurrentQueue(Of Pending)
        Private ReadOnly m_ObjectStatus As New Dictionary(Of String, ObjectStatus)(StringComparer.Ordinal)

        Public Sub New(driverName As String, log As Action(Of String))
            m_DriverName = If(driverName, "")
            ' A missing logger is replaced by a no-op, so Log never has to test for Nothing.
            m_Log = If(log, New Action(Of String)(AddressOf Ignore))
        End Sub

        Private Shared Sub Ignore(message As String)
        End Sub

        Public Sub Register(address As BACnetTagAddress, fullTagPath As String, targetType As BACnetTargetType, callback As BACnetValueCallback)
            If address Is Nothing OrElse callback Is Nothing Then Return
            SyncLock m_Lock
                Dim regs As List(Of Registration) = Nothing
                ' Several registrations may share a key; each receives every value for it.
                If Not m_ByKey.TryGetValue(address.Key, regs) Then
                    regs = New List(Of Registration)
                    m_ByKey(address.Key) = regs
                End If
                regs.Add(New Registration With {
                    .Address = address, .FullTagPath = If(fullTagPath, ""),
                    .TargetType = targetType, .Callback = callback
                })
            End SyncLock
        End Sub

        Public Sub Clear()
            SyncLock m_Lock
                m_ByKey.Clear()
                m_ObjectStatus.Clear()
                ' Pending entries are discarded too, so values queued for the old registrations
                ' aren't delivered after Clear.
                Dim dummy As Pending
                While m_Queue.TryDequeue(dummy)
                End While
            End SyncLock
        End Sub

        Public ReadOnly Property Keys As IReadOnlyCollection(Of String)
            Get
                SyncLock m_Lock
                    ' A copy is returned so callers can enumerate without holding the lock.
                    Return New List(Of String)(m_ByKey.Keys)
                End SyncLock
            End Get
        End Property

        Public Function HasRegistration(key As String) As Boolean
            If key Is Nothing Then Return False
            SyncLock m_Lock
                Dim regs As List(Of Registration) = Nothing
                Return m_ByKey.TryGetValue(key, regs) AndAlso regs.Count > 0
            End SyncLock
        End Function

        ''' <summary>All registered keys that live on the given device.</summary>
        Public Function KeysForDevice(deviceInstance As UInteger) As List(Of String)
            Dim result As New List(Of String)
            SyncLock m_Lock
                For Each pair As KeyValuePair(Of String, List(Of Registration)) In m_ByKey
                    ' Registrations under one key share its address, so the first one decides the
                    ' device.
                    If pair.Value.Count > 0 AndAlso pair.Value(0).Address.DeviceInstance = deviceInstance Then
                        result.Add(pair.Key)
                    End If
                Next
            End SyncLock
            Return result
        End Function

        ''' <summary>Called on the reader thread with the values read for a key.</summary>
        Public Sub Enqueue(key As String, values As IList(Of BacnetValue), timeStamp As Date)
            ' A Nothing list becomes a bad entry with a fixed reason, so Pump can treat Values Is
            ' Nothing as "bad".
            If values Is Nothing Then
                EnqueueBad(key, timeStamp, "device returned no value")
                Return
            End If
            m_Queue.Enqueue(New Pending With {.Key = key, .Values = values, .Reason = "", .TimeStamp = timeStamp})
        End Sub

        ''' <summary>Called on the reader thread when the read failed.</summary>
        Public Sub EnqueueBad(key As String, timeStamp As Date, reason As String)
            m_Queue.Enqueue(New Pending With {.Key = key, .Values = Nothing, .Reason = If(reason, ""), .TimeStamp = timeStamp})
        End Sub

        ''' <summary>Marks every value registered on the device bad.</summary>
        Public Sub EnqueueBadForDevice(deviceInstance As UInteger, timeStamp As Date, reason As String)
            ' KeysForDevice returns a copy taken under the lock, so enqueuing here holds no lock.
            For Each key As String In KeysForDevice(deviceInstance)
                EnqueueBad(key, timeStamp, reason)
            Next
        End Sub

        ''' <summary>Last application tag of a non-error value delivered for a key.</summary>
        Public Function LastApplicationTag(key As String) As BacnetApplicationTags?
            If key Is Nothing Then Return Nothing
            SyncLock m_Lock
                Dim tag As BacnetApplicationTags
                If m_LastTag.TryGetValue(key, tag) Then Return tag
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>Drains the queue: converts and pushes every value into its registered tags. Returns the number of value updates delivered.</summary>
        Public Function Pump() As Integer
            Dim delivered As Integer = 0
            Dim pending As Pending
            ' Values enqueued while the loop runs are handled in the same call; the loop stops
            ' only when the queue is empty.
            While m_Queue.TryDequeue(pending)
                ' Entries without a key are dropped without delivery or log.
                If pending.Key Is Nothing Then Continue While
                Dim regs As Registration() = Nothing
                Dim presentValueReason As String = ""        ' status verdict for the whole object
                SyncLock m_Lock
                    Dim piList As List(Of Registration) = Nothing
                    ' Registrations are copied under the lock so callbacks run outside it;
                    ' Register or Clear during a Pump leaves the current delivery unchanged.
                    If m_ByKey.TryGetValue(pending.Key, piList) Then regs = piList.ToArray()
                    ' A non-error value remembers the key's last application tag.
                    Dim dummyReason As String = ""
                    ' Tag 0 and error values never replace the remembered tag, so a later null or
                    ' error read keeps the last real type.
                    If pending.Values IsNot Nothing AndAlso pending.Values.Count > 0 AndAlso
                       Not BACnetValueConverter.IsErrorValue(pending.Values(0), dummyReason) AndAlso
                       pending.Values(0).Tag <> CType(0, BacnetApplicationTags) Then
                        m_LastTag(pending.Key) = pending.Values(0).Tag
                    End If
                    ' Status Flags and Reliability records update the object's
                    ' status; a PresentValue takes its verdict from that status.
                    Dim objectKey As String = Nothing
                    Dim propertyId As UInteger
                    ' Keys with other than five colon parts skip status handling, e.g.
                    ' "1:2:3:85:4" gives object key "1:2:3" and property 85; NumberStyles.None
                    ' rejects signs and spaces.
                    If SplitKey(pending.Key, objectKey, propertyId) Then
                        If IsStatusProperty(propertyId) Then
                            ' A failed status read leaves the last known status in place.
                            If pending.Values IsNot Nothing Then
                                UpdateStatus(objectKey, propertyId, pending.Values)
                            End If
                        ElseIf propertyId = PropPresentValue AndAlso regs IsNot Nothing Then
                            ' The verdict comes from status records dequeued before this value; a
                            ' status record queued later affects only later values.
                            presentValueReason = StatusReasonOf(objectKey)
                        End If
                    End If
                End SyncLock
                If regs Is Nothing Then Continue While
                For Each reg As Registration In regs
                    ' A failed registration stays skipped until Clear and a new Register.
                    If reg.Failed Then Continue For
                    Dim value As Object = Nothing
                    Dim appTag As Integer = -1
                    Dim good As Boolean = False
                    ' A bad entry is delivered with a Nothing value, tag -1 and good = False.
                    Dim reason As String = pending.Reason
                    If pending.Values IsNot Nothing Then
                        Dim result As BACnetConversionResult = BACnetValueConverter.ToOasValue(pending.Values, reg.TargetType)
                        value = result.Value
                        appTag = result.ApplicationTag
                        good = result.Good
                        reason = result.Reason
                        ' a good value from a faulted object is applied bad
                        If good AndAlso presentValueReason <> "" Then
                            good = False
                            reason = presentValueReason
                        End If
                    End If
                    If good Then
                        ' a good read clears the tag's last reported bad reason so a
                        ' later bad read of the same reason is logged again
                        reg.LastReason = ""
                    Else
                        ' log only the FIRST occurrence of a given reason until the
                        ' value turns good
                        If reason <> "" AndAlso reason <> reg.LastReason Then
                            reg.LastReason = reason
                            Log(m_DriverName & " " & reg.FullTagPath & " (" & pending.Key & "): " & reason)
                        End If
                    End If
                    Try
                        ' Callback arguments are, in order: driver name, key, value, application
                        ' tag.
                        reg.Callback.Invoke(New Object() {m_DriverName, pending.Key, value, appTag}, pending.TimeStamp, good)
                        delivered += 1
                    Catch ex As Exception
                        ' delivery failed: pull the tag off the delivery path and log it
                        reg.Failed = True
                        Log(m_DriverName & " " & reg.FullTagPath & " (" & pending.Key & "): value delivery failed, no further values until tags are reconfigured: " & ex.Message)
                    End Try
                Next
            End While
            Return delivered
        End Function

        ''' <summary>Splits a property key into the property-less object key and the PropertyId.</summary>
        Private Shared Function SplitKey(key As String, ByRef objectKey As String, ByRef propertyId As UInteger) As Boolean
            Dim parts = key.Split(":"c)
            If parts.Length <> 5 Then Return False
            If Not UInteger.TryParse(parts(3), NumberStyles.None, CultureInfo.InvariantCulture, propertyId) Then Return False
            objectKey = parts(0) & ":" & parts(1) & ":" & parts(2)
            Return True
        End Function

        ''' <summary>Folds one status record into the object's Status Flags / Reliability bookkeeping.</summary>
        Private Sub UpdateStatus(objectKey As String, propertyId As UInteger, values As IList(Of BacnetValue))
            Dim status As ObjectStatus = Nothing
            If Not m_ObjectStatus.TryGetValue(objectKey, status) Then
                status = New ObjectStatus()
                m_ObjectStatus(objectKey) = status
            End If
            Dim v As Object = If(values.Count > 0, values(0).Value, Nothing)
            If propertyId = PropStatusFlags Then
                ' Reset before parsing so that a malformed or wrongly tagged Status Flags record
                ' clears an earlier fault.
                status.Fault = False
                If values.Count > 0 AndAlso values(0).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_BIT_STRING AndAlso TypeOf v Is BacnetBitString Then
                    Dim bs As BacnetBitString = DirectCast(v, BacnetBitString)
                    ' Fault is StatusFlags bit 1, so the bit string must carry at least two bits;
                    ' a shorter one leaves Fault false instead of reading past the used bits.
                    status.Fault = bs.bits_used > StatusFlagFault AndAlso bs.GetBit(StatusFlagFault)
                End If
            Else
                ' Same reset for Reliability: a record that isn't an enumerated value counts as no
                ' fault.
                status.Reliability = 0UI
                If values.Count > 0 AndAlso values(0).Tag = BacnetApplicationTags.BACNET_APPLICATION_TAG_ENUMERATED AndAlso v IsNot Nothing Then
                    Try
                        status.Reliability = Convert.ToUInt32(v, CultureInfo.InvariantCulture)
                    Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is FormatException
                        status.Reliability = 0UI
                    End Try
                End If
            End If
        End Sub

        ''' <summary>Reason for treating a PresentValue of the object as bad: non-empty when its accumulated status reports a fault, otherwise empty.</summary>
        Private Function StatusReasonOf(objectKey As String) As String
            Dim status As ObjectStatus = Nothing
            If Not m_ObjectStatus.TryGetValue(objectKey, status) Then Return ""
            ' Reliability is checked before Status Flags, so when both report a fault the
            ' Reliability reason is the one given.
            If status.Reliability <> 0UI Then
                Dim reliability As String = status.Reliability.ToString(CultureInfo.InvariantCulture)
                ' CInt overflows above Integer.MaxValue, so larger codes keep their plain number;
                ' smaller ones print as the enum name, or as the number if undefined.
                If status.Reliability <= Integer.MaxValue Then
                    reliability = CType(CInt(status.Reliability), BacnetReliability).ToString()
                End If
                Return "object reports a fault: Reliability " & reliability
            End If
            If status.Fault Then Return "object reports a fault (Status Flags)"
            Return ""
        End Function

        Private Sub Log(message As String)
            ' Logger exceptions are swallowed so logging can't abort Pump halfway through the
            ' queue.
            Try
                m_Log(message)
            Catch
            End Try
        End Sub

    End Class
#End Region

#Region "BACnetWriteRequest.vb"
    ''' <summary>
    ''' One write handed to the engine.
    ''' </summary>
    Public NotInheritable Class BACnetWriteRequest
        Public Property Address As BACnetTagAddress
        Public Property Value As Object

        Private _Completed As BACnetWriteCompleted
        Public Property Completed As BACnetWriteCompleted
            Get
                Return _Completed
            End Get
            Set(ByVal value As BACnetWriteCompleted)
                _Completed = value
            End Set
        End Property

        Public Property ReleaseAfterSeconds As Double

        ''' <summary>Engine-internal hold key.</summary>
        Friend HoldKey As String
        ''' <summary>Engine-internal hold this write releases.</summary>
        Friend Release As BACnetHold
        ''' <summary>Engine-internal rejection flag.</summary>
        Friend Rejected As Boolean
    End Class

    ''' <summary>Engine-internal priority release hold.</summary>
    Friend NotInheritable Class BACnetHold
        Friend ReadOnly Key As String
        Friend ReadOnly Address As BACnetTagAddress
        Friend DueUtc As Date
        Friend Releasing As Boolean
        Friend Sub New(key As String, address As BACnetTagAddress, dueUtc As Date)
            Me.Key = key
            Me.Address = address
            Me.DueUtc = dueUtc
        End Sub
    End Class
#End Region
End Namespace
