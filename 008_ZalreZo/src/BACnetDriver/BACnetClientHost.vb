Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO.BACnet

Namespace BACnetDriver
''' <summary>
''' One open BACnet/IP endpoint on the machine: one UDP transport and one BacnetClient,
''' shared by all drivers that use the same endpoint key, together with the invoke ids
''' in flight on it.
''' </summary>
''' <remarks>
''' <para>
''' The endpoint is reference counted: <see cref="Acquire"/> opens it or counts one more
''' user, <see cref="Release()"/> drops a user and the last user closes the socket. The
''' invoke id pool of an endpoint key outlives the socket, so a device that answers late
''' still counts against its invoke id when the endpoint has been reopened.
''' </para>
''' <para>
''' Every request attempt holds its own invoke id from the pool. An answer for that invoke
''' id that comes from another device than the one the request went to is not accepted.
''' The timeout of an attempt only starts once its invoke id is reserved.
''' </para>
''' <para>
''' Foreign-device registrations with the configured BBMDs are renewed on timers, and the
''' WhoIs broadcasts also go through every BBMD that registered successfully.
''' </para>
''' </remarks>
Public NotInheritable Class BACnetClientHost
    Implements IBACnetClient, IDisposable

    ' Retry rhythm of WithRetries: the time an attempt gets is never below MinAttemptMs
    ' and never above MaxAttemptMs, and never more than MaxRetries additional attempts
    ' follow the first one. LibraryTimeoutMs is the timeout handed to the BacnetClient
    ' itself; DefaultBacnetPort is the standard BACnet/IP UDP port.
    Private Const MaxAttemptMs As Integer = 60000
    Private Const MinAttemptMs As Integer = 50
    Private Const MaxRetries As Integer = 100

    Private Const LibraryTimeoutMs As Integer = 120000
    Private Const DefaultBacnetPort As Integer = 47808

    ' ===== Registry of the open endpoints =====

    ' All open BACnet endpoints of the machine by endpoint key. Guarded by s_RegistryLock.
    Private Shared ReadOnly s_Registry As New Dictionary(Of String, BACnetClientHost)(StringComparer.Ordinal)
    Private Shared ReadOnly s_RegistryLock As New Object

    ' The invoke id pool of every endpoint key, kept even while the endpoint is closed:
    ' its in-flight accounting must outlive the socket, because a device that went quiet
    ' can answer long after the reader gave up. Guarded by s_RegistryLock, like s_Registry.
    Private Shared ReadOnly s_InvokeIds As New Dictionary(Of String, BACnetInvokeIdPool)(StringComparer.Ordinal)

    ' ===== Identity and life cycle =====

    ' The endpoint key (EndpointKey of the settings that opened it).
    Private ReadOnly m_Key As String
    Private ReadOnly m_Log As Action(Of String)

    ' The one UDP transport and client, shared by all drivers with the same endpoint key.
    Private ReadOnly m_Transport As BacnetIpUdpProtocolTransport
    Private ReadOnly m_Client As BacnetClient
    Private ReadOnly m_LocalPort As Integer

    ' Raised when the endpoint is closed: the requests that are still counting on an
    ' answer on this socket leave their wait immediately instead of running out on the
    ' socket that does not exist any more.
    Private ReadOnly m_Closing As New CancellationTokenSource()

    Private ReadOnly m_InvokeIds As BACnetInvokeIdPool

    ' ===== Diagnosis =====

    Private ReadOnly m_NoteGate As New Object
    ''' <summary>
    ''' This guards m_Bbmds and each registration's Requests, TimeToLive and Timer.
    ''' </summary>
    Private ReadOnly m_BbmdLock As New Object
    ''' <summary>
    ''' The map is keyed by the normalized host:port from BbmdRequest and compared
    ''' case-insensitively. It is guarded by m_BbmdLock.
    ''' </summary>
    Private ReadOnly m_Bbmds As New Dictionary(Of String, BbmdRegistration)(StringComparer.OrdinalIgnoreCase)

    ' The text of the last note about the WhoIs broadcasts, so that it is noted once and
    ' not with every scan. Guarded by m_NoteGate.
    Private m_WhoIsLastNote As String

    ' Number of the driver objects that share this endpoint; guarded by s_RegistryLock.
    Private m_RefCount As Integer
    Private m_Disposed As Boolean

    Public Event IAmReceived As BACnetIAmHandler Implements IBACnetClient.IAmReceived
    Public Event CovReceived As BACnetCovHandler Implements IBACnetClient.CovReceived


    ''' <summary>One request's bookkeeping for the answer attribution.</summary>
    Private NotInheritable Class AttemptState
        ''' <summary>
        ''' This is an Integer so it can be read and written through Volatile.
        ''' </summary>
        Private m_Answered As Integer
        Private m_WrongSource As BacnetAddress

        Public ReadOnly Address As BacnetAddress

        Public Sub New(address As BacnetAddress)
            Me.Address = address
        End Sub

        ''' <summary>An answer for the request's invoke id has arrived.</summary>
        Public ReadOnly Property IsAnswered As Boolean
            Get
                Return Volatile.Read(Me.m_Answered) <> 0
            End Get
        End Property

        ''' <summary>
        ''' The address of an answer that arrived for the request's invoke id but did not
        ''' come from the device the request was sent to: the device behind this session
        ''' never answered, a foreign device behind the same port did (BACnet invoke ids
        ''' count 0 to 255 per client and collide between devices). Nothing, when the
        ''' answer came from the device itself.
        ''' </summary>
        Public ReadOnly Property WrongSource As BacnetAddress
            Get
                Return Volatile.Read(Me.m_WrongSource)
            End Get
        End Property

        Public Sub MarkReply(source As BacnetAddress)
            If BACnetAddressMatch.SameDevice(Me.Address, source) Then
                Volatile.Write(Me.m_Answered, 1)
            Else
                ' Only the first foreign source is kept. A Nothing source is stored as an empty
                ' address rather than Nothing, so an answer without an address still counts as a
                ' wrong source.
                Interlocked.CompareExchange(Me.m_WrongSource, If(source, New BacnetAddress(BacnetAddressTypes.None, 0, Nothing)), Nothing)
            End If
        End Sub

        ''' <summary>An answer from the device itself has arrived - not just one for the invoke id.</summary>
        ''' <remarks>This is the gate deciding how the invoke id may be released.</remarks>
        Public ReadOnly Property IsAnsweredByTheDevice As Boolean
            Get
                ' Any foreign answer for the invoke id makes this False, even when the device
                ' answered as well. The id is then released as if the device had not answered.
                Return Me.IsAnswered AndAlso Me.WrongSource Is Nothing
            End Get
        End Property
    End Class


    ''' <summary>One BBMD registration that is renewed on a timer.</summary>
    ''' <remarks>
    ''' The renewal period follows the smallest time to live of the live request set and is
    ''' recomputed whenever a request is added or removed.
    ''' </remarks>
    Private NotInheritable Class BbmdRegistration
        Public ReadOnly Address As String
        ''' <summary>
        ''' This holds one TTL per requesting driver, and duplicates are allowed. It is guarded by
        ''' m_BbmdLock.
        ''' </summary>
        Public ReadOnly Requests As New List(Of Short)

        ''' <summary>
        ''' This is the smallest TTL in Requests, written by Reschedule under m_BbmdLock.
        ''' </summary>
        Public TimeToLive As Short
        Public Timer As Threading.Timer

        ' Set when the endpoint closes: the timers already queued must not cause another
        ' registration.
        Public Retired As Integer
        ''' <summary>
        ''' Busy and Pending are 0/1 flags that are only changed through Volatile or Interlocked.
        ''' </summary>
        Public Busy As Integer
        Public Pending As Integer

        ''' <summary>
        ''' This is the last endpoint that registered successfully, and WhoIs reads it.
        ''' </summary>
        Public Endpoint As IPEndPoint
        Public LastNote As String

        Public Sub New(address As String)
            Me.Address = address
        End Sub

        Public Sub Retire()
            ' Retired is set before the timer is disposed, so a callback already queued returns in
            ' RegisterOnce.
            Volatile.Write(Me.Retired, 1)
            Try
                If Me.Timer IsNot Nothing Then Me.Timer.Dispose()

            Catch exception As Exception
                ' only a final dispose, no effect on the connection
            End Try
        End Sub
    End Class


#Region "Properties"

    Public ReadOnly Property EndpointKey As String
        Get
            Return m_Key
        End Get
    End Property

    Public ReadOnly Property LocalPort As Integer
        Get
            Return m_LocalPort
        End Get
    End Property

    Public ReadOnly Property ReferenceCount As Integer
        Get
            Return Volatile.Read(m_RefCount)
        End Get
    End Property

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return Volatile.Read(m_Disposed)
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Acquires the one open endpoint for the settings - creating and opening it when
    ''' there is none yet - counts the use against it and registers the driver's
    ''' configured BBMD for renewal.
    ''' </summary>
    Public Shared Function Acquire(settings As BACnetEndpointSettings, log As Action(Of String)) As BACnetClientHost
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

        ' Work on a copy, so later changes to the caller's settings do not affect the endpoint.
        settings = settings.Clone()

        Dim key As String = settings.EndpointKey()
        Dim host As BACnetClientHost = Nothing
        Dim created As Boolean = False

        SyncLock s_RegistryLock
            ' A disposed host still under the key is replaced by a freshly opened one that starts
            ' with a count of 1.
            If Not s_Registry.TryGetValue(key, host) OrElse host.m_Disposed Then
                host = New BACnetClientHost(settings, key, log)
                host.m_RefCount = 1
                s_Registry(key) = host
                created = True
            Else
                host.m_RefCount += 1
            End If
        End SyncLock

        If created Then
            ' The note is written outside s_RegistryLock, so logging does not hold up other
            ' Acquire and Release calls.
            host.Note("BACnet endpoint " & key & " opened on UDP port " & host.m_LocalPort.ToString(CultureInfo.InvariantCulture))
        End If

        ' The driver's BBMD is added to the renewal also when the endpoint already existed.
        If settings.UseBbmd AndAlso String.IsNullOrWhiteSpace(settings.BbmdAddress) Then
            SafeLog(log, "BACnet endpoint " & key & ": BBMD registration is on but no BBMD address is set")
        End If
        ' This runs on every Acquire, outside s_RegistryLock. Each call adds one request, which a
        ' Release with the same settings removes.
        host.AddBbmd(settings)

        Return host
    End Function

    Private Sub New(settings As BACnetEndpointSettings, key As String, log As Action(Of String))
        Me.m_Key = key
        Me.m_Log = log

        ' Reuse the invoke id pool of the endpoint that was open here before - a device that
        ' answered after the reader had given up must keep counting against the invoke id
        ' even when the endpoint is closed in between.
        If Not s_InvokeIds.TryGetValue(key, Me.m_InvokeIds) Then
            Me.m_InvokeIds = New BACnetInvokeIdPool(BACnetInvokeIdPool.DefaultQuarantineMs, Nothing, Nothing)
            s_InvokeIds(key) = Me.m_InvokeIds
        End If

        ' The local network interface the endpoint binds the socket to.
        Dim localAddress As String = ParseLocalAddress(settings.LocalAddress)

        ' The port the devices answer on.
        If settings.LocalPort < 0 OrElse settings.LocalPort > 65535 Then
            Throw New ArgumentOutOfRangeException(NameOf(settings.LocalPort), settings.LocalPort, "The BACnet local UDP port must be between 0 and 65535.")
        End If

        ' Retries are done by WithRetries, each attempt with its own invoke id.
        Me.m_Transport = New BacnetIpUdpProtocolTransport(settings.LocalPort, True, False, 1472, localAddress, BacnetMaxAdpu.MAX_APDU1476)
        ' The library's own timeout of 120 s lies above MaxAttemptMs (60 s), so the per-attempt
        ' cancellation in WithRetries always ends an attempt first.
        Me.m_Client = New BacnetClient(Me.m_Transport, LibraryTimeoutMs, 1)
        AddHandler Me.m_Client.OnIam, AddressOf Me.OnIam
        AddHandler Me.m_Client.OnCOVNotification, AddressOf Me.OnCovNotification

        ' The answer handlers of the BACnet layer attribute the answers to their requests.
        AddHandler Me.m_Client.OnSimpleAck, AddressOf Me.OnSimpleAck
        AddHandler Me.m_Client.OnComplexAck, AddressOf Me.OnComplexAck
        AddHandler Me.m_Client.OnError, AddressOf Me.OnErrorPdu
        AddHandler Me.m_Client.OnAbort, AddressOf Me.OnAbortPdu
        AddHandler Me.m_Client.OnReject, AddressOf Me.OnRejectPdu
        AddHandler Me.m_Client.OnSegment, AddressOf Me.OnSegmentPdu

        Try
            Me.m_Client.Start()
            ' With LocalPort 0 the system chooses the port, so the actual one is read back after
            ' Start.
            Me.m_LocalPort = Me.m_Transport.LocalEndPoint.Port

        Catch exception As Exception
            Try
                ' The client is disposed so a half-opened endpoint does not keep the socket.
                Me.m_Client.Dispose()
            Catch ex As Exception
            End Try

            Dim required = LocalAddressRequired(exception, localAddress)
            If required IsNot Nothing Then Throw required
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Turns the library's refusal on an endpoint that would open on the wrong network
    ''' into a <see cref="BACnetLocalAddressRequiredException"/>: with an empty local
    ''' address the socket listens on all interfaces, and on a machine with several
    ''' network cards the broadcasts may not reach the BACnet network. Nothing, when the
    ''' error is something else.
    ''' </summary>
    ''' <remarks>Visible to the unit tests.</remarks>
    Friend Shared Function LocalAddressRequired(ex As Exception, localIp As String) As BACnetLocalAddressRequiredException
        ' The library's refusal is only translated when no local address was given; every other
        ' error is rethrown as it is.
        If ex Is Nothing OrElse Not String.IsNullOrEmpty(localIp) Then Return Nothing
        ' The library's refusal carries the parameter name localEndpointIp (the check of
        ' the socket setup in BacnetIpUdpProtocolTransport).
        If ex.Message Is Nothing OrElse ex.Message.IndexOf("localEndpointIp", StringComparison.Ordinal) < 0 Then Return Nothing
        Return New BACnetLocalAddressRequiredException(ex)
    End Function

    ''' <summary>
    ''' Checks the local bind address: empty means all interfaces, anything else must be
    ''' an IPv4 address, otherwise an ArgumentException is thrown.
    ''' </summary>
    Private Shared Function ParseLocalAddress(text As String) As String
        Dim value As String = If(text, "").Trim()
        If value.Length = 0 Then
            Return ""
        End If

        Dim address As IPAddress = Nothing
        If Not IPAddress.TryParse(value, address) OrElse address.AddressFamily <> AddressFamily.InterNetwork Then
            Throw New ArgumentException("The BACnet local address '" & value & "' is not an IPv4 address (leave it empty to use all interfaces).", "LocalAddress")
        End If

        Return address.ToString()
    End Function

    ''' <summary>The time to live of a foreign-device registration, clamped to the size range a BBMD accepts.</summary>
    Private Shared Function BbmdTimeToLive(settings As BACnetEndpointSettings) As Short
        ' The value is clamped to 1..32767. For example, 0 becomes 1 and 100000 becomes 32767.
        Return CShort(Math.Min(Short.MaxValue, Math.Max(1, settings.BbmdTimeToLive)))
    End Function

    ''' <summary>Drops one user of the endpoint; the last user closes the socket.</summary>
    Public Sub Release()
        Release(Nothing)
    End Sub

    ''' <summary>
    ''' Drops one user of the endpoint and stops renewing the driver's configured BBMD.
    ''' </summary>
    Public Sub Release(settings As BACnetEndpointSettings)
        Dim closeLast As Boolean = False

        SyncLock s_RegistryLock
            ' A Release after the count reached 0, or after Dispose, has no effect and does not go
            ' negative.
            If m_Disposed OrElse m_RefCount <= 0 Then Return

            m_RefCount -= 1
            If m_RefCount = 0 Then
                CloseUnderLock()
                closeLast = True
            End If
        End SyncLock

        If closeLast Then
            FinishClose()
        Else
            ' On the last release CloseUnderLock has already retired every BBMD. Release() without
            ' settings removes no BBMD request, because BbmdRequest yields Nothing.
            RemoveBbmd(settings)
        End If
    End Sub

    ''' <summary>Closes the endpoint: the socket, and all users at once, even when some are still counted.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim closedNow As Boolean = False

        SyncLock s_RegistryLock
            If m_Disposed Then Return

            ' Dispose closes the endpoint regardless of how many users are still counted.
            m_RefCount = 0
            CloseUnderLock()
            closedNow = True
        End SyncLock

        If closedNow Then
            FinishClose()
        End If
    End Sub

    ''' <summary>Closes the socket - must run under s_RegistryLock.</summary>
    Private Sub CloseUnderLock()
        ' The flag is set before m_BbmdLock is taken. An AddBbmd that gets the lock after the
        ' clear below sees it and starts no new timer.
        Volatile.Write(m_Disposed, True)

        ' The registry does not hand out a closed endpoint any more, a new requester finds
        ' a freshly opened one. The pooled invoke id pool stays with the identical key.
        Dim registered As BACnetClientHost = Nothing
        ' The key is only removed when it still maps to this instance, so a newer endpoint under
        ' the same key stays registered.
        If s_Registry.TryGetValue(m_Key, registered) AndAlso registered Is Me Then
            s_Registry.Remove(m_Key)
        End If

        ' The foreign-device registrations must not be renewed again on a socket that is
        ' about to close.
        SyncLock m_BbmdLock
            For Each registration As BbmdRegistration In m_Bbmds.Values
                registration.Retire()
            Next
            m_Bbmds.Clear()
        End SyncLock

        Try
            RemoveHandler m_Client.OnIam, AddressOf OnIam
            RemoveHandler m_Client.OnCOVNotification, AddressOf OnCovNotification

            m_Client.Dispose()

        Catch exception As Exception
        End Try
    End Sub

    ''' <summary>Ends the waits of the requests in flight and notes the closing.</summary>
    Private Sub FinishClose()
        Try
            ' The requests still counting on an answer end their wait.
            m_Closing.Cancel()
        Catch exception As Exception
            Note("BACnet endpoint " & m_Key & ": completing in-flight requests on close failed: " & exception.Message)
        End Try

        Note("BACnet endpoint " & m_Key & " closed")
    End Sub

    Private Shared Sub SafeLog(log As Action(Of String), text As String)
        If log IsNot Nothing Then
            Try
                log(text)

            Catch exception As Exception
            End Try
        End If
    End Sub

    Private Sub Note(text As String)
        SafeLog(Me.m_Log, text)
    End Sub

    ''' <summary>Stores the text in the slot, or returns Nothing when the text is already the noted one.</summary>
    Private Function Changed(ByRef [slot] As String, text As String) As String
        SyncLock Me.m_NoteGate
            ' Nothing compares equal to Nothing here. Storing Nothing after a success re-arms the
            ' note, so the next failure is noted again.
            If String.Equals([slot], text, StringComparison.Ordinal) Then Return Nothing
            [slot] = text
            Return text
        End SyncLock
    End Function


#Region "BBMD"

    ''' <summary>
    ''' Normalizes the BBMD requested by a set of settings to a registry key (host:port,
    ''' with the default BACnet port when none is given). No BBMD registration, or an
    ''' empty BBMD address, yields Nothing.
    ''' </summary>
    Private Shared Function BbmdRequest(settings As BACnetEndpointSettings) As String
        If settings Is Nothing OrElse Not settings.UseBbmd Then Return Nothing
        Dim value As String = If(settings.BbmdAddress, "").Trim()
        If value.Length = 0 Then Return Nothing

        Dim idx As Integer = value.LastIndexOf(":"c)
        If idx < 0 Then
            Return value & ":" & DefaultBacnetPort.ToString(CultureInfo.InvariantCulture)
        End If

        Dim portText As String = value.Substring(idx + 1).Trim()
        Dim port As Integer
        If Not Integer.TryParse(portText, NumberStyles.None, CultureInfo.InvariantCulture, port) Then
            ' kept as it is - the resolution then notes the error
            Return value
        End If

        Return value.Substring(0, idx).Trim() & ":" & port.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Registers the driver's configured BBMD with the endpoint and renews it.</summary>
    Private Sub AddBbmd(settings As BACnetEndpointSettings)
        Dim address As String = BbmdRequest(settings)
        If address Is Nothing Then Return

        Dim ttl As Short = BbmdTimeToLive(settings)
        SyncLock Me.m_BbmdLock
            If Volatile.Read(Me.m_Disposed) Then Return

            Dim registration As BbmdRegistration = Nothing
            If Not Me.m_Bbmds.TryGetValue(address, registration) Then
                registration = New BbmdRegistration(address)
                Me.m_Bbmds(address) = registration
            End If
            registration.Requests.Add(ttl)

            Me.Reschedule(registration)
        End SyncLock
    End Sub

    ''' <summary>Takes the driver's configured BBMD out of the renewal.</summary>
    Private Sub RemoveBbmd(settings As BACnetEndpointSettings)
        Dim address As String = BbmdRequest(settings)
        If address Is Nothing Then Return

        Dim ttl As Short = BbmdTimeToLive(settings)
        Dim retireNote As String = Nothing

        SyncLock Me.m_BbmdLock
            Dim registration As BbmdRegistration = Nothing
            ' A request is matched by address and TTL, so Release must get settings with the same
            ' BBMD and TTL that Acquire got. Equal requests from two drivers are removed one at a
            ' time.
            If Not Me.m_Bbmds.TryGetValue(address, registration) OrElse Not registration.Requests.Remove(ttl) Then Return

            If registration.Requests.Count = 0 Then
                ' No driver asks for this BBMD any more.
                Me.m_Bbmds.Remove(address)
                registration.Retire()
                retireNote = "BACnet endpoint " & Me.m_Key & ": no driver interface asks for BBMD " & address & " any more; its foreign-device registration is no longer renewed"

            Else
                Me.Reschedule(registration)
            End If
        End SyncLock

        If retireNote IsNot Nothing Then Me.Note(retireNote)
    End Sub

    ''' <summary>Brings the renewal of a registration in sync with its live request set.</summary>
    Private Sub Reschedule(reg As BbmdRegistration)
        Dim ttl As Short = Short.MaxValue
        For Each t As Short In reg.Requests
            If t < ttl Then ttl = t
        Next

        ' The timer is only touched when the smallest TTL changes. Each change also registers at
        ' once, because the due time is 0.
        If reg.Timer Is Nothing OrElse ttl <> reg.TimeToLive Then
            reg.TimeToLive = ttl

            ' The renewal period is 80 % of the time to live, with at least 5 s. For example, a
            ' TTL of 60 s gives 48000 ms, and a TTL of 1 s gives 4000 ms. The largest TTL, 32767
            ' s, gives 26213600 ms, which still fits an Integer.
            Dim renewalMs As Integer = Math.Max(5, ttl) * 800
            If reg.Timer Is Nothing Then
                ' A due time of 0 registers with the BBMD immediately, without waiting one period.
                reg.Timer = New Threading.Timer(AddressOf Me.BbmdTick, reg, 0, renewalMs)

            Else
                reg.Timer.Change(0, renewalMs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one registration, and again when another tick was queued during the run -
    ''' a BBMD that does not answer can hold one run longer than the renewal period.
    ''' </summary>
    Private Sub BbmdTick(state As Object)
        Dim reg As BbmdRegistration = CType(state, BbmdRegistration)

        ' Pending is raised before Busy is tested. A tick that finds a run in progress leaves its
        ' request behind, and the running loop picks it up.
        Volatile.Write(reg.Pending, 1)
        If Interlocked.Exchange(reg.Busy, 1) = 1 Then
            Return
        End If

        Try
            While Interlocked.Exchange(reg.Pending, 0) = 1
                RegisterOnce(reg)
            End While
        Finally
            Volatile.Write(reg.Busy, 0)
        End Try

        ' A tick that set Pending after the loop above ended, but before Busy went back to 0,
        ' returned early because it saw Busy = 1. This second look runs that queued registration
        ' instead of losing it until the next period.
        If Volatile.Read(reg.Pending) = 1 Then BbmdTick(reg)
    End Sub

    ''' <summary>Registers the endpoint as a foreign device with one BBMD and notes the result.</summary>
    Private Sub RegisterOnce(reg As BbmdRegistration)
        ' Retired is checked before every run. A timer callback that was already queued when the
        ' registration was retired does nothing.
        If Me.m_Closing.IsCancellationRequested OrElse Volatile.Read(reg.Retired) = 1 Then Return

        ' The time to live is read under the lock.
        Dim ttl As Short
        Dim message As String
        SyncLock Me.m_BbmdLock
            ttl = reg.TimeToLive
        End SyncLock

        Try
            ' A host name is resolved anew at every renewal.
            Dim ip As IPEndPoint = ResolveBbmd(reg.Address)

            Me.m_Client.RegisterAsForeignDevice(ip.Address.ToString(), ttl, ip.Port)

            ' Endpoint is set only on a successful registration. A later failure leaves the last
            ' successful endpoint for the WhoIs broadcasts.
            Volatile.Write(reg.Endpoint, ip)
            message = "BACnet endpoint " & Me.m_Key & " registered as a foreign device with BBMD " & ip.ToString & " (time to live " & ttl.ToString(CultureInfo.InvariantCulture) & " s)"

        Catch exception As Exception
            message = "BACnet endpoint " & Me.m_Key & ": BBMD registration with '" & reg.Address & "' failed: " & exception.Message
        End Try

        ' Noted only when the text changes, not with every renewal.
        Dim changedNote As String = Me.Changed(reg.LastNote, message)
        If changedNote IsNot Nothing Then Me.Note(changedNote)
    End Sub

    ''' <summary>Resolves the BBMD to an IP address and port - addresses are IPv4 anyway in BACnet/IP.</summary>
    ''' <remarks>Visible to the unit tests.</remarks>
    Friend Shared Function ResolveBbmd(text As String) As IPEndPoint
        Dim value As String = If(text, "").Trim()

        Dim host As String = value
        Dim port As Integer = DefaultBacnetPort

        Dim separator As Integer = value.LastIndexOf(":"c)
        If separator >= 0 Then
            host = value.Substring(0, separator).Trim()
            If Not Integer.TryParse(value.Substring(separator + 1).Trim(), NumberStyles.None, CultureInfo.InvariantCulture, port) OrElse port < 1 OrElse port > 65535 Then
                Throw New ArgumentException("'" & value & "' is not host[:port] with a port between 1 and 65535")
            End If
        End If

        If host.Length = 0 Then Throw New ArgumentException("no BBMD host is set")

        Dim address As IPAddress = Nothing
        If IPAddress.TryParse(host, address) Then
            If address.AddressFamily <> AddressFamily.InterNetwork Then Throw New ArgumentException("'" & host & "' is not an IPv4 address (BACnet/IP is IPv4 only)")

        Else
            ' A host name is resolved through DNS; its first IPv4 address is used.
            Dim addresses As IPAddress() = Dns.GetHostAddresses(host)
            ' The first IPv4 address of the DNS answer is used; IPv6 addresses are skipped.
            address = Array.Find(addresses, Function(a As IPAddress) a.AddressFamily = AddressFamily.InterNetwork)
            If address Is Nothing Then Throw New ArgumentException("'" & host & "' has no IPv4 address")
        End If

        Return New IPEndPoint(address, port)
    End Function

#End Region


#Region "Library events"

    Private Sub OnIam(sender As BacnetClient, adr As BacnetAddress, deviceId As UInteger, maxApdu As UInteger, segmentation As BacnetSegmentations, vendorId As UShort)
        Dim handler As BACnetIAmHandler = IAmReceivedEvent
        If handler IsNot Nothing Then
            ' Each subscriber is called on its own. A failing one neither stops the others nor
            ' throws into the library's receive path.
            For Each subscriber As [Delegate] In handler.GetInvocationList()
                Try
                    DirectCast(subscriber, BACnetIAmHandler).Invoke(adr, deviceId)

                Catch exception As Exception
                    Note("BACnet endpoint " & Me.m_Key & ": an I-Am subscriber failed: " & exception.Message)
                End Try
            Next
        End If
    End Sub

    Private Sub OnCovNotification(sender As BacnetClient, adr As BacnetAddress, invokeId As Byte, subscriberProcessIdentifier As UInteger, initiatingDeviceIdentifier As BacnetObjectId, monitoredObjectIdentifier As BacnetObjectId, timeRemaining As UInteger, needConfirm As Boolean, values As ICollection(Of BacnetPropertyValue), maxSegments As BacnetMaxSegments)
        Dim handler As BACnetCovHandler
        Dim notification As BACnetCovNotification

        ' A confirmed notification is acknowledged at once.
        If needConfirm Then
            Try
                sender.SimpleAckResponse(adr, BacnetConfirmedServices.SERVICE_CONFIRMED_COV_NOTIFICATION, invokeId)

            Catch exception As Exception
                Note("BACnet endpoint " & Me.m_Key & ": acknowledging a confirmed COV notification failed: " & exception.Message)
            End Try
        End If

        handler = CovReceivedEvent
        If handler IsNot Nothing Then
            notification = New BACnetCovNotification() With {
                .Address = adr,
                .SubscriberProcessId = subscriberProcessIdentifier,
                .DeviceInstance = BACnetObjectIds.Instance(initiatingDeviceIdentifier),
                .ObjectId = monitoredObjectIdentifier,
                .TimeRemaining = timeRemaining,
                .Values = If(values Is Nothing, New List(Of BacnetPropertyValue)(), New List(Of BacnetPropertyValue)(values))
            }

            For Each subscriber As [Delegate] In handler.GetInvocationList()
                Try
                    DirectCast(subscriber, BACnetCovHandler).Invoke(notification)

                Catch exception As Exception
                    Note("BACnet endpoint " & Me.m_Key & ": a COV subscriber failed: " & exception.Message)
                End Try
            Next
        End If
    End Sub

#End Region


#Region "Answer handling"

    ''' <summary>
    ''' Every answer from a device arrives here and is attributed to the request attempt
    ''' that holds its invoke id, noting whether it came from the device the request was
    ''' sent to.
    ''' </summary>
    Private Sub OnReply(invokeId As Byte, source As BacnetAddress)
        Dim owner As Object = Nothing
        ' An answer whose invoke id has no owner in the pool, or whose owner is not an attempt, is
        ' ignored.
        If Me.m_InvokeIds.TryGetOwner(invokeId, owner) Then
            Dim state As AttemptState = TryCast(owner, AttemptState)
            If state IsNot Nothing Then state.MarkReply(source)
        End If
    End Sub

#End Region


#Region "Answers from the devices"

    Private Sub OnSimpleAck(sender As BacnetClient, adr As BacnetAddress, pduType As BacnetPduTypes, service As BacnetConfirmedServices, invokeId As Byte, data As Byte(), dataOffset As Integer, dataLength As Integer)
        OnReply(invokeId, adr)
    End Sub

    Private Sub OnComplexAck(sender As BacnetClient, adr As BacnetAddress, pduType As BacnetPduTypes, service As BacnetConfirmedServices, invokeId As Byte, buffer As Byte(), offset As Integer, length As Integer)
        OnReply(invokeId, adr)
    End Sub

    Private Sub OnErrorPdu(sender As BacnetClient, adr As BacnetAddress, pduType As BacnetPduTypes, service As BacnetConfirmedServices, invokeId As Byte, errorClass As BacnetErrorClasses, errorCode As BacnetErrorCodes, buffer As Byte(), offset As Integer, length As Integer)
        OnReply(invokeId, adr)
    End Sub

    Private Sub OnAbortPdu(sender As BacnetClient, adr As BacnetAddress, pduType As BacnetPduTypes, invokeId As Byte, reason As BacnetAbortReason, buffer As Byte(), offset As Integer, length As Integer)
        OnReply(invokeId, adr)
    End Sub

    Private Sub OnRejectPdu(sender As BacnetClient, adr As BacnetAddress, pduType As BacnetPduTypes, invokeId As Byte, reason As BacnetRejectReason, buffer As Byte(), offset As Integer, length As Integer)
        OnReply(invokeId, adr)
    End Sub

    Private Sub OnSegmentPdu(sender As BacnetClient, adr As BacnetAddress, pduType As BacnetPduTypes, service As BacnetConfirmedServices, invokeId As Byte, maxSegments As BacnetMaxSegments, maxAdpu As BacnetMaxAdpu, sequenceNumber As Byte, buffer As Byte(), offset As Integer, length As Integer)
        OnReply(invokeId, adr)
    End Sub

#End Region


#Region "The answer waiting and the retry"

    ''' <summary>The address as an error message.</summary>
    Private Shared Function Describe(address As BacnetAddress) As String
        If address Is Nothing Then Return "(no address)"
        Try
            Return address.ToString()

        Catch exception As Exception
            Return "(unprintable address)"
        End Try
    End Function

    ''' <summary>The error for a reply that answered the awaited invoke id but arrived from a different device than the one the request was sent to.</summary>
    Private Function WrongSourceError(state As AttemptState, invokeId As Byte) As Exception
        Dim message As String = "a reply with invoke id " & invokeId.ToString(CultureInfo.InvariantCulture) & " came from " & Describe(state.WrongSource) & ", not from " & Describe(state.Address) & " the request went to; it was ignored"
        Note("BACnet endpoint " & Me.m_Key & ": " & message)
        Return New TimeoutException(message)
    End Function

    ''' <summary>
    ''' Runs a BACnet request with its retries and returns its task. A cancelled run fails
    ''' with a TimeoutException, and the continuations of the returned task run
    ''' asynchronously.
    ''' </summary>
    Private Function Run(Of T)(address As BacnetAddress, attempt As Func(Of Byte, CancellationToken, Task(Of T)), timeoutMs As Integer, retries As Integer) As Task(Of T)
        ' Continuations of the caller never run inline on the thread that completes the request.
        Dim done = New TaskCompletionSource(Of T)(TaskCreationOptions.RunContinuationsAsynchronously)

        Dim running As Task(Of T)
        Try
            running = WithRetries(address, attempt, timeoutMs, retries)

        Catch exception As Exception
            ' A request that cannot be started fails its task like any other failure.
            running = Task.FromException(Of T)(New TimeoutException("The BACnet request to " & Describe(address) & " could not be started", exception))
        End Try

        running.ContinueWith(Sub(finished As Task(Of T))
                                 Try
                                     If finished.IsFaulted Then
                                         ' The inner exceptions are passed on so the caller does
                                         ' not see them wrapped in another AggregateException.
                                         done.TrySetException(finished.Exception.InnerExceptions)
                                     ElseIf finished.IsCanceled Then
                                         ' A cancellation is reported as a TimeoutException, so
                                         ' callers handle a single failure type.
                                         done.TrySetException(New TimeoutException("The BACnet request to " & Describe(address) & " was cancelled"))
                                     Else
                                         done.TrySetResult(finished.Result)
                                     End If

                                 Catch exception As Exception
                                     done.TrySetException(exception)
                                 End Try
                             End Sub, CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)

        Return done.Task
    End Function

    ''' <summary>
    ''' Reserves an invoke id for the duration of one request try and runs the request
    ''' with it up to (retries + 1)-times, at most timeoutMs long per try. The time each
    ''' try gets is never below a 50 ms floor nor above a 60 second ceiling, and never
    ''' more than 100 retries follow the first try.
    ''' </summary>
    Private Async Function WithRetries(Of T)(address As BacnetAddress, attempt As Func(Of Byte, CancellationToken, Task(Of T)), timeoutMs As Integer, retries As Integer) As Task(Of T)
        If address Is Nothing Then Throw New TimeoutException("No BACnet address to send to", New ArgumentNullException(NameOf(address)))

        ' For example, retries -3 gives 1 attempt, 2 gives 3 attempts, and 500 gives 101 attempts.
        Dim attempts As Integer = Math.Min(MaxRetries, Math.Max(0, retries)) + 1

        ' For example, timeoutMs 0 gives 50 ms per attempt, and 90000 gives 60000 ms.
        Dim perAttempt As Integer = Math.Min(MaxAttemptMs, Math.Max(MinAttemptMs, timeoutMs))
        Dim lastFailure As Exception = Nothing
        Dim tries As Integer = 0

        For i As Integer = 1 To attempts
            If Me.m_Closing.IsCancellationRequested Then Exit For

            Dim state As New AttemptState(address)
            ' This waits up to perAttempt for a free id and returns 0 when none came free or the
            ' endpoint closed. Because of that, 0 is never used as a request's invoke id.
            Dim invokeId As Byte = Await Me.m_InvokeIds.TakeAsync(state, address, perAttempt, Me.m_Closing.Token).ConfigureAwait(False)

            If invokeId = 0 Then
                ' A close and an exhausted pool both return 0. A close ends quietly here and is
                ' reported after the loop.
                If Me.m_Closing.IsCancellationRequested Then Exit For
                lastFailure = New InvalidOperationException("all 255 invoke ids of BACnet endpoint " & Me.m_Key & " stayed in flight or held back after requests that got no answer for " & perAttempt.ToString(CultureInfo.InvariantCulture) & " ms")
                Exit For
            End If

            ' Only attempts that actually held an invoke id are counted in the final message.
            tries += 1

            Try
                Try
                    Dim result As T

                    ' The timeout starts only now - the wait for a free invoke id does not
                    ' count against it.
                    Using limit = CancellationTokenSource.CreateLinkedTokenSource(Me.m_Closing.Token)
                        limit.CancelAfter(perAttempt)

                        result = Await attempt(invokeId, limit.Token).ConfigureAwait(False)
                    End Using

                    ' A result that arrives after a foreign answer for the same invoke id cannot
                    ' be attributed to the device. The attempt counts as failed and the next try
                    ' runs.
                    If state.WrongSource Is Nothing Then Return result
                    lastFailure = WrongSourceError(state, invokeId)

                Catch ex As Exception When state.IsAnsweredByTheDevice AndAlso BACnetFailure.Classify(ex) = BACnetFailureKind.Rejected
                    ' The device answered with a reject, error or abort - a settled answer.
                    ' A retry would only repeat the error.
                    Throw

                Catch exception As Exception
                    lastFailure = If(state.WrongSource Is Nothing, exception, WrongSourceError(state, invokeId))
                End Try

            Finally
                ' This runs on every path, including the rethrow of a settled reject. The flag
                ' tells the pool whether the device itself answered; otherwise the pool may hold
                ' the id back, as the exhaustion message above describes.
                Me.m_InvokeIds.Release(invokeId, state, state.IsAnsweredByTheDevice)
            End Try
        Next

        ' A close is reported on its own, with the last attempt's failure as the inner exception.
        If Me.m_Closing.IsCancellationRequested Then
            Throw New TimeoutException("BACnet endpoint " & Me.m_Key & " was closed before " & Describe(address) & " answered", lastFailure)
        End If

        Dim message As String = "No answer from " & Describe(address) & " after " & tries.ToString(CultureInfo.InvariantCulture) & " attempt(s) of " & perAttempt.ToString(CultureInfo.InvariantCulture) & " ms"
        ' A cancelled attempt is only the per-attempt timeout, so its message adds nothing and is
        ' left out.
        If lastFailure IsNot Nothing AndAlso TypeOf lastFailure IsNot OperationCanceledException Then
            message &= " (" & lastFailure.Message & ")"
        End If
        Throw New TimeoutException(message, lastFailure)
    End Function

#End Region


#Region "Device requests"

    Public Function ReadPropertyMultipleAsync(address As BacnetAddress, specs As IList(Of BacnetReadAccessSpecification), timeoutMs As Integer, retries As Integer) As Task(Of IList(Of BacnetReadAccessResult)) Implements IBACnetClient.ReadPropertyMultipleAsync
        Return Me.Run(Of IList(Of BacnetReadAccessResult))(address, Function(invokeId As Byte, ct As CancellationToken) Me.m_Client.ReadPropertyMultipleAsync(address, specs, invokeId, ct), timeoutMs, retries)
    End Function

    Public Function ReadPropertyAsync(address As BacnetAddress, objectId As BacnetObjectId, propertyId As UInteger, arrayIndex As UInteger, timeoutMs As Integer, retries As Integer) As Task(Of IList(Of BacnetValue)) Implements IBACnetClient.ReadPropertyAsync
        Return Me.Run(Of IList(Of BacnetValue))(address, Function(invokeId As Byte, ct As CancellationToken) Me.m_Client.ReadPropertyAsync(address, objectId, CType(propertyId, BacnetPropertyIds), invokeId, arrayIndex, ct), timeoutMs, retries)
    End Function

    Public Function WritePropertyAsync(address As BacnetAddress, objectId As BacnetObjectId, propertyId As UInteger, values As IList(Of BacnetValue), priority As Byte, arrayIndex As UInteger, timeoutMs As Integer, retries As Integer) As Task Implements IBACnetClient.WritePropertyAsync
        Dim priorityValue As Byte? = Nothing
        ' A priority of 0 sends no priority at all.
        If priority <> 0 Then priorityValue = New Byte?(priority)

        ' The Boolean result only satisfies Run's type parameter.
        Return Me.Run(Of Boolean)(address, Async Function(invokeId As Byte, ct As CancellationToken) As Task(Of Boolean)
                                               Await Me.m_Client.WritePropertyAsync(address, objectId, CType(propertyId, BacnetPropertyIds), values, invokeId, priorityValue, arrayIndex, ct).ConfigureAwait(False)
                                               Return True
                                           End Function, timeoutMs, retries)
    End Function

    Public Function SubscribeCovAsync(address As BacnetAddress, objectId As BacnetObjectId, subscriberProcessId As UInteger, cancel As Boolean, lifetimeSeconds As UInteger, timeoutMs As Integer, retries As Integer) As Task Implements IBACnetClient.SubscribeCovAsync
        Return Me.Run(Of Boolean)(address, Async Function(invokeId As Byte, ct As CancellationToken) As Task(Of Boolean)
                                               Await Me.m_Client.SubscribeCOVAsync(address, objectId, subscriberProcessId, cancel, False, lifetimeSeconds, invokeId, ct).ConfigureAwait(False)
                                               Return True
                                           End Function, timeoutMs, retries)
    End Function

#End Region


#Region "WhoIs"

    ''' <summary>
    ''' Sends a WhoIs broadcast on the local network and a remote WhoIs through every BBMD
    ''' that registered successfully. A failure is noted only when its text changes.
    ''' </summary>
    Public Sub WhoIs(lowLimit As Integer, highLimit As Integer) Implements IBACnetClient.WhoIs
        ' No broadcast is sent once the endpoint is closing.
        If Me.m_Closing.IsCancellationRequested Then Return

        Dim failureNote As String = Nothing

        Try
            Me.m_Client.WhoIs(lowLimit, highLimit, Nothing, Nothing)

        Catch exception As Exception
            failureNote = "BACnet endpoint " & Me.m_Key & ": WhoIs broadcast failed: " & exception.Message
        End Try

        ' The BBMDs with a successful registration, each once.
        Dim receiverIps As New List(Of IPEndPoint)()
        SyncLock Me.m_BbmdLock
            For Each registration As BbmdRegistration In Me.m_Bbmds.Values
                Dim ip As IPEndPoint = Volatile.Read(registration.Endpoint)
                ' IPEndPoint compares by address and port. Two BBMD names that resolve to the same
                ' endpoint get one remote WhoIs.
                If ip IsNot Nothing AndAlso Not receiverIps.Contains(ip) Then
                    receiverIps.Add(ip)
                End If
            Next
        End SyncLock

        For Each ip As IPEndPoint In receiverIps
            Try
                Me.m_Client.RemoteWhoIs(ip.Address.ToString(), ip.Port, lowLimit, highLimit, Nothing)

            Catch exception As Exception
                ' Only the last failure of this call is noted; it replaces an earlier broadcast
                ' failure.
                failureNote = "BACnet endpoint " & Me.m_Key & ": WhoIs through BBMD " & ip.ToString & " failed: " & exception.Message
            End Try
        Next

        ' A WhoIs without failure stores Nothing, so a failure that returns after a success is
        ' noted anew.
        Dim noted As String = Changed(Me.m_WhoIsLastNote, failureNote)
        If noted IsNot Nothing Then Note(noted)
    End Sub

#End Region


End Class
End Namespace
