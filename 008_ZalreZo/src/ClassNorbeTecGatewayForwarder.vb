' Mirrors filtered alarms as events on a NorbeTec gateway. An active alarm gets an INITIATE. A
' newly acknowledged alarm gets an ACKNOWLEDGE. An alarm that goes inactive, disappears or is
' raised again gets a TERMINATE. The shared entry points RuntimeStarted, RuntimeStopping and
' Reconfigure only flip shared flags and signal s_wake. One lazily started background thread then
' runs Tick on a single instance that owns all connection and alarm state. Each Tick applies
' pending settings, subscribes to the alarm data and merges packets into m_Desired. It then
' reconciles m_Desired against m_Sent, the open events that NorbeTecGatewayStore persists under
' the gateway's target key. Link failures set a retry time and a failure text, and the text
' reaches users through s_status and DisplayStatus.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Threading
Imports Newtonsoft.Json

Friend NotInheritable Class ClassNorbeTecGatewayForwarder

    ''' <summary>
    ''' Returned by DisplayStatus and TestConnection, and set as the status by Tick, whenever the
    ''' license scan has finished and neither Alarm license is present.
    ''' </summary>
    Friend Const LicenseMessage As String = "Requires active Alarm license"

    Private Const SystemType As String = "NorbeTec Gateway"
    Private Const SystemGroup As String = "Gateway"

    ''' <summary>
    ''' Upper bound of each wait in Run; a Set on s_wake ends the wait early, so setting changes and
    ''' Runtime start or stop act without waiting a full second.
    ''' </summary>
    Private Const TickMilliseconds As Integer = 1000
    ''' <summary>
    ''' EnsureSubscribed re-issues the subscription once this many seconds have passed since the
    ''' last one, even when the subscription entry is still present.
    ''' </summary>
    Private Const ResyncSeconds As Integer = 60
    ''' <summary>
    ''' After the first full snapshot, open events carried over from earlier (Restored) that are
    ''' missing from the data survive this long before Reconcile terminates them, which gives late
    ''' alarm data time to arrive.
    ''' </summary>
    Private Const RestoreGraceSeconds As Integer = 30
    ''' <summary>
    ''' Failed doubles the unreachable backoff from 1 s and caps it here, so the retry delays run 1,
    ''' 2, 4, 8, 16, 32, then 60, 60 and so on.
    ''' </summary>
    Private Const MaxBackoffSeconds As Integer = 60
    Private Const DeniedRetrySeconds As Integer = 60
    ''' <summary>
    ''' Reconcile probes the gateway with Detail when the link is not Ok, or when nothing has been
    ''' heard from it for this long.
    ''' </summary>
    Private Const IdleProbeSeconds As Integer = 60
    ''' <summary>
    ''' Changed saves the open events after this many event operations, so a long reconcile pass
    ''' does not keep many unsaved changes.
    ''' </summary>
    Private Const SaveEveryOperations As Integer = 20

    Private Const PacketVersion As Integer = 6
    ''' <summary>
    ''' A packet holds HeaderRows leading cells, then FieldsPerAlarm cells per alarm; row r starts
    ''' at HeaderRows + r * FieldsPerAlarm, so row 2 starts at 45 and its text is cell 49.
    ''' </summary>
    Private Const HeaderRows As Integer = 5
    Private Const FieldsPerAlarm As Integer = 20
    Private Const FieldAlarmId As Integer = 0
    Private Const FieldAlarmType As Integer = 1
    Private Const FieldGroup As Integer = 2
    Private Const FieldPriority As Integer = 3
    Private Const FieldText As Integer = 4
    Private Const FieldActive As Integer = 5
    Private Const FieldAcked As Integer = 6
    Private Const FieldValue As Integer = 8
    Private Const FieldAlarmTime As Integer = 10
    Private Const FieldLimit As Integer = 15
    ''' <summary>
    ''' The action code sits in packet cell 2. A full packet replaces m_Desired and a new-data
    ''' packet merges into it; any other action is ignored.
    ''' </summary>
    Private Const PacketFullAlarms As Integer = 0
    Private Const PacketNewData As Integer = 1


    ''' <summary>
    ''' A row whose text equals this removes its alarm from m_Desired instead of storing it.
    ''' </summary>
    Private Const DeletedAlarmText As String = "DELETEALARM"

    Private Const NoGroupName As String = "NOGROUP"


    ''' <summary>
    ''' UserTextFor pads its list with blank entries up to this count.
    ''' </summary>
    Private Const UserTextItems As Integer = 11

    ''' <summary>
    ''' Substituted by EventNameFor when an alarm has no node; ApplyPacket blanks every node, so
    ''' every event name uses this value.
    ''' </summary>
    Private Const LocalNetworkNode As String = "localhost"

    ''' <summary>
    ''' Assigned once under s_threadLock and never cleared; DisplayStatus uses Nothing here to tell
    ''' that the forwarder has never started.
    ''' </summary>
    Private Shared s_thread As Thread
    Private Shared ReadOnly s_threadLock As New Object
    ''' <summary>
    ''' Auto-reset: each Set releases a single WaitOne in Run, and several Sets made before the wait
    ''' collapse into one early tick.
    ''' </summary>
    Private Shared ReadOnly s_wake As New AutoResetEvent(False)
    ''' <summary>
    ''' Integer so that Interlocked and Volatile can be used on it; 1 means the settings must be
    ''' reapplied. It starts at 1, and Interrupted reads it to abort a reconcile pass midway.
    ''' </summary>
    Private Shared s_reconfigure As Integer = 1
    ''' <summary>
    ''' Guards s_runtimeActive and s_runtimeGeneration. ReadAlarmData also holds it around
    ''' SyncGetAlarmData, so RuntimeStopping waits for an alarm read in progress to finish.
    ''' </summary>
    Private Shared ReadOnly s_runtimeLock As New Object
    Private Shared s_runtimeActive As Boolean = False
    ''' <summary>
    ''' Incremented by each RuntimeStarted, so Tick detects a Runtime restart and drops stale alarm
    ''' data even if it never saw the inactive period in between.
    ''' </summary>
    Private Shared s_runtimeGeneration As Integer = 0

    ' Status text shown to the user.  Written by the tick.
    Private Shared s_status As String = ""
    ''' <summary>
    ''' The last status written to the log; reset to Nothing while logging is off, so the first
    ''' status after logging resumes is always written.
    ''' </summary>
    Private Shared s_loggedStatus As String = Nothing

    Private Const LogFileName As String = "NorbeTecGateway"

    Friend Shared ReadOnly Property Logging As Boolean
        Get
            Return m_LogTransactionsNorbeTecGateway
        End Get
    End Property

    Friend Shared Sub Log(ByVal text As String)
        If m_LogTransactionsNorbeTecGateway Then LogCustomString(LogFileName, text)
    End Sub

    ''' <summary>
    ''' Raises the generation before waking the thread, so the next Tick sees both the active flag
    ''' and the new generation together.
    ''' </summary>
    Friend Shared Sub RuntimeStarted()
        SyncLock s_runtimeLock
            s_runtimeActive = True
            s_runtimeGeneration += 1
        End SyncLock
        EnsureThread()
        s_wake.Set()
    End Sub

    ''' <summary>
    ''' Does not create the thread; it only wakes an existing one, so Tick can drop its alarm data
    ''' and subscription promptly.
    ''' </summary>
    Friend Shared Sub RuntimeStopping()
        SyncLock s_runtimeLock
            s_runtimeActive = False
        End SyncLock
        s_wake.Set()
    End Sub

    ''' <summary>
    ''' Sets the status right away, so DisplayStatus shows progress before the forwarder thread
    ''' picks up the flag.
    ''' </summary>
    Friend Shared Sub Reconfigure()
        s_status = "Applying settings..."
        Threading.Interlocked.Exchange(s_reconfigure, 1)
        EnsureThread()
        s_wake.Set()
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order: missing license first, then disabled and never started
    ''' (blank), then an empty status that the tick has not yet set.
    ''' </summary>
    Friend Shared Function DisplayStatus() As String
        If LicenseScanned AndAlso Not Licensed() Then Return LicenseMessage
        If Not NorbeTecGatewayOptions.Enable AndAlso s_thread Is Nothing Then Return ""
        If s_status.Length = 0 Then
            If Not NorbeTecGatewayOptions.Enable Then Return ""
            Return "Waiting for Runtime to start"
        End If
        Return s_status
    End Function

    ''' <summary>
    ''' Returns a two-element array, with "ok" or "error" in element 0 and the message in element 1.
    ''' It uses the saved settings with the given host, port and certificate choice, and a client of
    ''' its own, apart from the forwarder thread.
    ''' </summary>
    Friend Shared Function TestConnection(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal host As String, ByVal port As Integer, ByVal apiKey As String, ByVal acceptUntrustedCertificate As Boolean) As String()

        Dim returnValues(1) As String

        Try
            Dim message As String = ""
            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", message, True) Then
                returnValues(0) = "error"
                returnValues(1) = "Invalid Security Access for Testing the NorbeTec Gateway Connection" & vbCrLf & vbCrLf & message
                Return returnValues
            End If

            If LicenseScanned AndAlso Not Licensed() Then
                returnValues(0) = "error"
                returnValues(1) = LicenseMessage
                Return returnValues
            End If

            Dim settings As NorbeTecGatewaySettings = NorbeTecGatewayOptions.Current()
            settings.Host = If(host, "").Trim()
            settings.Port = port
            settings.AcceptUntrustedCertificate = acceptUntrustedCertificate

            ' A blank key tests the saved one.
            If Not String.IsNullOrWhiteSpace(apiKey) Then settings.ApiKey = apiKey.Trim()

            ' IsConfigured covers the host and the saved settings; the upper port bound is checked
            ' here, separately.
            If Not settings.IsConfigured OrElse port > 65535 Then
                returnValues(0) = "error"
                returnValues(1) = "Enter the gateway Host and Port."
                Return returnValues
            End If

            Using client As New NorbeTecGatewayClient(settings)
                Dim result As NorbeTecGatewayResult = client.Detail()

                ' The order matters: a denied key is reported before a transport error, and an
                ' answer that is neither is reported as a non-gateway reply.
                If result.Success Then
                    returnValues(0) = "ok"
                    returnValues(1) = "Connected to " & DescribeGateway(result.Json(), settings.BaseUrl())
                ElseIf result.Denied Then
                    returnValues(0) = "error"
                    returnValues(1) = "The gateway refused the API Key (" & result.Describe() & ")."
                ElseIf result.TransportError.Length > 0 Then
                    returnValues(0) = "error"
                    returnValues(1) = "Could not reach " & settings.BaseUrl() & ":  " & result.TransportError
                Else
                    returnValues(0) = "error"
                    returnValues(1) = settings.BaseUrl() & " answered, but not as a NorbeTec Gateway:  " & result.Describe()
                End If
            End Using
        Catch ex As Exception
            returnValues(0) = "error"
            returnValues(1) = ex.Message
        End Try

        Return returnValues
    End Function

    Private Shared Function Licensed() As Boolean
        Return AlarmNET_License OrElse WebAlarm_License
    End Function

    Private Shared Function RuntimeActive() As Boolean
        SyncLock s_runtimeLock
            Return s_runtimeActive
        End SyncLock
    End Function

    ''' <summary>
    ''' Unwraps a "result" object when present and builds "name version on host", so serverName N,
    ''' completeVersion V and hostName H give "N V on H"; without a server name the fallback is
    ''' returned.
    ''' </summary>
    Private Shared Function DescribeGateway(ByVal detail As Newtonsoft.Json.Linq.JObject, ByVal fallback As String) As String
        If detail Is Nothing Then Return fallback

        Dim result = TryCast(detail("result"), Newtonsoft.Json.Linq.JObject)
        If result IsNot Nothing Then detail = result

        Dim name As String = TokenText(detail("serverName"))
        Dim version As String = TokenText(detail("completeVersion"))
        Dim hostName As String = TokenText(detail("hostName"))
        ' The lower-case key is tried only when hostName is empty.
        If hostName.Length = 0 Then hostName = TokenText(detail("hostname"))

        If name.Length = 0 Then Return fallback

        Dim text As String = name
        If version.Length > 0 Then text &= " " & version
        If hostName.Length > 0 Then text &= " on " & hostName
        Return text
    End Function

    ''' <summary>
    ''' A missing or JSON-null token gives ""; any other token gives its ToString, trimmed.
    ''' </summary>
    Private Shared Function TokenText(ByVal token As Newtonsoft.Json.Linq.JToken) As String
        If token Is Nothing OrElse token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then Return ""
        Return token.ToString().Trim()
    End Function

    ' Lazy start: a forwarder thread only exists once it is needed and stays for
    ' the life of the service.
    Private Shared Sub EnsureThread()
        SyncLock s_threadLock
            If s_thread IsNot Nothing Then Return
            s_thread = New Thread(AddressOf Run)
            s_thread.IsBackground = True
            s_thread.Name = "NorbeTecGatewayForwarder"
            s_thread.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loops for the life of the process; an exception from Tick is logged and the loop continues
    ''' with the next tick.
    ''' </summary>
    Private Shared Sub Run()
        ' Only this thread ever touches the instance, so none of the m_ fields below need locking.
        Dim instance As New ClassNorbeTecGatewayForwarder()
        Do
            Try
                instance.Tick()
            Catch ex As Exception
                If m_LogErrors Then LogError("ClassNorbeTecGatewayForwarder: Tick: " & ex.Message)
                Log("ERROR  Tick: " & ex.Message)
            End Try

            s_wake.WaitOne(TickMilliseconds)
        Loop
    End Sub

    ''' <summary>
    ''' Identifies this forwarder's subscription in m_colAlarmThreadInstanceGUIDs, SyncGetAlarmData
    ''' and RemoveAlarmBroadcasts.
    ''' </summary>
    Private ReadOnly m_Guid As String = "NorbeTecGateway-" & Guid.NewGuid().ToString()
    ''' <summary>
    ''' Stays empty; passed to Reconcile while disabled so that every open event counts as gone and
    ''' is terminated.
    ''' </summary>
    Private ReadOnly m_NoAlarms As New Dictionary(Of String, AlarmState)(StringComparer.Ordinal)
    Private m_Settings As NorbeTecGatewaySettings
    Private m_Client As NorbeTecGatewayClient
    ''' <summary>
    ''' Open events keyed by alarm id. It is Nothing until the first ApplySettings loads it from the
    ''' store, and later replaced only by clearing.
    ''' </summary>
    Private m_Sent As Dictionary(Of String, NorbeTecGatewayEvent)
    Private m_StoreDirty As Boolean
    Private m_UnsavedOperations As Integer
    ''' <summary>
    ''' The alarms that pass the filter, as of the latest packets; Reconcile drives m_Sent toward
    ''' this set.
    ''' </summary>
    Private ReadOnly m_Desired As New Dictionary(Of String, AlarmState)(StringComparer.Ordinal)
    ''' <summary>
    ''' Alarm id mapped to the AlarmTimeTicks of the raise that was rejected; that alarm is not sent
    ''' again until its alarm time changes or the settings are reapplied.
    ''' </summary>
    Private ReadOnly m_Rejected As New Dictionary(Of String, Long)(StringComparer.Ordinal)
    Private m_Subscribed As Boolean
    Private m_LastSubscribeUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Set by the first full packet; Tick does not reconcile before it, so alarms not yet read are
    ''' not mistaken for cleared ones.
    ''' </summary>
    Private m_HaveSnapshot As Boolean
    Private m_GraceUntilUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Starts at -1, below any generation, so the first Tick always resets the alarm state.
    ''' </summary>
    Private m_Generation As Integer = -1
    Private m_Link As LinkState = LinkState.Unknown
    Private m_GatewayName As String = ""
    Private m_FailText As String = ""
    Private m_NextAttemptUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Zero while the link is healthy; Failed grows it and Contacted resets it.
    ''' </summary>
    Private m_BackoffSeconds As Integer
    Private m_LastContactUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' These four flags make each system error logged once and cleared once, rather than on every
    ''' tick.
    ''' </summary>
    Private m_LicenseErrorLogged As Boolean
    Private m_ConnectionErrorLogged As Boolean
    Private m_AuthErrorLogged As Boolean
    Private m_RejectErrorLogged As Boolean

    Private m_WasLogging As Boolean
    ''' <summary>
    ''' Alarm id mapped to the active/acked/time signature last logged, so LogAlarmChanges writes
    ''' only changes.
    ''' </summary>
    Private ReadOnly m_LoggedAlarms As New Dictionary(Of String, String)(StringComparer.Ordinal)

    Private Sub Tick()
        ' Exchange clears the flag atomically, so a Reconfigure that arrives during this tick sets
        ' it again for the next tick and interrupts the current pass.
        Dim mustReconfigure As Boolean = Threading.Interlocked.Exchange(s_reconfigure, 0) = 1 OrElse m_Settings Is Nothing

        ' When logging starts, the settings in effect are written, since the
        ' Settings applied line is not logged while logging is off.
        Dim isLogging As Boolean = Logging
        ' Skipped when reconfiguring, because ApplySettings logs the settings itself.
        If isLogging AndAlso Not m_WasLogging AndAlso Not mustReconfigure Then
            Log("Logging started.  " & DescribeSettings(m_Settings))
        End If
        If Not isLogging Then m_LoggedAlarms.Clear()
        m_WasLogging = isLogging

        If mustReconfigure Then ApplySettings()

        Dim isRuntimeActive As Boolean
        Dim generation As Integer
        SyncLock s_runtimeLock
            isRuntimeActive = s_runtimeActive
            generation = s_runtimeGeneration
        End SyncLock

        ' Stopping or restarting the Runtime discards the alarm data and the subscription but
        ' keeps m_Sent; the open events are reconciled after a new snapshot.
        If Not isRuntimeActive OrElse generation <> m_Generation Then
            ForgetAlarmState()
            m_Generation = generation
        End If

        ' The disabled path still runs, so that open events are terminated on the gateway.
        If Not m_Settings.Enable Then
            ForgetAlarmState()
            CloseEverythingWhileDisabled()
            Return
        End If

        If Not Licensed() Then
            ForgetAlarmState()
            If LicenseScanned AndAlso Not m_LicenseErrorLogged Then
                m_LicenseErrorLogged = True
                LogSystemError(0, True, SystemType, SystemGroup, "License", 1, "NorbeTec Gateway is enabled but requires an active Alarm license.  No alarms are being sent.", False, False, "")
            End If
            SetStatus(LicenseMessage)
            Return
        End If

        If m_LicenseErrorLogged Then
            m_LicenseErrorLogged = False
            LogSystemError(0, False, SystemType, SystemGroup, "License", 1, "Alarm license is active", False, False, "")
        End If

        ' m_Client is Nothing only when the settings are not configured.
        If m_Client Is Nothing Then
            SetStatus("Not configured - enter the gateway Host and Port")
            Return
        End If

        If Not isRuntimeActive Then
            SetStatus("Waiting for Runtime to start" & OpenEventsSuffix())
            Return
        End If

        ' No alarms are read until StartDelayCount reaches StartDelayTarget.
        If StartDelayCount < StartDelayTarget Then
            SetStatus("Waiting for alarm processing to start" & OpenEventsSuffix())
            Return
        End If

        ' ReadAlarmData does nothing until subscribed, so the tick that first subscribes reads no
        ' data; the packets arrive on a later tick.
        ReadAlarmData()
        LogAlarmChanges()
        EnsureSubscribed()

        If Not m_HaveSnapshot Then
            SetStatus("Reading alarms..." & OpenEventsSuffix())
            Return
        End If

        ' m_NextAttemptUtc is MinValue while healthy, so this gate holds back only after a
        ' failure, until its backoff or denied delay has passed.
        If DateTime.UtcNow >= m_NextAttemptUtc Then
            Reconcile(m_Desired, True, True)
            ' SaveStore writes only if something changed, as well as catching up changes left
            ' below the SaveEveryOperations threshold.
            SaveStore(True)
        End If

        SetStatus(LinkStatus())
    End Sub

    Private Sub ApplySettings()
        Dim settings As NorbeTecGatewaySettings = NorbeTecGatewayOptions.Current()

        Log("Settings applied.  " & DescribeSettings(settings))

        ' On the first call the open events are loaded from the store and checked against the
        ' target key they were saved under.
        If m_Sent Is Nothing Then
            Dim storedTarget As String = ""
            m_Sent = NorbeTecGatewayStore.Load(storedTarget)
            Log("Open events carried over from the previous run: " & m_Sent.Count.ToString())

            ' Events opened under a different gateway configuration cannot be
            ' terminated now, so they are abandoned and the fact is recorded.
            If m_Sent.Count > 0 AndAlso storedTarget <> settings.TargetKey() Then
                Log("ERROR  They were opened under a previous gateway configuration (" & storedTarget & ") and were abandoned.")
                LogSystemError(0, True, SystemType, SystemGroup, "Events", 4, m_Sent.Count.ToString() & " event(s) opened under a previous gateway configuration (" & storedTarget & ") were abandoned.  Terminate them on that gateway if they are still open.", False, False, "")
                m_Sent.Clear()
                m_StoreDirty = True
            End If
        ElseIf m_Settings IsNot Nothing AndAlso m_Sent.Count > 0 AndAlso m_Settings.TargetKey() <> settings.TargetKey() Then
            ' The gateway, client host or appl changed while the service was running.  The open events are
            ' terminated on the previous gateway; any that fail are abandoned so the new gateway starts clean.
            Log("The gateway, client host or appl changed: terminating " & m_Sent.Count.ToString() & " open event(s) on the previous gateway (" & m_Settings.BaseUrl() & ")")
            ' This must run before the old client is disposed below, because it terminates through
            ' m_Client, which still points at the previous gateway.
            Dim remaining As Integer = TerminateAllBestEffort()
            If remaining > 0 Then
                Log("ERROR  " & remaining.ToString() & " event(s) could not be terminated there and were abandoned.")
                LogSystemError(0, True, SystemType, SystemGroup, "Events", 4, remaining.ToString() & " event(s) could not be terminated on the previous gateway (" & m_Settings.BaseUrl() & ") and were abandoned.", False, False, "")
            End If
            m_Sent.Clear()
            m_StoreDirty = True
        End If

        ' The new client exists only for configured settings; with m_Client Nothing, Tick reports
        ' that the gateway is not configured.
        If m_Client IsNot Nothing Then m_Client.Dispose()
        m_Client = If(settings.IsConfigured, New NorbeTecGatewayClient(settings), Nothing)
        m_Settings = settings

        ' Everything tied to the old gateway or filter is reset. Setting m_LastSubscribeUtc to
        ' MinValue makes EnsureSubscribed resubscribe with the new filter, and the Unknown link
        ' forces a fresh probe.
        m_Rejected.Clear()
        m_Link = LinkState.Unknown
        m_GatewayName = ""
        m_NextAttemptUtc = DateTime.MinValue
        m_BackoffSeconds = 0
        m_LastSubscribeUtc = DateTime.MinValue
        m_HaveSnapshot = False
        m_Desired.Clear()
        m_LoggedAlarms.Clear()
        ' Persists a cleared m_Sent under the new target key when the branches above changed it.
        SaveStore(True)
    End Sub

    ''' <summary>
    ''' Writes only whether an API key is set, never its value.
    ''' </summary>
    Private Shared Function DescribeSettings(ByVal settings As NorbeTecGatewaySettings) As String
        Return "Enable=" & settings.Enable.ToString() & ", Gateway=" & If(settings.IsConfigured, settings.BaseUrl(), "(not configured)") & ", API Key=" & If(String.IsNullOrEmpty(settings.ApiKey), "(not set)", "(set)") & ", Accept Untrusted Certificate=" & settings.AcceptUntrustedCertificate.ToString() & ", host=" & settings.ClientHost & ", appl=" & settings.AgentAppl & ", Event Format=" & settings.EventFormat() & ", Network Nodes=" & String.Join(", ", settings.NetworkNodes) & ", " & DescribeFilter(settings)
    End Function

    Private Shared Function DescribeFilter(ByVal settings As NorbeTecGatewaySettings) As String
        Return "Alarm Groups=" & If(settings.AlarmGroups.Length = 0, "(all)", String.Join(", ", settings.AlarmGroups)) & ", Priority=" & settings.MinPriority.ToString() & " to " & settings.MaxPriority.ToString() & ", Alarm Types=" & If(settings.AlarmTypes.Length = 0, "(none - no Include switch is on)", String.Join(", ", settings.AlarmTypes))
    End Function

    ''' <summary>
    ''' Reconciles against the empty m_NoAlarms set. honourGrace False skips the restore grace and
    ''' needsRuntime False lets the closing go on while the Runtime is stopped.
    ''' </summary>
    Private Sub CloseEverythingWhileDisabled()
        If m_Sent.Count = 0 Then
            ClearLinkErrors()
            SetStatus("")
            Return
        End If

        ' Without a client the open events cannot be closed, so they are only counted.
        If m_Client Is Nothing Then
            SetStatus(m_Sent.Count.ToString() & " event(s) still open on the gateway")
            Return
        End If

        If DateTime.UtcNow >= m_NextAttemptUtc Then
            Reconcile(m_NoAlarms, False, False)
            SaveStore(True)
        End If

        ' m_Sent is counted again, since the reconcile above may have closed some or all of the
        ' events.
        If m_Sent.Count = 0 Then
            SetStatus("")
        ElseIf m_Link = LinkState.Ok Then
            SetStatus("Closing " & m_Sent.Count.ToString() & " open event(s)")
        Else
            SetStatus(m_Sent.Count.ToString() & " event(s) still open.  " & m_FailText)
        End If
    End Sub

    ''' <summary>
    ''' Counts the events it could not close. It stops at the first failure, leaving the rest
    ''' uncounted as closed: of 5 events, 2 closed then a failure returns 3. It does not touch
    ''' m_Sent; the caller clears it.
    ''' </summary>
    Private Function TerminateAllBestEffort() As Integer
        If m_Client Is Nothing Then Return m_Sent.Count

        Dim remaining As Integer = m_Sent.Count

        For Each ev As NorbeTecGatewayEvent In m_Sent.Values
            Dim result As NorbeTecGatewayResult = m_Client.Terminate(ev.Serial)

            ' A rejected terminate counts as closed.
            If result.Success OrElse result.Rejected Then
                remaining -= 1
                Log("TERMINATE " & If(result.Rejected, "rejected", "accepted") & " for " & ev.AlarmId & " (serial " & ev.Serial & ")" & If(result.Rejected, ": " & result.Describe(), ""))
            Else
                Log("ERROR  TERMINATE of " & ev.AlarmId & " (serial " & ev.Serial & ") failed: " & result.Describe())
                Exit For
            End If
        Next

        Return remaining
    End Function

    ''' <summary>
    ''' Checks its entry in the shared subscription collection under that collection's own lock; a
    ''' missing entry means the subscription must be made again.
    ''' </summary>
    Private Sub EnsureSubscribed()
        Dim present As Boolean
        SyncLock m_colAlarmThreadInstanceGUIDs
            present = m_colAlarmThreadInstanceGUIDs.ContainsKey(m_Guid)
        End SyncLock

        ' The subscription is renewed when its entry is gone, or every ResyncSeconds.
        If present AndAlso m_Subscribed AndAlso (DateTime.UtcNow - m_LastSubscribeUtc).TotalSeconds < ResyncSeconds Then Return
        ' Logs only a fresh subscription, not the periodic renewal.
        If Not present OrElse Not m_Subscribed Then Log("Subscribing to the alarm data.  " & DescribeFilter(m_Settings))
        SecureSyncRefreshAlarmDataWithUserAndFilter(ModuleCommon.ServiceUserName, ModuleCommon.EncryptedServicePassword, m_Guid, m_Settings.AlarmGroups, m_Settings.MinPriority, m_Settings.MaxPriority, m_Settings.AlarmTypes, True, True, True, True, PacketVersion, False, True, False)
        m_Subscribed = True
        m_LastSubscribeUtc = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Unsubscribes and drops the alarm data. Unsubscribe errors are ignored, since the
    ''' subscription flag is already cleared.
    ''' </summary>
    Private Sub ForgetAlarmState()
        If m_Subscribed Then
            m_Subscribed = False
            Try
                RemoveAlarmBroadcasts("", m_Guid)
            Catch
            End Try
        End If

        m_LastSubscribeUtc = DateTime.MinValue

        ' Once the data is empty, later calls return here, so a stopped or disabled forwarder does
        ' not log the drop on every tick.
        If Not m_HaveSnapshot AndAlso m_Desired.Count = 0 Then Return

        m_HaveSnapshot = False
        m_Desired.Clear()
        m_Rejected.Clear()
        m_LoggedAlarms.Clear()
        Log("Alarm data dropped (Runtime stopped, or NorbeTec Gateway disabled or unlicensed).  Open events are kept.")

        ' Marking the open events Restored gives them the restore grace after the next snapshot,
        ' instead of terminating them at once for missing data.
        If m_Sent IsNot Nothing Then
            For Each ev As NorbeTecGatewayEvent In m_Sent.Values
                ev.Restored = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fetches under s_runtimeLock and only while the Runtime is active, so no data is read after
    ''' RuntimeStopping has taken effect.
    ''' </summary>
    Private Sub ReadAlarmData()
        If Not m_Subscribed Then Return

        Dim data As Object()
        SyncLock s_runtimeLock
            If Not s_runtimeActive Then Return
            data = TryCast(SyncGetAlarmData(m_Guid, False), Object())
        End SyncLock
        If data Is Nothing Then Return

        ' Packets start at index 2 of the returned array; one packet's failure is logged and the
        ' remaining packets are still applied.
        For index As Integer = 2 To data.Length - 1
            Try
                ApplyPacket(TryCast(data(index), Object()))
            Catch ex As Exception
                If m_LogErrors Then LogError("ClassNorbeTecGatewayForwarder: ApplyPacket: " & ex.Message)
                Log("ERROR  ApplyPacket: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The signature joins active, acked and alarm ticks: an active, unacknowledged alarm at ticks
    ''' T gives "10T". A differing signature is logged as a change.
    ''' </summary>
    Private Sub LogAlarmChanges()
        If Not Logging OrElse Not m_HaveSnapshot Then Return

        For Each state As AlarmState In m_Desired.Values
            Dim signature As String = (If(state.Active, "1", "0")) & (If(state.Acked, "1", "0")) & state.AlarmTimeTicks.ToString()
            Dim previous As String = Nothing

            If Not m_LoggedAlarms.TryGetValue(state.AlarmId, previous) Then
                Log("Alarm captured: " & DescribeAlarm(state))
            ElseIf previous = signature Then
                Continue For
            Else
                Log("Alarm changed:  " & DescribeAlarm(state))
            End If
            m_LoggedAlarms(state.AlarmId) = signature
        Next

        ' After the loop above, every id in m_Desired is also in m_LoggedAlarms, so equal counts
        ' mean no removed alarms are left to report.
        If m_LoggedAlarms.Count <= m_Desired.Count Then Return

        ' The keys are copied because entries are removed while iterating.
        For Each alarmId As String In New List(Of String)(m_LoggedAlarms.Keys)
            If Not m_Desired.ContainsKey(alarmId) Then
                m_LoggedAlarms.Remove(alarmId)
                Log("Alarm removed:  " & alarmId)
            End If
        Next
    End Sub

    Private Shared Function DescribeAlarm(ByVal state As AlarmState) As String
        Return state.AlarmId & "  group=" & state.Group & ", type=" & state.AlarmType & ", priority=" & state.Priority.ToString(CultureInfo.InvariantCulture) & ", " & If(state.Active, "active", "inactive") & ", " & If(state.Acked, "acknowledged", "not acknowledged") & ", alarm time=" & New DateTime(state.AlarmTimeTicks).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & ", text=" & state.Text
    End Function

    ''' <summary>
    ''' Header cell 3 holds the row count. Rows beyond the packet's length are ignored, and every
    ''' field is read through the Field offsets.
    ''' </summary>
    Private Sub ApplyPacket(ByVal packet As Object())
        If packet Is Nothing OrElse packet.Length < HeaderRows Then Return

        Dim action As Integer = CInt(packet(2))
        If action <> PacketFullAlarms AndAlso action <> PacketNewData Then Return

        Dim rows As Integer = CInt(packet(3))
        ' A full packet replaces m_Desired. The restore grace window starts only with the first
        ' snapshot after a reset, not with every full packet.
        If action = PacketFullAlarms Then
            m_Desired.Clear()
            If Not m_HaveSnapshot Then
                m_HaveSnapshot = True
                m_GraceUntilUtc = DateTime.UtcNow.AddSeconds(RestoreGraceSeconds)
            End If
        End If

        For row As Integer = 0 To rows - 1
            Dim offset As Integer = HeaderRows + row * FieldsPerAlarm
            ' A truncated last row ends the loop instead of reading past the array.
            If offset + FieldsPerAlarm > packet.Length Then Exit For

            Dim state As New AlarmState
            state.AlarmId = TryCast(packet(offset + FieldAlarmId), String)
            If state.AlarmId Is Nothing Then state.AlarmId = ""
            If state.AlarmId.Length = 0 Then Continue For

            ' Every event name is built from the local node.
            state.NetworkNode = ""

            state.Text = TryCast(packet(offset + FieldText), String)
            If state.Text Is Nothing Then state.Text = ""
            state.Active = CBool(packet(offset + FieldActive))
            state.Acked = CBool(packet(offset + FieldAcked))

            ' A non-DateTime time cell leaves AlarmTimeTicks and AlarmDateMs at 0.
            If TypeOf packet(offset + FieldAlarmTime) Is DateTime Then
                Dim alarmTime As DateTime = CDate(packet(offset + FieldAlarmTime))
                state.AlarmTimeTicks = alarmTime.Ticks
                state.AlarmDateMs = EpochMilliseconds(alarmTime)
            End If

            ' The remaining fields are read as text.
            state.AlarmType = PacketText(packet(offset + FieldAlarmType))
            state.Group = PacketText(packet(offset + FieldGroup))
            ' A failed parse leaves Priority at 0, since TryParse sets its result to 0 on failure.
            Double.TryParse(PacketText(packet(offset + FieldPriority)), NumberStyles.Float, CultureInfo.InvariantCulture, state.Priority)
            state.Value = PacketText(packet(offset + FieldValue))
            state.Limit = PacketText(packet(offset + FieldLimit))

            Dim prior As AlarmState = Nothing
            ' Only a row with a newer or equal alarm time replaces what is held, and this includes
            ' delete rows: with ticks 100 held, a row with ticks 90 is ignored.
            If Not m_Desired.TryGetValue(state.AlarmId, prior) OrElse prior.AlarmTimeTicks <= state.AlarmTimeTicks Then
                If state.Text = DeletedAlarmText Then
                    m_Desired.Remove(state.AlarmId)
                Else
                    m_Desired(state.AlarmId) = state
                End If
            End If
        Next

        If action = PacketFullAlarms AndAlso Logging Then
            Dim active As Integer = 0
            For Each state As AlarmState In m_Desired.Values
                If state.Active Then active += 1
            Next
            Log("Alarm snapshot received: " & m_Desired.Count.ToString() & " alarm(s) pass the filter, " & active.ToString() & " active")
        End If
    End Sub

    ''' <summary>
    ''' Formats numbers with the invariant culture, so priorities parse back the same on any machine
    ''' locale, for example 2.5 rather than 2,5.
    ''' </summary>
    Private Shared Function PacketText(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)

        Dim n As IFormattable = TryCast(value, IFormattable)
        If n IsNot Nothing Then Return n.ToString(Nothing, CultureInfo.InvariantCulture)

        Return value.ToString()
    End Function

    ''' <summary>
    ''' A non-UTC value is first converted from local time. The result is the millisecond distance
    ''' from dt1970, rounded to the nearest whole number by Convert.ToInt64.
    ''' </summary>
    Private Shared Function EpochMilliseconds(ByVal value As DateTime) As Long
        If value.Kind <> DateTimeKind.Utc Then value = value.ToUniversalTime()
        Return Convert.ToInt64(value.Subtract(dt1970).TotalMilliseconds)
    End Function

    ''' <summary>
    ''' First pass: settle each open event, terminating or acknowledging it. Second pass: initiate
    ''' each active alarm that has no open event. Any failed send returns at once, leaving the
    ''' remaining work for after the backoff.
    ''' </summary>
    Private Sub Reconcile(ByVal desired As Dictionary(Of String, AlarmState), ByVal honourGrace As Boolean, ByVal needsRuntime As Boolean)
        Dim now As DateTime = DateTime.UtcNow

        If m_Link <> LinkState.Ok OrElse (now - m_LastContactUtc).TotalSeconds >= IdleProbeSeconds Then
            If Not Probe() Then Return
        End If

        ' The list is copied because SendTerminate removes from m_Sent during the loop.
        For Each ev As NorbeTecGatewayEvent In New List(Of NorbeTecGatewayEvent)(m_Sent.Values)
            If Interrupted(needsRuntime) Then Return

            Dim state As AlarmState = Nothing
            Dim terminate As Boolean = False
            Dim reason As String = ""

            If Not desired.TryGetValue(ev.AlarmId, state) Then
                ' A missing alarm is kept only while grace is honoured for a restored event: with
                ' a snapshot at S, a tick at S+10 s keeps it and one at S+30 s terminates it.
                terminate = (Not honourGrace OrElse Not ev.Restored OrElse now >= m_GraceUntilUtc)
                reason = If(desired Is m_NoAlarms, "NorbeTec Gateway is disabled", "the alarm is no longer in the alarm data")
            ElseIf Not state.Active Then
                terminate = True
                reason = "the alarm is inactive"
            ElseIf state.AlarmTimeTicks <> ev.AlarmTimeTicks Then
                terminate = True
                reason = "the alarm was raised again"
            Else
                ' A matched event is current again, so it no longer gets the restore grace.
                ev.Restored = False
                If state.Acked AndAlso Not ev.AckSent Then
                    If Not SendAcknowledge(ev) Then Return
                End If
            End If
            If terminate AndAlso Not SendTerminate(ev, reason) Then Return
        Next

        Dim blocked As Integer = 0
        For Each state As AlarmState In desired.Values
            If state.Active AndAlso Not m_Sent.ContainsKey(state.AlarmId) Then
                Dim rejectedTicks As Long
                ' An alarm rejected for this same raise is skipped and only counted.
                If m_Rejected.TryGetValue(state.AlarmId, rejectedTicks) AndAlso rejectedTicks = state.AlarmTimeTicks Then
                    blocked += 1
                Else
                    If Interrupted(needsRuntime) Then Return
                    If Not SendInitiate(state) Then Return
                    ' SendInitiate returns True after a rejection too, so membership in m_Rejected
                    ' tells whether this alarm has just been rejected.
                    If m_Rejected.ContainsKey(state.AlarmId) Then blocked += 1
                End If
            End If
        Next

        ' No active alarm is held back by an earlier rejection any more.
        If blocked = 0 AndAlso m_Rejected.Count > 0 Then m_Rejected.Clear()
        ' The all-clear system error is logged once, after the last rejection clears.
        If m_Rejected.Count = 0 AndAlso m_RejectErrorLogged Then
            m_RejectErrorLogged = False
            LogSystemError(0, False, SystemType, SystemGroup, "Event Rejected", 3, "No alarms are being rejected by the gateway", False, False, "")
        End If
    End Sub

    ''' <summary>
    ''' Checked before each send, so a Reconfigure, or a stopped Runtime when needsRuntime is set,
    ''' ends a long pass between requests.
    ''' </summary>
    Private Function Interrupted(ByVal needsRuntime As Boolean) As Boolean
        If Volatile.Read(s_reconfigure) = 1 Then Return True
        If needsRuntime AndAlso Not RuntimeActive() Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True tells Reconcile to go on and False to stop. A name too long for the gateway is rejected
    ''' here without sending any request.
    ''' </summary>
    Private Function SendInitiate(ByVal state As AlarmState) As Boolean
        Dim name As String = EventNameFor(state)
        If name.Length > NorbeTecGatewayClient.MaxEventNameLength Then
            Reject(state, "the event name " & name & " is longer than the " & NorbeTecGatewayClient.MaxEventNameLength.ToString() & " characters the gateway accepts")
            Return True
        End If

        Dim result As NorbeTecGatewayResult = m_Client.Initiate(m_Settings.ClientHost, name, UserTextFor(state))
        If result.Success Then
            Contacted()
            Dim ev As New NorbeTecGatewayEvent
            ev.AlarmId = state.AlarmId
            ev.Serial = result.SerialNumber
            ev.AlarmTimeTicks = state.AlarmTimeTicks
            m_Sent(ev.AlarmId) = ev
            m_Rejected.Remove(ev.AlarmId)
            Log("INITIATE accepted for " & ev.AlarmId & ": serial " & ev.Serial)
            Changed()

            ' An alarm already acknowledged when first sent is acknowledged right after its
            ' INITIATE.
            If state.Acked Then Return SendAcknowledge(ev)
            Return True
        End If

        If result.Rejected Then
            ' The gateway answered and refused this alarm.
            Contacted()
            Reject(state, result.Describe())
            Return True
        End If

        Return Failed(result)
    End Function

    ''' <summary>
    ''' A rejected acknowledge still sets AckSent, so it is never retried for that event.
    ''' </summary>
    Private Function SendAcknowledge(ByVal ev As NorbeTecGatewayEvent) As Boolean
        Dim result As NorbeTecGatewayResult = m_Client.Acknowledge(ev.Serial, Nothing)

        If result.Success OrElse result.Rejected Then
            Contacted()
            If result.Rejected AndAlso m_LogErrors Then LogError("NorbeTec Gateway: ACKNOWLEDGE of " & ev.AlarmId & " (serial " & ev.Serial & ") was rejected: " & result.Describe())
            Log("ACKNOWLEDGE " & If(result.Rejected, "rejected", "accepted") & " for " & ev.AlarmId & " (serial " & ev.Serial & ")" & If(result.Rejected, ": " & result.Describe(), ""))
            ev.AckSent = True
            Changed()
            Return True
        End If

        Return Failed(result)
    End Function

    ''' <summary>
    ''' The event leaves m_Sent when the terminate is accepted and also when it is rejected; only a
    ''' failure keeps it for a retry.
    ''' </summary>
    Private Function SendTerminate(ByVal ev As NorbeTecGatewayEvent, ByVal reason As String) As Boolean
        Log("Terminating " & ev.AlarmId & " (serial " & ev.Serial & "): " & reason)
        Dim result As NorbeTecGatewayResult = m_Client.Terminate(ev.Serial)
        If result.Success OrElse result.Rejected Then
            Contacted()
            If result.Rejected AndAlso m_LogErrors Then LogError("NorbeTec Gateway: TERMINATE of " & ev.AlarmId & " (serial " & ev.Serial & ") was rejected: " & result.Describe())
            Log("TERMINATE " & If(result.Rejected, "rejected", "accepted") & " for " & ev.AlarmId & " (serial " & ev.Serial & ")" & If(result.Rejected, ": " & result.Describe(), ""))
            m_Sent.Remove(ev.AlarmId)
            Changed()
            Return True
        End If

        Return Failed(result)
    End Function

    ''' <summary>
    ''' Blank nodes and groups are replaced before the settings build the name, so the name never
    ''' has an empty part.
    ''' </summary>
    Private Function EventNameFor(ByVal state As AlarmState) As String
        Dim node As String = If(String.IsNullOrWhiteSpace(state.NetworkNode), LocalNetworkNode, state.NetworkNode)
        Dim group As String = If(String.IsNullOrWhiteSpace(state.Group), NoGroupName, state.Group)
        Return m_Settings.EventName(node, group, state.AlarmId, state.AlarmType)
    End Function

    ''' <summary>
    ''' JsonConvert formats the priority and the acked flag, giving for example "2.0" and "true".
    ''' The six entries are padded with five blanks to reach UserTextItems.
    ''' </summary>
    Private Shared Function UserTextFor(ByVal state As AlarmState) As String()
        ' The alarm text first, then label: value pairs, padded to UserTextItems entries.
        Dim items As New List(Of String)(New String() {
            state.Text,
            "priority: " & JsonConvert.ToString(state.Priority),
            "acked: " & JsonConvert.ToString(state.Acked),
            "limit: " & state.Limit,
            "value: " & state.Value,
            "alarmdate: " & state.AlarmDateMs.ToString(CultureInfo.InvariantCulture)})

        While items.Count < UserTextItems
            items.Add("")
        End While

        Return items.ToArray()
    End Function

    ''' <summary>
    ''' Records which raise was refused, so Reconcile skips that raise, and sets the flag that later
    ''' logs the all-clear.
    ''' </summary>
    Private Sub Reject(ByVal state As AlarmState, ByVal reason As String)
        m_Rejected(state.AlarmId) = state.AlarmTimeTicks
        m_RejectErrorLogged = True
        Log("ERROR  Alarm " & state.AlarmId & " was not sent to the gateway: " & reason & ".  It is not tried again until the alarm is raised again or the settings change.")
        LogSystemError(0, True, SystemType, SystemGroup, "Event Rejected", 3, "Alarm " & state.AlarmId & " was not sent to the gateway: " & reason, False, False, "")
    End Sub

    ''' <summary>
    ''' Any answer from the gateway, even a rejection, counts as contact; only a success refreshes
    ''' the gateway name used in the status.
    ''' </summary>
    Private Function Probe() As Boolean
        Dim result As NorbeTecGatewayResult = m_Client.Detail()
        If result.Success Then
            m_GatewayName = DescribeGateway(result.Json(), "")
            Contacted()
            Return True
        End If
        If result.Rejected Then
            ' The gateway answered.
            Contacted()
            Return True
        End If
        Return Failed(result)
    End Function

    ''' <summary>
    ''' Only the change to Ok resets the backoff and clears the errors, so the gateway-answering
    ''' line is logged once per recovery.
    ''' </summary>
    Private Sub Contacted()
        m_LastContactUtc = DateTime.UtcNow
        If m_Link <> LinkState.Ok Then
            m_Link = LinkState.Ok
            m_BackoffSeconds = 0
            m_NextAttemptUtc = DateTime.MinValue
            m_FailText = ""
            Log("Gateway is answering" & If(m_GatewayName.Length > 0, ": " & m_GatewayName, ""))
            ClearLinkErrors()
        End If
    End Sub

    Private Sub ClearLinkErrors()
        If m_ConnectionErrorLogged Then
            m_ConnectionErrorLogged = False
            LogSystemError(0, False, SystemType, SystemGroup, "Connection", 1, "Connected", False, False, "")
        End If
        If m_AuthErrorLogged Then
            m_AuthErrorLogged = False
            LogSystemError(0, False, SystemType, SystemGroup, "Authentication", 2, "API Key accepted", False, False, "")
        End If
    End Sub

    ''' <summary>
    ''' Always returns False, so callers stop the pass. A denied key waits the fixed
    ''' DeniedRetrySeconds; any other failure waits the growing backoff.
    ''' </summary>
    Private Function Failed(ByVal result As NorbeTecGatewayResult) As Boolean
        If result.Denied Then
            m_FailText = "The gateway refused the API Key (" & result.Describe() & ")"
            m_NextAttemptUtc = DateTime.UtcNow.AddSeconds(DeniedRetrySeconds)
            If Not m_AuthErrorLogged Then
                m_AuthErrorLogged = True
                LogSystemError(0, True, SystemType, SystemGroup, "Authentication", 2, m_FailText & ".  No alarms are being sent.", False, False, "")
            End If
            m_Link = LinkState.Denied
        Else
            m_BackoffSeconds = If(m_BackoffSeconds <= 0, 1, Math.Min(MaxBackoffSeconds, m_BackoffSeconds * 2))
            m_FailText = "Gateway unreachable: " & result.Describe()
            m_NextAttemptUtc = DateTime.UtcNow.AddSeconds(m_BackoffSeconds)
            If Not m_ConnectionErrorLogged Then
                m_ConnectionErrorLogged = True
                LogSystemError(0, True, SystemType, SystemGroup, "Connection", 1, "Cannot reach the gateway at " & m_Settings.BaseUrl() & ": " & result.Describe(), False, False, "")
            End If
            m_Link = LinkState.Unreachable
        End If

        ' The wait is rounded up to whole seconds and never shown below 0.
        If Logging Then Log("ERROR  " & m_FailText & ".  Next attempt in " & Math.Max(0, CInt(Math.Ceiling((m_NextAttemptUtc - DateTime.UtcNow).TotalSeconds))).ToString() & " s.")
        Return False
    End Function

    ''' <summary>
    ''' While the link is not Ok, an empty failure text means no attempt has failed yet since the
    ''' last reset.
    ''' </summary>
    Private Function LinkStatus() As String
        If m_Link <> LinkState.Ok Then
            If m_FailText.Length = 0 Then Return "Connecting..."
            Return m_FailText & OpenEventsSuffix()
        End If

        Dim status As String = "Connected"
        If m_GatewayName.Length > 0 Then status &= " to " & m_GatewayName
        status &= " - " & m_Sent.Count.ToString() & If(m_Sent.Count = 1, " open event", " open events")
        If m_Rejected.Count > 0 Then status &= ", " & m_Rejected.Count.ToString() & " rejected by the gateway (see System Errors)"
        Return status
    End Function

    Private Function OpenEventsSuffix() As String
        If m_Sent Is Nothing OrElse m_Sent.Count = 0 Then Return ""
        Return " - " & m_Sent.Count.ToString() & If(m_Sent.Count = 1, " open event", " open events")
    End Function

    ''' <summary>
    ''' Shared, because DisplayStatus reads s_status from other threads; only status changes are
    ''' logged.
    ''' </summary>
    Private Shared Sub SetStatus(ByVal text As String)
        s_status = text
        If Not Logging Then
            s_loggedStatus = Nothing
        ElseIf Not String.Equals(text, s_loggedStatus, StringComparison.Ordinal) Then
            s_loggedStatus = text
            Log("Status: " & If(text.Length = 0, "Disabled", text))
        End If
    End Sub

    Private Sub Changed()
        m_StoreDirty = True
        m_UnsavedOperations += 1
        If m_UnsavedOperations >= SaveEveryOperations Then SaveStore(True)
    End Sub

    ''' <summary>
    ''' If the save fails, the dirty flag stays set, so the next SaveStore(True) tries again.
    ''' </summary>
    Private Sub SaveStore(ByVal onlyIfDirty As Boolean)
        If onlyIfDirty AndAlso Not m_StoreDirty Then Return
        If m_Sent Is Nothing OrElse m_Settings Is Nothing Then Return

        If NorbeTecGatewayStore.Save(m_Settings.TargetKey(), m_Sent.Values) Then
            m_StoreDirty = False
            m_UnsavedOperations = 0
            Log("Open events saved: " & m_Sent.Count.ToString())
        Else
            Log("ERROR  The open events could not be saved.")
        End If
    End Sub

    ''' <summary>
    ''' One alarm's state as read from a packet; AlarmTimeTicks tells one raise of an alarm from the
    ''' next.
    ''' </summary>
    Private NotInheritable Class AlarmState
        Friend AlarmId As String = ""
        Friend Text As String = ""
        Friend Active As Boolean
        Friend Acked As Boolean
        Friend AlarmTimeTicks As Long
        Friend AlarmType As String = ""
        Friend Group As String = ""
        Friend Priority As Double
        Friend Value As String = ""
        Friend Limit As String = ""
        Friend AlarmDateMs As Long
        Friend NetworkNode As String = ""
    End Class

    ''' <summary>
    ''' Unknown after ApplySettings, so Reconcile probes the gateway before its first send.
    ''' </summary>
    Private Enum LinkState
        Unknown
        Ok
        Unreachable
        Denied
    End Enum

End Class
