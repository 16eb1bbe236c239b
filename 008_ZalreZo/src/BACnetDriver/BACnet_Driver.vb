Imports System.Collections.Concurrent
Imports System.IO.BACnet
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading
Imports BrateRa.ZalreZo

Namespace BACnetDriver
''' <summary>
''' Fixed-range rented-identifier pool for BACnet invoke-ids (clause 23.8).
''' </summary>
Friend NotInheritable Class BACnetInvokeIdPool

    Public Const DefaultQuarantineMs As Integer = 10000

    Private ReadOnly m_Lock As New Object
    Private ReadOnly m_Holders As New Dictionary(Of Byte, Holder)
    Private ReadOnly m_Quarantine As New Dictionary(Of Byte, Quarantined)
    Private ReadOnly m_QuarantineMs As Long
    Private ReadOnly m_ClockMs As Func(Of Long)
    Private ReadOnly m_Delay As Func(Of Integer, CancellationToken, Task)
    Private m_Last As Integer

    Public Sub New(quarantineMs As Integer, clockMs As Func(Of Long), Optional delay As Func(Of Integer, CancellationToken, Task) = Nothing)
        ' Negative values are clamped to 0, which turns quarantine off.
        m_QuarantineMs = Math.Max(0, quarantineMs)
        m_ClockMs = If(clockMs, Function() Environment.TickCount64)
        m_Delay = If(delay, Function(ms As Integer, ct As CancellationToken) Task.Delay(ms, ct))
    End Sub

    ''' <summary>
    ''' Rents a free invoke-id for the given owner. Returns False when all 255
    ''' ids are genuinely held; when only quarantined ids are exhausted it evicts
    ''' the one with the earliest expiry (a bounded degradation).
    ''' </summary>
    Public Function TryTake(owner As Object, address As BacnetAddress, ByRef invokeId As Byte) As Boolean
        invokeId = 0
        SyncLock m_Lock
            Dim nowMs = m_ClockMs.Invoke()
            Dim evictCandidate As Integer = 0
            Dim evictExpiry As Long = Long.MaxValue
            For i As Integer = 1 To 255
                ' Round-robin over 1..255 that never yields 0, so 0 can mean "no id" in both the
                ' eviction sentinel and TakeAsync's result; after 255 comes 1.
                m_Last = If(m_Last >= 255, 1, m_Last + 1)
                Dim candidate As Byte = CByte(m_Last)
                If Not m_Holders.ContainsKey(candidate) Then
                    Dim q As Quarantined = Nothing
                    If m_Quarantine.TryGetValue(candidate, q) Then
                        If q.UntilMs > nowMs Then
                            ' Among still-quarantined ids, remember the one expiring first, but
                            ' never one quarantined for the same device we are asking for, since a
                            ' late reply from that device would be credited to us.
                            If q.UntilMs < evictExpiry AndAlso Not BACnetAddressMatch.SameDevice(q.Address, address) Then
                                evictCandidate = candidate
                                evictExpiry = q.UntilMs
                            End If
                            Continue For
                        End If
                        ' Expired quarantine entries are only purged lazily, when the scan reaches
                        ' them.
                        m_Quarantine.Remove(candidate)
                    End If
                    m_Holders(candidate) = New Holder(owner, address)
                    invokeId = candidate
                    Return True
                End If
            Next
            ' Zero here means every id is held, or every quarantined id belongs to the requesting
            ' device.
            If evictCandidate = 0 Then Return False
            m_Quarantine.Remove(CByte(evictCandidate))
            m_Holders(CByte(evictCandidate)) = New Holder(owner, address)
            invokeId = CByte(evictCandidate)
            Return True
        End SyncLock
    End Function

    ''' <summary>Finds the holder of an in-flight id.</summary>
    Public Function TryGetOwner(invokeId As Byte, ByRef owner As Object) As Boolean
        owner = Nothing
        SyncLock m_Lock
            Dim h As Holder = Nothing
            If Not m_Holders.TryGetValue(invokeId, h) Then Return False
            owner = h.Owner
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' A genuine reply or owner teardown releases the id outright; any other
    ''' release parks it in quarantine so a stale/duplicate reply cannot be
    ''' attributed to its next holder.
    ''' </summary>
    Public Sub Release(invokeId As Byte, owner As Object, answered As Boolean)
        SyncLock m_Lock
            Dim h As Holder = Nothing
            ' Only the current holder may release; a late release by a previous owner of a reused
            ' id is ignored.
            If Not m_Holders.TryGetValue(invokeId, h) OrElse h.Owner IsNot owner Then Return
            m_Holders.Remove(invokeId)
            ' A quarantine time of zero, including a negative value clamped in the constructor,
            ' releases unanswered ids straight away.
            If Not answered AndAlso m_QuarantineMs > 0 Then
                ' Example: released at clock 5000 with the 10000 ms default, the id stays parked
                ' until 15000.
                m_Quarantine(invokeId) = New Quarantined(m_ClockMs.Invoke() + m_QuarantineMs, h.Address)
            End If
        End SyncLock
    End Sub

    Private NotInheritable Class Holder
        Public ReadOnly Owner As Object
        Public ReadOnly Address As BacnetAddress

        Public Sub New(owner As Object, address As BacnetAddress)
            Me.Owner = owner
            Me.Address = address
        End Sub
    End Class

    Private NotInheritable Class Quarantined
        Public ReadOnly UntilMs As Long
        Public ReadOnly Address As BacnetAddress

        Public Sub New(untilMs As Long, address As BacnetAddress)
            Me.UntilMs = untilMs
            Me.Address = address
        End Sub
    End Class

    ''' <summary>How often the exhaustion wait re-polls for a freed or evictable id.</summary>
    Public Const WaitPollMs As Integer = 10

    ''' <summary>
    ''' Waits up to waitMs for an invoke-id. The demand is time-boxed and
    ''' re-checked on every poll regardless of the clock, so a clock that never
    ''' advances or a free deadline (waitMs 0) can never spin the call-site.
    ''' </summary>
    Public Async Function TakeAsync(owner As Object, address As BacnetAddress, waitMs As Integer, ct As CancellationToken) As Task(Of Byte)
        Dim id As Byte
        If TryTake(owner, address, id) Then Return id
        Dim deadlineMs = m_ClockMs.Invoke() + Math.Max(0, waitMs)
        Do
            Dim remaining = deadlineMs - m_ClockMs.Invoke()
            ' A result of 0 always means failure, because TryTake never hands out id 0.
            If remaining <= 0 OrElse ct.IsCancellationRequested Then Return 0
            Try
                ' Sleeps for at most WaitPollMs; for example, with 3 ms left it waits 3 ms, not
                ' 10.
                Await m_Delay.Invoke(CInt(Math.Min(remaining, WaitPollMs)), ct).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                Return 0
            End Try
            If TryTake(owner, address, id) Then Return id
        Loop
    End Function

End Class

''' <summary>
''' Raised when no local interface address is given and the machine has several.
''' </summary>
Public NotInheritable Class BACnetLocalAddressRequiredException
    Inherits InvalidOperationException

    Public Const PlainMessage As String = "Local IP Address is empty and this computer has several IPv4 interfaces (virtual adapters such as Hyper-V, WSL, Docker or VPN count). Enter the address of the interface on the BACnet network."

    Public Sub New(inner As Exception)
        MyBase.New(PlainMessage, inner)
    End Sub
End Class
End Namespace
