Imports System.Collections.Generic
Imports System.IO.BACnet
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace BACnetDriver

''' <summary>
''' Keeps track of the BACnet address for each device instance on the network.
''' 
''' Addresses are learned from incoming I-Am messages and are cached for a limited time; when the
''' cached address has expired, a Who-Is for that device is broadcast again. Successful and failed
''' messages to a device are recorded: after BadMessagesToOffline failed messages in a row the device
''' is considered offline. For an offline device a retry is allowed once the retry period has passed
''' (a Who-Is is then sent as well), or right away when the device announces itself from a new address.
''' A successful message marks the device online again.
''' </summary>
''' 
Public NotInheritable Class BACnetAddressResolver

    ''' <summary>
    ''' The maximum number of different addresses per device which are kept as Seen. These are the last
    ''' addresses from which the device instance answered with an I-Am.
    ''' </summary>
    Public Const MaxAddressesKept As Integer = 8

    Private ReadOnly m_Client As IBACnetClient
    Private ReadOnly m_CacheLifetime As TimeSpan
    Private ReadOnly m_BadMessagesToOffline As Integer
    Private ReadOnly m_RetryPeriod As TimeSpan
    Private ReadOnly m_Clock As Func(Of DateTime)
    Private ReadOnly m_Log As Action(Of String)

    ''' <summary>
    ''' Guards m_Devices and every Entry field. Events and the log delegate are only called after it
    ''' is released.
    ''' </summary>
    Private ReadOnly m_Lock As New Object
    Private ReadOnly m_Devices As New Dictionary(Of UInteger, Entry)
    ''' <summary>
    ''' 0 while attached, 1 after Detach; changed only through Interlocked.
    ''' </summary>
    Private m_Detached As Integer

    ''' <summary>
    ''' A device went offline after BadMessagesToOffline failed messages in a row, or came back online
    ''' after a successful message.
    ''' </summary>
    ''' 
    Public Event DeviceOnlineChanged As BACnetDeviceOnlineChangedHandler

    ''' <summary>
    ''' Creates an instance of the BACnetAddressResolver, which keeps track of the addresses and online state of the BACnet devices.
    ''' </summary>
    ''' 
    ''' <param name="client">The IBACnetClient which is used to receive I-Am messages and to send Who-Is requests.</param>
    ''' <param name="cacheLifetimeSeconds">How many seconds a learned BACnet address is cached; after that period a Who-Is is requested
    ''' for the device. At least 1 second.</param>
    ''' <param name="badMessagesToOffline">How many failed messages in a row are needed to consider a device offline. Zero or less
    ''' never puts a device offline.</param>
    ''' <param name="returnToOnlineSeconds">How many seconds must pass between retries for an offline device, and between
    ''' Who-Is requests for the same device. At least 1 second.</param>
    ''' <param name="clock">A Func which returns the current time. When Nothing, DateTime.UtcNow is used.</param>
    ''' <param name="log">The delegate to which the diagnostic messages are sent. When Nothing, no messages are provided.</param>
    '''
    Public Sub New(client As IBACnetClient,
                   cacheLifetimeSeconds As Integer, badMessagesToOffline As Integer, returnToOnlineSeconds As Double,
                   clock As Func(Of DateTime), Optional log As Action(Of String) = Nothing)

        If client Is Nothing Then
            Throw New ArgumentNullException("client")
        End If

        m_Client = client
        ' Clamped to at least one second, so 0 or a negative value gives 1 s.
        m_CacheLifetime = TimeSpan.FromSeconds(Math.Max(1, cacheLifetimeSeconds))
        m_BadMessagesToOffline = badMessagesToOffline
        ' Fractional seconds are kept: 2.5 gives 2.5 s, anything below 1.0 gives 1 s.
        m_RetryPeriod = TimeSpan.FromSeconds(Math.Max(1.0, returnToOnlineSeconds))

        ' Every time stored in Entry comes from this clock, so all comparisons share one time
        ' base.
        m_Clock = If(clock, Function() DateTime.UtcNow)
        m_Log = log

        AddHandler m_Client.IAmReceived, AddressOf OnIAm

    End Sub

    ''' <summary>
    ''' Stops listening to I-Am messages on the network. Call this when this BACnetAddressResolver is no longer needed.
    ''' </summary>
    ''' 
    Public Sub Detach()

        ' Exchange returns the previous value, so only the first call removes the handler and
        ' later calls do nothing.
        If Interlocked.Exchange(m_Detached, 1) = 0 Then
            RemoveHandler m_Client.IAmReceived, AddressOf OnIAm
        End If

    End Sub

    ''' <summary>
    ''' Occurs after an I-Am from a device has been received and its address has been recorded.
    ''' </summary>
    ''' 
    Public Event DeviceAnnounced As BACnetDeviceAnnouncedHandler

    Private Sub OnIAm(address As BacnetAddress, deviceInstance As UInteger)

        ' An I-Am that is already being delivered when Detach runs is dropped here.
        If Volatile.Read(m_Detached) <> 0 Then
            Return
        End If

        ' Log text is built under the lock but written after it, so a slow log delegate never
        ' holds m_Lock.
        Dim logLines As String = Nothing
        Dim duplicateLogLines As String = Nothing

        SyncLock m_Lock

            Dim entry As Entry = GetOrAdd(deviceInstance)

            ' A Nothing address skips the move check and the Seen list, but still clears the
            ' stored address below, so TryGetAddress then returns False.
            If address IsNot Nothing Then

                ' A known instance is answering from another address than where it was last heard
                ' from (a moved device is normal; the last I-Am wins). When the device is offline,
                ' allow it to be probed right away. When the new address is one of the recently
                ' seen addresses, two devices may share the instance: log this once per address pair.

                If entry.Address IsNot Nothing AndAlso Not BACnetAddressMatch.SameDevice(entry.Address, address) Then

                    ' ProbeNow is consumed by ShouldRetryOffline and cleared by RecordSuccess.
                    If entry.Offline Then
                        entry.ProbeNow = True
                    End If

                    Dim oldLabel As String = Describe(entry.Address)
                    Dim newLabel As String = Describe(address)

                    logLines = "device " & deviceInstance &
                               " moved from " & oldLabel & " to " & newLabel

                    If entry.Seen.Exists(Function(x) BACnetAddressMatch.SameDevice(x, address)) Then

                        ' Ordering the labels makes A|B and B|A the same key, so the warning
                        ' appears once per pair whichever way the device moves.
                        Dim pair As String = If(String.CompareOrdinal(oldLabel, newLabel) < 0,
                                                oldLabel & "|" & newLabel,
                                                newLabel & "|" & oldLabel)

                        If entry.DuplicatesLogged.Add(pair) Then
                            duplicateLogLines = "device " & deviceInstance &
                                                " answers from both " & oldLabel & " and " & newLabel &
                                                ": two devices may share the ID; the last I-Am is used"
                        End If

                    End If

                End If

                ' Store every address on which the device announces itself at most once,
                ' and keep only the last MaxAddressesKept addresses.

                Dim index As Integer = entry.Seen.FindIndex(Function(x) BACnetAddressMatch.SameDevice(x, address))

                ' Removing and adding again moves a repeated address to the end, so Seen stays
                ' ordered from oldest to newest.
                If index >= 0 Then
                    entry.Seen.RemoveAt(index)
                End If

                entry.Seen.Add(address)

                ' Only one address is added per call, so dropping the oldest keeps the count at
                ' MaxAddressesKept.
                If entry.Seen.Count > MaxAddressesKept Then
                    entry.Seen.RemoveAt(0)
                End If

            End If

            ' The last I-Am always wins and restarts the cache lifetime.
            entry.Address = address
            entry.LearnedAt = m_Clock()

        End SyncLock

        If logLines IsNot Nothing Then
            Log(logLines)
        End If

        If duplicateLogLines IsNot Nothing Then
            Log(duplicateLogLines)
        End If

        ' Raised after the lock is released, so handlers never run while m_Lock is held.
        RaiseEvent DeviceAnnounced(deviceInstance)

    End Sub

    ''' <summary>
    ''' Returns a label for the address, which is easier to read for the log lines
    ''' </summary>
    '''
    Private Shared Function Describe(address As BacnetAddress) As String

        ' Any exception while formatting is caught, so building a log line cannot break I-Am
        ' handling.
        Try
            Dim routed As BacnetAddress = address.RoutedSource
            If routed Is Nothing Then
                Return address.ToString()
            End If
            ' MAC bytes as hex without dashes, e.g. {&H0A, &H01} gives 0A01.
            Dim macStr As String = If(routed.adr Is Nothing, "", BitConverter.ToString(routed.adr).Replace("-", ""))
            Return "network " & routed.net & " MAC " & macStr & " via " & address.ToString()
        Catch
            Return "(unprintable address)"
        End Try

    End Function

    Private Sub Log(message As String)

        If m_Log IsNot Nothing Then
            ' Exceptions from the log delegate are swallowed so logging cannot break the caller.
            Try
                m_Log(message)
            Catch
            End Try
        End If

    End Sub

    Private Function GetOrAdd(deviceInstance As UInteger) As Entry

        ' Not thread safe by itself: only call this while m_Lock is held

        Dim entry As Entry = Nothing
        If Not m_Devices.TryGetValue(deviceInstance, entry) Then
            entry = New Entry()
            m_Devices(deviceInstance) = entry
        End If

        Return entry

    End Function

    ''' <summary>
    ''' Returns True if a BACnet address is known for the device instance, so a message can be sent to this BACnet address
    ''' directly. The BACnet address is supplied as output parameter. When the cached address has expired, a Who-Is is requested.
    ''' </summary>
    ''' 
    Public Function TryGetAddress(deviceInstance As UInteger, <Out> ByRef address As BacnetAddress) As Boolean

        address = Nothing

        Dim cacheExpired As Boolean = False

        SyncLock m_Lock
            Dim entry As Entry = Nothing
            ' An unknown device or one without an address returns False, and no Who-Is is sent
            ' here.
            If Not m_Devices.TryGetValue(deviceInstance, entry) OrElse entry.Address Is Nothing Then
                Return False
            End If
            ' An expired address is still returned and used while the new Who-Is is pending.
            address = entry.Address
            ' Strictly greater: with a 60 s lifetime, an address learned exactly 60 s ago is still
            ' current; at 61 s it is expired.
            If m_Clock() - entry.LearnedAt > m_CacheLifetime Then
                cacheExpired = True
            End If
        End SyncLock

        If cacheExpired Then
            ' Called outside the lock; RequestResolve takes the lock itself and limits how often a
            ' Who-Is goes out.
            RequestResolve(deviceInstance)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Requests a Who-Is for the specific device instance number, at most once per retry period.
    ''' </summary>
    '''
    Public Sub RequestResolve(deviceInstance As UInteger)

        Dim sendWhoIs As Boolean = False

        SyncLock m_Lock
            Dim entry As Entry = GetOrAdd(deviceInstance)
            Dim now As DateTime = m_Clock()
            ' LastWhoIs starts at MinValue, so the first request always sends. With a 5 s period,
            ' requests at 0 s and 5 s send, one at 4 s does not.
            If now - entry.LastWhoIs >= m_RetryPeriod Then
                entry.LastWhoIs = now
                sendWhoIs = True
            End If
        End SyncLock

        If sendWhoIs Then
            ' Low and high limit are the same instance, so only that device is asked to answer.
            m_Client.WhoIs(CInt(deviceInstance), CInt(deviceInstance))
        End If

    End Sub

    ''' <summary>
    ''' Records a successful message to the BACnet device, which makes the device online
    ''' </summary>
    ''' 
    ''' <param name="deviceInstance">The device instance number of the BACnet device.</param>
    '''
    Public Sub RecordSuccess(deviceInstance As UInteger)

        Dim wasOffline As Boolean = False

        SyncLock m_Lock
            Dim entry As Entry = GetOrAdd(deviceInstance)
            ' Any success resets the count, so only failures in a row lead to offline.
            entry.ConsecutiveFailures = 0
            entry.ProbeNow = False
            If entry.Offline Then
                entry.Offline = False
                wasOffline = True
            End If
        End SyncLock

        If wasOffline Then
            RaiseEvent DeviceOnlineChanged(deviceInstance, True)
        End If

    End Sub

    ''' <summary>
    ''' Records a failed message to the BACnet device
    ''' </summary>
    ''' 
    ''' <param name="deviceInstance">The device instance number of the BACnet device.</param>
    '''
    Public Sub RecordFailure(deviceInstance As UInteger)

        Dim nowOffline As Boolean = False

        SyncLock m_Lock
            Dim entry As Entry = GetOrAdd(deviceInstance)
            ' While offline, failures are not counted; each one only restarts the retry period.
            If entry.Offline Then
                entry.LastRetry = m_Clock()
            Else
                ' Capped so the count cannot overflow when going offline is disabled.
                If entry.ConsecutiveFailures < Integer.MaxValue Then
                    entry.ConsecutiveFailures += 1
                End If
                ' With a value of 3, the third failure in a row sets Offline and raises the event
                ' once; zero or less never does.
                If m_BadMessagesToOffline > 0 AndAlso entry.ConsecutiveFailures >= m_BadMessagesToOffline Then
                    entry.Offline = True
                    ' Starts the retry period that ShouldRetryOffline measures.
                    entry.LastRetry = m_Clock()
                    nowOffline = True
                End If
            End If
        End SyncLock

        If nowOffline Then
            RaiseEvent DeviceOnlineChanged(deviceInstance, False)
        End If

    End Sub

    ''' <summary>
    ''' Returns True if the device is considered offline (not reachable), False otherwise.
    ''' </summary>
    ''' 
    ''' <param name="deviceInstance">The device instance number of the BACnet device.</param>
    '''
    Public Function IsOffline(deviceInstance As UInteger) As Boolean

        SyncLock m_Lock
            Dim entry As Entry = Nothing
            Return m_Devices.TryGetValue(deviceInstance, entry) AndAlso entry.Offline
        End SyncLock

    End Function

    ''' <summary>
    ''' Returns True if, for an offline device, a message may be retried: either right away after the device announced
    ''' itself from a new address, or after the retry period has passed (then a Who-Is is requested as well).
    ''' </summary>
    ''' 
    ''' <param name="deviceInstance">The device instance number of the BACnet device.</param>
    '''
    Public Function ShouldRetryOffline(deviceInstance As UInteger) As Boolean

        Dim retry As Boolean = False

        SyncLock m_Lock
            Dim entry As Entry = Nothing
            If Not m_Devices.TryGetValue(deviceInstance, entry) OrElse Not entry.Offline Then
                Return False
            End If
            Dim now As DateTime = m_Clock()
            ' A probe after a move is allowed once, right away, without a Who-Is; it also restarts
            ' the retry period.
            If entry.ProbeNow Then
                entry.ProbeNow = False
                entry.LastRetry = now
                Return True
            End If
            ' With a 10 s period and the device going offline at 0 s, a call at 9 s returns False
            ' and one at 10 s returns True.
            If now - entry.LastRetry >= m_RetryPeriod Then
                entry.LastRetry = now
                ' Clearing LastWhoIs lets RequestResolve below send a Who-Is even if one went out
                ' within the retry period.
                entry.LastWhoIs = DateTime.MinValue
                retry = True
            End If
        End SyncLock

        If retry Then
            RequestResolve(deviceInstance)
        End If

        Return retry

    End Function

    ''' <summary>
    ''' Removes a device from the local cache, so the learned address and online state are forgotten.
    ''' </summary>
    ''' 
    ''' <param name="deviceInstance">The device instance number of the BACnet device to remove from the cache.</param>
    '''
    Public Sub Forget(deviceInstance As UInteger)

        SyncLock m_Lock
            ' Removing an unknown instance does nothing. The next call for this instance creates a
            ' fresh online entry with no failures.
            m_Devices.Remove(deviceInstance)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Per-device state; every field is read and written only while m_Lock is held.
    ''' </summary>
    Private NotInheritable Class Entry
        Public Address As BacnetAddress
        Public LearnedAt As DateTime
        Public LastWhoIs As DateTime = DateTime.MinValue
        Public ConsecutiveFailures As Integer
        Public Offline As Boolean
        Public LastRetry As DateTime = DateTime.MinValue
        Public ProbeNow As Boolean
        ''' <summary>
        ''' Oldest first, at most MaxAddressesKept addresses, each at most once.
        ''' </summary>
        Public ReadOnly Seen As New List(Of BacnetAddress)
        Public ReadOnly DuplicatesLogged As New HashSet(Of String)(StringComparer.Ordinal)
    End Class

End Class

End Namespace
