' Polls an SNMP agent for the OIDs of configured tags on one background worker thread and pushes
' each value and quality to the tags' callbacks. Interface-thread methods only stage new settings
' and tags under a lock, or queue device reads, writes and traps, then set a wake event. Each
' worker pass runs in a fixed order: pending setup, force flags, trap subscription, then, only
' when licensed, traps, writes, device reads and due poll groups. Tags are indexed by OID text and
' grouped by polling rate, and reads are batched by an effective per-request OID limit that
' shrinks when the agent answers tooBig. A failed read marks every tag Bad and puts the channel
' offline, from where it retries, alternating addresses when failover is allowed.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Globalization
Imports Lextm.SharpSnmpLib

'=============================================================================================
' One named SNMP channel. It owns one agent client, the configured tags and the poll groups
' by rate, and runs a private worker thread that sleeps until the next group is due.
'
' FAILOVER - When failover is enabled and a failover address is set, the channel switches to
' the other address each time the agent stops answering. The ForceFailover / ForcePrimary
' flags, set from the device's environment tag, hold polling on the failover or on the
' primary address.
'=============================================================================================
Friend Class ClassSNMPChannel
    Implements IDriverChannel

    'DRIVER SETUP VARIABLES ARE POSTED AS:
    '   1 - Name - String
    '   2 - IP Address - String
    '   3 - Port - Integer
    '   4 - Version (ClassOASProperties.SNMPVersions) - Integer
    '   5 - Read Community - String
    '   6 - Write Community - String
    '   7 - V3 User - String
    '   8 - V3 Auth Protocol (ClassOASProperties.SNMPAuthProtocols) - Integer
    '   9 - V3 Auth Password - String
    '  10 - V3 Privacy Protocol (ClassOASProperties.SNMPPrivProtocols) - Integer
    '  11 - V3 Privacy Password - String
    '  12 - V3 Context Name - String
    '  13 - Max OIDs Per Request - Integer
    '  14 - Max Repetitions - Integer
    '  15 - Timeout - Integer (ms)
    '  16 - Retries - Integer
    '  17 - Enable Failover - Boolean
    '  18 - Failover IP Address - String
    '  19 - Check To Return To Online Rate - Double (seconds)
    '  20 - Receive Traps - Boolean
    '  21 - Trap Port - Integer
    Friend Const InfoSize As Integer = 22
    ''' <summary>
    ''' Positions in the DriverInterfaceInfo array, matching the numbered list above;
    ''' Settings.FromInfo reads positions 2 to 21, and the shown code never reads InfoName or
    ''' position 0.
    ''' </summary>
    Friend Const InfoName As Integer = 1
    Friend Const InfoIPAddress As Integer = 2
    Friend Const InfoPort As Integer = 3
    Friend Const InfoVersion As Integer = 4
    Friend Const InfoReadCommunity As Integer = 5
    Friend Const InfoWriteCommunity As Integer = 6
    Friend Const InfoV3User As Integer = 7
    Friend Const InfoV3AuthProtocol As Integer = 8
    Friend Const InfoV3AuthPassword As Integer = 9
    Friend Const InfoV3PrivProtocol As Integer = 10
    Friend Const InfoV3PrivPassword As Integer = 11
    Friend Const InfoV3ContextName As Integer = 12
    Friend Const InfoMaxOidsPerRequest As Integer = 13
    Friend Const InfoMaxRepetitions As Integer = 14
    Friend Const InfoTimeout As Integer = 15
    Friend Const InfoRetries As Integer = 16
    Friend Const InfoEnableFailover As Integer = 17
    Friend Const InfoFailoverIPAddress As Integer = 18
    Friend Const InfoCheckToReturnToOnlineRate As Integer = 19
    Friend Const InfoReceiveTraps As Integer = 20
    Friend Const InfoTrapPort As Integer = 21

    ' a request rejected by an OID the agent does not have is remembered for a short time so
    ' the agent is not asked about an OID it does not know every scan
    Private Const V1BadOidRetrySeconds As Integer = 60
    ''' <summary>
    ''' Floor for the delay between offline retries: with Check To Return To Online Rate set to 2
    ''' seconds the next attempt still waits 5 seconds.
    ''' </summary>
    Private Const MinOfflineRetrySeconds As Integer = 5
    ' a device with no tags still needs to know if the agent is answering
    Private Const HealthCheckSeconds As Integer = 30
    ' a failed trap subscription (port in use, no driver-service) is re-tried at this rate
    Private Const TrapRetrySeconds As Integer = 30

    ''' <summary>
    ''' Used in the thread name, in every log and alarm source, and as the first element of each
    ''' value callback payload.
    ''' </summary>
    Private ReadOnly m_Name As String
    ''' <summary>
    ''' Guards only the two pending fields below; all worker-only state is touched without a lock.
    ''' </summary>
    Private ReadOnly m_Lock As New Object

    'SETUP / TAGS INTERFACE (protected by m_Lock)
    Private m_PendingSettings As Settings
    ''' <summary>
    ''' A complete replacement tag list, or Nothing when no new configuration is waiting; the worker
    ''' takes and clears it in one locked step.
    ''' </summary>
    Private m_PendingTags As List(Of SnmpTag)

    'DEVICE READ ITEMS / WRITES (interface thread -> worker thread)
    Private ReadOnly m_PendingDeviceReads As New Concurrent.ConcurrentQueue(Of ClassDriverInterfaceTagAndDelegate)
    ''' <summary>
    ''' Each entry is the raw driver-specific write array; positions 2 to 4 are read by
    ''' ProcessWrites and positions 11 to 16 by CompleteWrite.
    ''' </summary>
    Private ReadOnly m_Writes As New Concurrent.ConcurrentQueue(Of Object())
    ''' <summary>
    ''' AutoResetEvent keeps a Set that arrives during a worker pass, so the next WaitOne returns at
    ''' once and queued work is not left waiting for the timeout.
    ''' </summary>
    Private ReadOnly m_Wake As New AutoResetEvent(False)
    Private ReadOnly m_Thread As Thread
    ''' <summary>
    ''' Checked at the top and bottom of each worker pass and between batches and groups, so a stop
    ''' takes effect without finishing a long read.
    ''' </summary>
    Private m_Stop As Boolean

    'WORKER-THREAD ONLY STATE
    Private m_Settings As Settings
    ''' <summary>
    ''' Nothing while no settings have arrived or when the last BuildClient failed; polling, device
    ''' reads and writes all treat Nothing as unavailable.
    ''' </summary>
    Private m_Client As SNMPAgentClient
    ''' <summary>
    ''' Non-empty after a failed BuildClient; it stops MarkAnswering from clearing the
    ''' communications error and is given as the failure reason for writes and device reads.
    ''' </summary>
    Private m_ClientError As String = ""
    ''' <summary>
    ''' Chooses which address BuildClient connects to; reset to the primary whenever the setup
    ''' signature changes.
    ''' </summary>
    Private m_UsingFailover As Boolean
    ' force flags set from the device's environment tag:
    '     - ForceFailover = poll the failover address only
    '     - ForcePrimary = poll the primary address only (no failover alternation)
    '     - ForceFailoverChanged = set when either flag changes, cleared once applied
    Private m_ForceFailover As Boolean
    ''' <summary>
    ''' Set by either force-flag setter and cleared by ApplyForceFailover once the flags have been
    ''' looked at.
    ''' </summary>
    Private m_ForceFailoverChanged As Boolean
    Private m_ForcePrimary As Boolean
    ''' <summary>
    ''' Starts from Max OIDs Per Request and only shrinks on tooBig answers; it returns to the
    ''' configured value only when the setup signature changes.
    ''' </summary>
    Private m_EffectiveMaxOids As Integer = 20
    ''' <summary>
    ''' The current tag list; a replacement list from TagConfigChange takes over here and keeps
    ''' values of matching tags.
    ''' </summary>
    Private m_Tags As New List(Of SnmpTag)
    ''' <summary>
    ''' Maps OID text to every tag on that OID, so one read value reaches several tags; rebuilt by
    ''' RebuildIndex and extended by ProcessDeviceReads.
    ''' </summary>
    Private m_TagsByOid As New Dictionary(Of String, List(Of SnmpTag))
    ''' <summary>
    ''' One group per distinct polling rate, ordered from fastest to slowest.
    ''' </summary>
    Private m_Groups As New List(Of PollGroup)
    ' last SnmpType code read or written for an OID ("1.3.6.1....") - needed to re-write a
    ' value and to give the correct type code back for an untyped write.
    Private ReadOnly m_LastTypes As New Dictionary(Of String, SnmpType)
    ' OIDs recently rejected as noSuchName (v1 only) - skipped until the time passes.
    Private ReadOnly m_V1BadUntil As New Dictionary(Of String, Date)
    ''' <summary>
    ''' True after a failed read until a later read answers; while set every group is read on each
    ''' retry rather than on its own schedule.
    ''' </summary>
    Private m_Offline As Boolean
    ' license state: SNMP tags are not driven while the system is unlicensed.
    Private m_Unlicensed As Boolean
    ''' <summary>
    ''' When the next offline retry may run; set by GoOffline and pulled forward by a received trap.
    ''' </summary>
    Private m_NextOnlineAttempt As Date
    ''' <summary>
    ''' Throttles CheckAgentWithoutTags to one probe per HealthCheckSeconds while online;
    ''' Date.MinValue forces an immediate probe.
    ''' </summary>
    Private m_NextHealthCheck As Date
    ''' <summary>
    ''' Error items currently active; SetError logs only when an item enters or leaves this set.
    ''' </summary>
    Private ReadOnly m_ActiveErrors As New HashSet(Of String)

    'TRAP RECEPTION (worker thread only, except the queue filled from the UDP thread)
    Private ReadOnly m_Traps As New Concurrent.ConcurrentQueue(Of SNMPTrapEvent)
    ' the Receive Traps settings most recently seen while applying the pending setup
    Private m_TrapSettings As Settings
    ' what the channel SHOULD be receiving on is compared with what it IS receiving on
    Private m_TrapSig As String = ""
    ''' <summary>
    ''' True only after SNMPTrapHub.Subscribe succeeded for m_TrapSig; a False value with an
    ''' unchanged signature is re-tried after m_TrapRetryAt.
    ''' </summary>
    Private m_TrapSubscribed As Boolean
    Private m_TrapRetryAt As Date
    ''' <summary>
    ''' Counts every dequeued trap, whether or not it updated any tag.
    ''' </summary>
    Private m_TrapsReceived As Long

    'PER-OID TAG DELIVERY STATUS (written by the worker thread after every read, read by tag
    '  diagnostics from the interface thread)
    Private ReadOnly m_OidStatus As New Concurrent.ConcurrentDictionary(Of String, OidStatus)(StringComparer.Ordinal)

    ''' <summary>
    ''' Read from other threads through Volatile, as is m_Connected below; it stays set from a
    ''' failed read or a failed client build until an answer or license change clears it.
    ''' </summary>
    Private m_CommError As Boolean
    Private m_Connected As Boolean

    '=========================================================================================
    ' Main-interface thread
    '=========================================================================================
    Friend Sub New(NewName As String)
        ' The worker starts immediately; until settings arrive it finds no client and no groups
        ' and sleeps in one-second steps.
        m_Name = NewName
        m_Thread = New Thread(AddressOf WorkerLoop) With {.IsBackground = True, .Name = "SNMP-" & NewName}
        m_Thread.Start()
    End Sub

    ''' <summary>
    ''' Parses the array on the calling thread so a malformed setup is logged at once; only the
    ''' newest pending settings are kept if several arrive before the worker runs.
    ''' </summary>
    Friend Sub UpdateDriverInterfaceInfo(DriverInterfaceInfo() As Object) Implements IDriverChannel.UpdateDriverInterfaceInfo
        Try
            Dim s = Settings.FromInfo(DriverInterfaceInfo)
            SyncLock m_Lock
                m_PendingSettings = s
            End SyncLock
            ' SetError is shared by both threads, which is why it locks m_ActiveErrors.
            SetError("Configuration - 001", 1, False, "Channel: UpdateDriverInterfaceInfo: OK")
            m_Wake.Set()
        Catch ex As Exception
            SetError("Configuration - 001", 1, True, "Channel: UpdateDriverInterfaceInfo: Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a full replacement tag list from the SNMP tags only; entries with too little driver
    ''' data are dropped, while tags with a non-numeric OID are kept with Oid Nothing so the worker
    ''' can report them Bad.
    ''' </summary>
    Friend Sub TagConfigChange(DevicesForTagsKeys() As String, DevicesForTagsValues() As ClassDriverInterfaceTagAndDelegate)
        Dim fresh As New List(Of SnmpTag)
        For i As Integer = 0 To DevicesForTagsValues.Length - 1
            Dim td = DevicesForTagsValues(i)
            If td Is Nothing OrElse td.DataSource <> ClassParameter.ParameterSourceType.SNMP Then Continue For
            Dim t = ToSnmpTag(td)
            If t IsNot Nothing Then fresh.Add(t)
        Next
        SyncLock m_Lock
            m_PendingTags = fresh
        End SyncLock
        LogTransaction("TagConfigChange: " & fresh.Count.ToString & " SNMP tag(s)")
        m_Wake.Set()
    End Sub

    ''' <summary>
    ''' Only queues the requests; the worker reads each requested OID once on its next pass and
    ''' answers through the tags' callbacks.
    ''' </summary>
    Friend Sub UpdateDeviceReadItems(localArrayOfItems() As ClassDriverInterfaceTagAndDelegate)
        For Each td In localArrayOfItems
            If td Is Nothing OrElse td.DataSource <> ClassParameter.ParameterSourceType.SNMP Then Continue For
            m_PendingDeviceReads.Enqueue(td)
        Next
        m_Wake.Set()
    End Sub

    ''' <summary>
    ''' The write is completed later on the worker thread through CompleteWrite, whatever the
    ''' outcome.
    ''' </summary>
    Friend Sub WriteValue(DriverSpecificInfo() As Object) Implements IDriverChannel.WriteValue
        m_Writes.Enqueue(DriverSpecificInfo)
        m_Wake.Set()
    End Sub

    Friend Sub Shutdown() Implements IDriverChannel.Shutdown
        Shutdown(False)
    End Sub

    ''' <summary>
    ''' Sets the stop flag and wakes the worker, then waits at least 5 seconds or twice the timeout,
    ''' whichever is larger; with a 4000 ms timeout the join waits up to 8000 ms. The join is
    ''' skipped when called from the worker itself, which could not wait for its own end.
    ''' </summary>
    Friend Sub Shutdown(RestartShutdown As Boolean)
        m_Stop = True
        m_Wake.Set()
        Try
            If Thread.CurrentThread IsNot m_Thread Then m_Thread.Join(Math.Max(5000, If(m_Settings Is Nothing, 0, m_Settings.TimeoutMs * 2)))
        Catch
        End Try
        'FAIL ANYTHING STILL QUEUED SO THE INTERFACE THREAD DOES NOT WAIT FOREVER
        Do
            ' Writes still queued after the worker stopped are failed here so their waiting
            ' callers receive an answer.
            Dim pending As Object() = Nothing
            If Not m_Writes.TryDequeue(pending) Then Exit Do
            CompleteWrite(pending, False, "driver stopped")
        Loop
        ' Marks tags Bad, drops the connected state and the trap subscription, and clears an
        ' active license alarm so it does not remain raised after the channel is gone.
        MarkAllBad()
        Volatile.Write(m_Connected, False)
        SNMPTrapHub.Unsubscribe(Me)
        If m_Unlicensed Then
            m_Unlicensed = False
            RaiseLicenseAlarm(False, m_Name & " Shutdown")
        End If
        LogTransaction("Shutdown" & If(RestartShutdown, " (restart)", ""))
    End Sub

    ''' <summary>
    ''' Needs at least four driver-data entries: position 1 holds the OID text, 2 the write type and
    ''' 3 the polling rate in seconds. A text that does not parse still yields a tag, with Oid
    ''' Nothing.
    ''' </summary>
    Private Function ToSnmpTag(td As ClassDriverInterfaceTagAndDelegate) As SnmpTag
        Dim info = td.DriverInterfaceData
        If info Is Nothing OrElse info.Length < 4 Then Return Nothing
        Dim t As New SnmpTag With {.FullTagPath = td.FullTagPath}
        t.OidText = If(CStr(info(1)), "")
        t.WriteType = CType(info(2), ClassOASProperties.SNMPValueTypes)
        t.PollingRate = CDbl(info(3))
        t.Callback = td.DelegateForValueUpdate
        t.Oid = ParseOid(t.OidText)
        Return t
    End Function

    ''' <summary>
    ''' Accepts only plain decimal arcs that fit a UInteger, with at least two arcs:
    ''' ".1.3.6.1.2.1.1.3.0" becomes "1.3.6.1.2.1.1.3.0", while "1", "1..3", "1.3.x" and "1.-3" all
    ''' return Nothing because NumberStyles.None allows no sign, space or empty part.
    ''' </summary>
    Private Shared Function ParseOid(text As String) As ObjectIdentifier
        Dim s = If(text, "").Trim.TrimStart("."c)
        If s = "" OrElse s.IndexOf("."c) < 0 Then Return Nothing
        For Each part In s.Split("."c)
            Dim v As UInteger
            If Not UInteger.TryParse(part, NumberStyles.None, CultureInfo.InvariantCulture, v) Then Return Nothing
        Next
        Return New ObjectIdentifier(s)
    End Function

    '=========================================================================================
    ' Worker thread
    '=========================================================================================
    Private Sub WorkerLoop()
        ' Any exception in a pass is logged and the loop carries on with the next pass, so one bad
        ' response or callback does not end the worker.
        Do
            If m_Stop Then Exit Do
            Try
                ApplyPendingConfig()
                'THE FORCE FLAGS FROM THE DEVICE ENVIRONMENT TAG ARE APPLIED BEFORE ANYTHING
                'TOUCHES THE AGENT
                ApplyForceFailover()
                SyncTraps()
                If LicensedToRun() Then
                    ProcessTraps()
                    ProcessWrites()
                    ProcessDeviceReads()
                    PollDueGroups()
                End If
            Catch ex As Exception
                SetError("Runtime - 001", 1, True, "Worker exception: " & ex.Message)
            End Try
            If m_Stop Then Exit Do
            ' Sleeps until the next group is due, or until any interface call sets the wake event.
            m_Wake.WaitOne(MillisecondsUntilNextWork())
        Loop
    End Sub

    ' how long until the next OID group is due (bounded so stop / config changes respond)
    Private Function MillisecondsUntilNextWork() As Integer
        ' Returns 10 to 1000 ms: a group due in 250 ms gives 250, an overdue group gives 10, and
        ' one due in 5 seconds gives 1000 so a stop or config change is seen within a second.
        ' While offline the next retry time is used instead of the groups.
        If m_Unlicensed OrElse m_Client Is Nothing OrElse m_Groups.Count = 0 Then Return 1000
        Dim nowTime = Date.UtcNow
        Dim due As Date
        If Not m_Offline Then
            due = m_Groups.Min(Function(g) g.NextDue)
        Else
            due = m_NextOnlineAttempt
        End If
        Return CInt(Math.Max(10, Math.Min(1000, (due - nowTime).TotalMilliseconds)))
    End Function

    ''' <summary>
    ''' A forced flag only counts when failover is configured. Setting ForceFailover while on the
    ''' primary gives wantFailover True and m_UsingFailover False, so the client is rebuilt on the
    ''' failover address and all groups become due; a changed flag while on the failover address
    ''' with neither flag set brings the client back to the primary.
    ''' </summary>
    Private Sub ApplyForceFailover()
        ' Switches the client to the failover or back to the primary address when a force
        ' flag set from the device's environment tag asks for it.
        If m_Settings Is Nothing Then Exit Sub
        Dim wantFailover = Volatile.Read(m_ForceFailover) AndAlso m_Settings.HasFailover
        Dim changed = Volatile.Read(m_ForceFailoverChanged)
        Dim wantPrimary = Volatile.Read(m_ForcePrimary) AndAlso m_Settings.HasFailover
        ' Nothing to do when no flag changed and the current address already matches what is
        ' forced.
        If Not changed AndAlso Not (wantFailover AndAlso Not m_UsingFailover) AndAlso Not (wantPrimary AndAlso m_UsingFailover) Then Exit Sub
        ' The change flag is cleared before the comparison, so a flag change that needs no switch
        ' is still consumed.
        Volatile.Write(m_ForceFailoverChanged, False)
        If m_UsingFailover = wantFailover Then Exit Sub
        m_UsingFailover = wantFailover
        LogTransaction(If(wantFailover, "Failover forced by tag - polling the failover address only", If(wantPrimary, "Primary forced by tag - polling the primary address only", "Failover no longer forced - back on the primary address")))
        ' A switch leaves the offline state, probes at once when there are no tags, and makes
        ' every group due so the new address is read immediately.
        m_Offline = False
        m_NextHealthCheck = Date.MinValue
        BuildClient()
        For Each g In m_Groups
            g.NextDue = Date.UtcNow
        Next
    End Sub

    ''' <summary>
    ''' Takes both pending items and clears them under the lock, so each staged setup or tag list is
    ''' applied only once.
    ''' </summary>
    Private Sub ApplyPendingConfig()
        Dim s As Settings
        Dim t As List(Of SnmpTag)
        SyncLock m_Lock
            s = m_PendingSettings : m_PendingSettings = Nothing
            t = m_PendingTags : m_PendingTags = Nothing
        End SyncLock

        ' Trap settings follow every new setup, even one whose agent signature is unchanged, so a
        ' traps-only change reaches SyncTraps without rebuilding the client.
        If s IsNot Nothing Then m_TrapSettings = s
        ' Only a real change of agent parameters resets the failover address, the per-request OID
        ' limit, the remembered bad OIDs and types, and the offline state.
        If s IsNot Nothing AndAlso (m_Settings Is Nothing OrElse s.Signature <> m_Settings.Signature) Then
            m_Settings = s
            m_UsingFailover = False
            m_EffectiveMaxOids = m_Settings.MaxOidsPerRequest
            m_V1BadUntil.Clear()
            m_LastTypes.Clear()
            m_Offline = False
            m_NextHealthCheck = Date.MinValue
            BuildClient()
            For Each g In m_Groups
                g.NextDue = Date.UtcNow
            Next
        End If

        If t IsNot Nothing Then
            'THE COMPLETE CONFIGURATION ALWAYS ARRIVES, SO A TAG IS MATCHED BY PATH AND OID - KNOWN TAGS CARRY THEIR LAST VALUE OVER, NEW ONES START EMPTY
            Dim previousByKey As New Dictionary(Of String, SnmpTag)(StringComparer.Ordinal)
            For Each p In m_Tags
                previousByKey(p.FullTagPath & Chr(0) & p.OidText) = p
            Next
            For Each t1 In t
                Dim old As SnmpTag = Nothing
                ' A failed old tag is not carried over, so its replacement starts without a
                ' reported value; a carried value makes ReportTag treat an unchanged next reading
                ' as a repeat.
                If previousByKey.TryGetValue(t1.FullTagPath & Chr(0) & t1.OidText, old) AndAlso Not old.Failed Then
                    t1.HasReported = old.HasReported
                    t1.LastValue = old.LastValue
                    t1.LastQuality = old.LastQuality
                End If
            Next
            m_Tags = t
            RebuildIndex()
            ' New tags on an offline channel are reported Bad at once rather than waiting for the
            ' next failed retry.
            If m_Offline Then MarkAllBad()
            'AN OID THAT IS NOT NUMERIC IS A TAG DEFINITION ERROR - READS BAD AND IS REPORTED, A VALID OID ON A CHANNEL WITHOUT A CLIENT IS ONLY BAD
            For Each tg In m_Tags
                ' A non-numeric OID raises a per-tag error; a valid OID on a channel whose client
                ' could not be built is only reported Bad, because the client error is already
                ' logged.
                If tg.Oid Is Nothing Then
                    ReportTag(tg, Nothing, False, False)
                    SetError("Tag - " & tg.FullTagPath, 2, True, "Tag " & tg.FullTagPath & ": """ & tg.OidText & """ is not a numeric OID (e.g. 1.3.6.1.2.1.1.3.0).")
                ElseIf m_Client Is Nothing AndAlso m_Settings IsNot Nothing Then
                    ReportTag(tg, Nothing, False, False)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every tag with a parsed OID is indexed, even one with a polling rate of zero or less; such
    ''' tags get values only from device reads, traps and write read-backs. Rates are rounded to
    ''' whole milliseconds with a 100 ms floor, so 0.05 s joins the 100 ms group and 1.5 s forms a
    ''' 1500 ms group.
    ''' </summary>
    Private Sub RebuildIndex()
        ' The index is replaced, so OIDs added only by ProcessDeviceReads are dropped here.
        m_TagsByOid = New Dictionary(Of String, List(Of SnmpTag))(StringComparer.Ordinal)
        Dim realGroups As New Dictionary(Of Long, PollGroup)
        Dim nowTime = Date.UtcNow
        For Each t In m_Tags
            If t.Oid Is Nothing Then Continue For
            Dim key = t.Oid.ToString
            Dim lst As List(Of SnmpTag) = Nothing
            If Not m_TagsByOid.TryGetValue(key, lst) Then
                lst = New List(Of SnmpTag)
                m_TagsByOid(key) = lst
            End If
            lst.Add(t)
            If t.PollingRate <= 0 Then Continue For
            Dim ms As Long = Math.Max(100, CLng(t.PollingRate * 1000))
            Dim g As PollGroup = Nothing
            If Not realGroups.TryGetValue(ms, g) Then
                g = New PollGroup With {.RateSeconds = ms / 1000.0, .NextDue = nowTime}
                realGroups(ms) = g
            End If
            ' An OID appears once per group but may sit in several groups when tags on it use
            ' different rates.
            If Not g.Oids.Any(Function(o) o.Equals(t.Oid)) Then g.Oids.Add(t.Oid)
        Next
        ' New groups are due at once, and sorting by rate reads the fastest group first in each
        ' pass.
        m_Groups = realGroups.Values.OrderBy(Function(g) g.RateSeconds).ToList
    End Sub

    ''' <summary>
    ''' Clears the client first, so any failure leaves m_Client Nothing; the address comes from
    ''' m_UsingFailover.
    ''' </summary>
    Private Sub BuildClient()
        m_Client = Nothing
        If m_Settings Is Nothing Then Exit Sub
        Dim remote = If(m_UsingFailover, m_Settings.FailoverIPAddress, m_Settings.IPAddress)
        Try
            Dim ep = SNMPAgentClient.ResolveEndPoint(remote, m_Settings.Port)
            m_Client = New SNMPAgentClient(ep, m_Settings.Version, m_Settings.ReadCommunity, m_Settings.WriteCommunity, m_Settings.V3User, m_Settings.V3AuthProtocol, m_Settings.V3AuthPassword, m_Settings.V3PrivProtocol, m_Settings.V3PrivPassword, m_Settings.V3ContextName, m_Settings.TimeoutMs, m_Settings.Retries)
            m_ClientError = ""
            SetError("Configuration - 002", 2, False, "Agent settings OK (" & ep.ToString & ", " & m_Settings.Version.ToString & ")")
            LogTransaction("Client ready: " & ep.ToString & " " & m_Settings.Version.ToString & If(m_UsingFailover, " (failover)", ""))
        Catch ex As Exception
            m_ClientError = ex.Message
            Volatile.Write(m_CommError, True)
            Volatile.Write(m_Connected, False)
            SetError("Configuration - 002", 2, True, "Cannot use the agent settings: " & ex.Message)
            MarkAllBad()
        End Try
    End Sub

    ''' <summary>
    ''' Without a client and while online there is nothing to poll; an offline channel continues so
    ''' a retry can rebuild the client.
    ''' </summary>
    Private Sub PollDueGroups()
        If m_Client Is Nothing AndAlso Not m_Offline Then Exit Sub
        Dim nowTime = Date.UtcNow
        If m_Offline Then
            'RETRY THE AGENT, ON THE OTHER ADDRESS WHEN FAILOVER IS ALLOWED
            If nowTime < m_NextOnlineAttempt Then Exit Sub
            ' With failover forced the retry stays on the failover address; with failover allowed
            ' each retry flips the address; otherwise the existing client is simply tried again.
            If Volatile.Read(m_ForceFailover) AndAlso m_Settings.HasFailover Then
                ' forced to the failover address - log that it is not answering and stay on it
                ForcedFailoverLog.LogForcedFailoverFailure("SNMP", m_Name, "agent at the failover address not answering")
                m_UsingFailover = True
                BuildClient()
                ' A rebuild that fails goes offline again, which schedules the next retry.
                If m_Client Is Nothing Then GoOffline() : Exit Sub
            ElseIf FailoverAllowed Then
                m_UsingFailover = Not m_UsingFailover
                BuildClient()
                If m_Client Is Nothing Then GoOffline() : Exit Sub
            End If
            If m_Client Is Nothing Then Exit Sub
        End If
        If m_Groups.Count = 0 Then
            'DEVICE WITH NO TAGS - ONLY CONFIRM THAT THE AGENT IS THERE
            CheckAgentWithoutTags()
            Exit Sub
        End If
        ' While offline every group is read regardless of schedule; the first successful group
        ' brings the channel online.
        For Each g In m_Groups
            If m_Stop Then Exit Sub
            ' A group is due when its NextDue has passed this pass's fixed nowTime.
            If Not m_Offline AndAlso nowTime < g.NextDue Then Continue For
            g.NextDue = nowTime.AddSeconds(g.RateSeconds)
            ' The next due time is set before the read, so a slow or failed read does not shift
            ' later schedules.
            If Not ReadOids(g.Oids) Then
                GoOffline()
                Exit Sub
            End If
            ' ComeOnline makes every group due at the current time, which is later than nowTime,
            ' so the remaining groups are skipped in this pass and all are read on the next one.
            If m_Offline Then ComeOnline()
            ' Writes queued during a long pass are served between groups instead of waiting for
            ' every group.
            If Not m_Writes.IsEmpty Then ProcessWrites()
        Next
    End Sub

    ''' <summary>
    ''' Probes a tagless device by reading 1.3.6.1.2.1.1.3.0, sysUpTime.0 in the standard MIB-II;
    ''' while offline the throttle is bypassed so every retry probes.
    ''' </summary>
    Private Sub CheckAgentWithoutTags()
        If Not m_Offline AndAlso Date.UtcNow < m_NextHealthCheck Then Exit Sub
        m_NextHealthCheck = Date.UtcNow.AddSeconds(HealthCheckSeconds)
        Dim r = m_Client.Get({New ObjectIdentifier("1.3.6.1.2.1.1.3.0")})
        ' Any reply, even an error status, counts as answering; only no reply means the agent is
        ' unreachable.
        If Not r.Answered Then
            SetError("Communications - 001", 1, True, r.Message)
            GoOffline()
        Else
            Volatile.Write(m_Connected, True)
            If m_Offline Then
                ComeOnline()
            Else
                Volatile.Write(m_CommError, False)
                SetError("Communications - 001", 1, False, "Agent answering (no tags configured)")
            End If
        End If
    End Sub

    ' reads a list of OIDs honoring the Max OIDs Per Request parameter. Returns False on a
    ' communications failure (so the caller goes offline).
    Private Function ReadOids(oids As IList(Of ObjectIdentifier)) As Boolean
        ' OIDs rejected as noSuchName are left out until their hold time passes, then asked about
        ' again.
        Dim nowTime = Date.UtcNow
        Dim list As New List(Of ObjectIdentifier)
        For Each o In oids
            Dim until As Date
            If Not m_V1BadUntil.TryGetValue(o.ToString, until) OrElse nowTime >= until Then list.Add(o)
        Next
        Dim queue As New Queue(Of List(Of ObjectIdentifier))
        ' Splits into batches of the current limit: 45 OIDs with a limit of 20 give batches of 20,
        ' 20 and 5.
        For i As Integer = 0 To list.Count - 1 Step m_EffectiveMaxOids
            queue.Enqueue(list.GetRange(i, Math.Min(m_EffectiveMaxOids, list.Count - i)))
        Next
        While queue.Count > 0
            ' A stop returns True so the caller does not mark the agent offline on the way out.
            If m_Stop Then Return True
            Dim batch = queue.Dequeue
            Dim r = m_Client.Get(batch)
            ' An unanswered batch ends the whole read; values from earlier batches have already
            ' been delivered.
            If Not r.Answered Then
                SetError("Communications - 001", 1, True, r.Message)
                Return False
            End If
            Volatile.Write(m_Connected, True)
            ' An answer proves the agent is reachable even when its error status rejects the
            ' batch.
            MarkAnswering()
            Select Case r.ErrorStatus
                Case 0
                    Deliver(batch, r.Variables)
                Case 1 'tooBig - the agent will not process this much data in one request
                    If batch.Count = 1 Then
                        MarkBad(batch, "tooBig - the value is larger than the agent can return")
                    Else
                        ' tooBig splits the batch in two and lowers the limit: a batch of 20
                        ' becomes 10 and 10 with a limit of 10, and a batch of 5 with a limit of
                        ' 10 becomes 2 and 3 with a limit of 2. Both halves go to the back of the
                        ' queue.
                        Dim reduced = batch.Count \ 2
                        If reduced < m_EffectiveMaxOids Then
                            m_EffectiveMaxOids = Math.Max(1, reduced)
                            SetError("Communications - 003", 3, False, "Agent answered tooBig; now reading at most " & m_EffectiveMaxOids.ToString & " OIDs per request (lower Max OIDs per Request to match).")
                        End If
                        queue.Enqueue(batch.GetRange(0, reduced))
                        queue.Enqueue(batch.GetRange(reduced, batch.Count - reduced))
                    End If
                Case 2 'noSuchName - only possible with protocol Version 1
                    ' ErrorIndex is 1-based: in a batch of three with index 2 the second OID is
                    ' marked Bad and held back for 60 seconds, and the first and third are
                    ' requested again.
                    If r.ErrorIndex >= 1 AndAlso r.ErrorIndex <= batch.Count Then
                        Dim bad = batch(r.ErrorIndex - 1)
                        MarkBad({bad}, "noSuchName - the agent does not have this OID")
                        m_V1BadUntil(bad.ToString) = nowTime.AddSeconds(V1BadOidRetrySeconds)
                        batch.RemoveAt(r.ErrorIndex - 1)
                        If batch.Count > 0 Then queue.Enqueue(batch)
                    Else
                        MarkBad(batch, r.Message & If(r.ErrorIndex > 0, " at index " & r.ErrorIndex.ToString, ""))
                    End If
                Case Else
                    MarkBad(batch, r.Message & If(r.ErrorIndex > 0, " at index " & r.ErrorIndex.ToString, ""))
            End Select
        End While
        Return True
    End Function

    ''' <summary>
    ''' Values are matched to the requested OIDs by position, not by the OID the agent returned;
    ''' missing trailing values are reported Bad.
    ''' </summary>
    Private Sub Deliver(requested As IList(Of ObjectIdentifier), vars As IList(Of Variable))
        For i As Integer = 0 To requested.Count - 1
            Dim key = requested(i).ToString
            If i >= vars.Count Then
                ReportOid(key, Nothing, False, "agent returned fewer values than requested")
                Continue For
            End If
            Dim data = vars(i).Data
            Dim code = data.TypeCode
            Select Case code
                ' These exception types mean the agent has no such object, so the tags read Bad
                ' with that reason instead of showing a value.
                Case SnmpType.NoSuchObject, SnmpType.NoSuchInstance, SnmpType.EndOfMibView
                    ReportOid(key, Nothing, False, code.ToString & " - the agent does not have this OID")
                Case Else
                    ' The type code is remembered so later untyped writes and diagnostics know
                    ' what the agent uses.
                    m_LastTypes(key) = code
                    ReportOid(key, ToOASValue(data), True, "")
            End Select
        Next
    End Sub

    Private Sub MarkBad(oids As IEnumerable(Of ObjectIdentifier), reason As String)
        For Each o In oids
            ReportOid(o.ToString, Nothing, False, reason)
        Next
    End Sub

    ' reports a value (or a bad quality) to every tag configured on a numeric OID key
    Private Sub ReportOid(key As String, value As Object, quality As Boolean, reason As String)
        ' OIDs with no configured tag are ignored entirely, including their status and error.
        Dim lst As List(Of SnmpTag) = Nothing
        If m_TagsByOid.TryGetValue(key, lst) Then
            ' The type defaults to Null when the OID has never returned a value.
            Dim typeCode = SnmpType.Null
            m_LastTypes.TryGetValue(key, typeCode)
            ' A fresh status object replaces the old one, so diagnostics on the interface thread
            ' never see a half-updated entry.
            m_OidStatus(key) = New OidStatus With {.TypeCode = typeCode, .Value = value, .Err = If(quality, "", reason)}
            For Each t In lst
                ReportTag(t, value, quality, True)
            Next
            ' One error item per OID, so a repeated failure of the same OID is logged once and
            ' cleared when it reads again.
            SetError("Read - " & key, 3, Not quality, "OID " & key & ": " & If(quality, "OK", reason))
        End If
    End Sub

    ''' <summary>
    ''' The first report always goes out. A repeat with the same quality and either Bad quality or
    ''' an equal value is not sent as a change: a good repeat from a read may go out as a
    ''' timestamp-only update, and a Bad repeat is dropped. Equality uses Object.Equals, so a boxed
    ''' Long 5 matches Long 5 but not Integer 5.
    ''' </summary>
    Private Sub ReportTag(t As SnmpTag, value As Object, quality As Boolean, allowTimestampOnly As Boolean)
        If t.Failed OrElse t.Callback Is Nothing Then Exit Sub
        Dim timeStamp = If(ModuleCommon.TimeStampIsUTC, Date.UtcNow, Date.Now)
        Try
            If t.HasReported AndAlso quality = t.LastQuality Then
                If Not quality OrElse Object.Equals(value, t.LastValue) Then
                    'REPEAT REPORT (ONLY ON A TIMESTAMP CHANGE IS THE DEVICE READ REQUEST ANSWERED)
                    If quality AndAlso allowTimestampOnly Then t.Callback(New Object() {m_Name, t.OidText, value}, timeStamp, quality, True)
                    Exit Sub
                End If
            End If
            ' The last value is remembered only after the callback returns, so a failing callback
            ' leaves the previous state.
            t.Callback(New Object() {m_Name, t.OidText, value}, timeStamp, quality, False)
            t.HasReported = True
            t.LastValue = value
            t.LastQuality = quality
        Catch
            ' A callback that throws disables this tag object; it is skipped until a new tag list
            ' replaces it, since failed tags are not carried over.
            t.Failed = True
        End Try
    End Sub

    Private Sub MarkAllBad()
        ' Only configured tags are marked; tags added to the index solely by device reads are not
        ' in m_Tags.
        For Each t In m_Tags
            ReportTag(t, Nothing, False, False)
        Next
    End Sub

    ''' <summary>
    ''' On the first failure every tag goes Bad and, with failover, the other address is tried at
    ''' once; any later failure while offline waits the larger of 5 seconds and the configured rate.
    ''' With a 60 second rate and failover, the immediate attempt on the other address fails, so
    ''' alternation then proceeds once a minute.
    ''' </summary>
    Private Sub GoOffline()
        Volatile.Write(m_CommError, True)
        Volatile.Write(m_Connected, False)
        If Not m_Offline Then
            m_Offline = True
            MarkAllBad()
            LogTransaction("Agent not answering - all tags Bad" & If(FailoverAllowed, "; trying the other address now, then alternating", ""))
            If FailoverAllowed OrElse (Volatile.Read(m_ForceFailover) AndAlso m_Settings.HasFailover) Then
                'WITH FAILOVER CONFIGURED ALTERNATE THE AGENT SETTINGS WITHOUT ANY DELAY
                m_NextOnlineAttempt = Date.UtcNow
                Exit Sub
            End If
        End If
        m_NextOnlineAttempt = Date.UtcNow.AddSeconds(Math.Max(MinOfflineRetrySeconds, CDbl(m_Settings.CheckToReturnToOnlineRate)))
    End Sub

    ''' <summary>
    ''' Clears the communications error only while licensed and with a client built without error;
    ''' it leaves the offline state to ComeOnline.
    ''' </summary>
    Private Sub MarkAnswering()
        If Volatile.Read(m_CommError) Then
            If Not m_Unlicensed AndAlso m_ClientError = "" Then
                'ANSWERING AGAIN - RE-SIGNAL SO THE GROUP ALARM CAN RESET
                Volatile.Write(m_CommError, False)
                SetError("Communications - 001", 1, False, "Agent answering" & If(m_UsingFailover, " (failover address)", ""))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every group becomes due so all values refresh right after the agent returns.
    ''' </summary>
    Private Sub ComeOnline()
        m_Offline = False
        Volatile.Write(m_CommError, False)
        SetError("Communications - 001", 1, False, "Agent answering" & If(m_UsingFailover, " (failover address)", ""))
        For Each g In m_Groups
            g.NextDue = Date.UtcNow
        Next
    End Sub

    ' the SNMP license gate - when it returns False nothing reaches the agent.
    Private Function LicensedToRun() As Boolean
        ' Until the license has been scanned, SNMP is allowed to run.
        If OASLicense.SNMP_License OrElse Not OASLicense.LicenseScanned Then
            'NO REAL LICENSE DATA MEANS EVERYTHING FOR NOW (STARTUP)
            If m_Unlicensed Then
                m_Unlicensed = False
                Volatile.Write(m_CommError, False)
                RaiseLicenseAlarm(False, m_Name & " SNMP Licensed")
                For Each g In m_Groups
                    g.NextDue = Date.UtcNow
                Next
            End If
            Return True
        End If
        ' Entering the unlicensed state marks every tag Bad and raises the alarm once.
        If Not m_Unlicensed Then
            m_Unlicensed = True
            Volatile.Write(m_CommError, True)
            Volatile.Write(m_Connected, False)
            MarkAllBad()
            RaiseLicenseAlarm(True, m_Name & " SNMP Not Licensed")
        End If
        ' While unlicensed, each pass fails queued writes, answers device reads Bad and discards
        ' queued traps, so no request waits for the agent.
        Dim dropped As Object() = Nothing
        Do While m_Writes.TryDequeue(dropped)
            CompleteWrite(dropped, False, "SNMP is not licensed on this system")
        Loop
        Dim di As ClassDriverInterfaceTagAndDelegate = Nothing
        Do While m_PendingDeviceReads.TryDequeue(di)
            Dim t = ToSnmpTag(di)
            If t IsNot Nothing Then ReportTag(t, Nothing, False, False)
        Loop
        Dim tev As SNMPTrapEvent = Nothing
        Do While m_Traps.TryDequeue(tev) : Loop
        Return False
    End Function

    ''' <summary>
    ''' Logs the license state with a stack when active and, when OPC errors are included in alarms,
    ''' queues a matching alarm; the shared alarm queue is locked while enqueuing. Failures are
    ''' swallowed so the license change still goes on.
    ''' </summary>
    Private Sub RaiseLicenseAlarm(active As Boolean, message As String)
        Try
            If active Then
                OASLogs.LogSystemErrorWithStack(0, True, "SNMP", m_Name, "License - 001", 1, message, False, False, "", New StackFrame(0, True))
            Else
                OASLogs.LogSystemError(0, False, "SNMP", m_Name, "License - 001", 1, message, False, False, "")
            End If
            If ModuleCommon.IncludeOPCErrorsInAlarms Then
                Dim alm As New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, message, active, 0, If(ModuleCommon.TimeStampIsUTC, Date.UtcNow, Date.Now), 0, False, True)
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(alm)
                End SyncLock
            End If
        Catch
        End Try
        LogTransaction(If(active, "*** ", "") & message)
    End Sub

    '=========================================================================================
    ' Trap reception
    '=========================================================================================
    ' A trap arrives on the hub thread: queue it and wake the worker thread
    Friend Sub DeliverTrap(ev As SNMPTrapEvent)
        ' Runs on another thread; traps that arrive after a stop are dropped.
        If m_Stop Then Exit Sub
        m_Traps.Enqueue(ev)
        m_Wake.Set()
    End Sub

    ' KEEP THE UDP SUBSCRIPTION WHERE IT BELONGS - the running Receive Traps settings
    ' (enabled, port, community/v3 credentials, agent address) define what should be received
    ' on; the actual subscription state is compared with that and corrected
    Private Sub SyncTraps()
        ' The wanted signature is empty with no settings, while unlicensed, or with Receive Traps
        ' off, which unsubscribes.
        Dim s = m_TrapSettings
        Dim wantSig = If(s Is Nothing OrElse m_Unlicensed, "", s.TrapSignature)
        ' Nothing to do when the signature is unchanged and traps are off, already subscribed, or
        ' still waiting for the retry time.
        If wantSig = m_TrapSig AndAlso (wantSig = "" OrElse m_TrapSubscribed OrElse Date.UtcNow < m_TrapRetryAt) Then Exit Sub
        'DROP ANY SUBSCRIPTION AND SUBSCRIBE AGAIN WITH THE CURRENT SETTINGS
        SNMPTrapHub.Unsubscribe(Me)
        ' Whether a subscription existed decides if a stop is worth logging.
        Dim wasSubscribed = m_TrapSubscribed
        m_TrapSubscribed = False
        m_TrapSig = wantSig
        If wantSig = "" Then
            SetError("Traps - 001", 1, False, "Trap reception off")
            If wasSubscribed Then LogTransaction("Trap reception stopped")
            Exit Sub
        End If
        Dim sub1 As New SNMPTrapSubscription With {
            .Channel = Me,
            .DriverName = m_Name,
            .Port = s.TrapPort,
            .Version = s.Version,
            .ReadCommunity = If(s.ReadCommunity, ""),
            .V3User = If(s.V3User, "")}
        ' Traps are matched by sender address, so both the primary and the failover agent are
        ' resolved; an address that does not resolve is skipped, and port 0 is given because only
        ' the address is used.
        Dim remotes As New List(Of String) From {s.IPAddress}
        If s.HasFailover Then remotes.Add(s.FailoverIPAddress)
        For Each remoteHost In remotes
            Try
                Dim ip = SNMPAgentClient.ResolveEndPoint(remoteHost, 0).Address
                If Not sub1.Addresses.Contains(ip) Then sub1.Addresses.Add(ip)
            Catch
            End Try
        Next
        Dim why = ""
        If sub1.Addresses.Count = 0 Then why = "the agent address cannot be resolved, so no trap can be matched to this driver"
        ' v3 traps need the auth and privacy settings; an invalid combination is reported with its
        ' ArgumentException text and no subscription is attempted.
        If why = "" AndAlso s.Version = ClassOASProperties.SNMPVersions.v3 Then
            Try
                sub1.V3Privacy = SNMPAgentClient.BuildPrivacy(s.V3AuthProtocol, If(s.V3AuthPassword, ""), s.V3PrivProtocol, If(s.V3PrivPassword, ""))
                sub1.V3Auth = s.V3AuthProtocol
                sub1.V3AuthPassword = If(s.V3AuthPassword, "")
                sub1.V3Priv = s.V3PrivProtocol
            Catch ex As ArgumentException
                why = ex.Message
            End Try
        End If
        ' Any reason found here or from the subscribe call starts the 30 second retry timer; with
        ' the same signature the next attempt happens once that time has passed.
        If why <> "" OrElse Not SNMPTrapHub.Subscribe(sub1, why) OrElse why <> "" Then
            m_TrapRetryAt = Date.UtcNow.AddSeconds(TrapRetrySeconds)
            SetError("Traps - 001", 1, True, "Receive Traps: " & why)
            Exit Sub
        End If
        m_TrapSubscribed = True
        SetError("Traps - 001", 1, False, "Receiving traps on UDP " & s.TrapPort.ToString & " from " & String.Join(", ", sub1.Addresses))
        LogTransaction("Receiving traps on UDP " & s.TrapPort.ToString)
    End Sub

    ''' <summary>
    ''' Each trap variable on a configured tag OID updates it exactly like a polled value; null and
    ''' no-such types are skipped, and a value that fails to convert is skipped alone.
    ''' </summary>
    Private Sub ProcessTraps()
        Dim ev As SNMPTrapEvent = Nothing
        Dim any = False
        Do While m_Traps.TryDequeue(ev)
            any = True
            m_TrapsReceived += 1
            'EVERY VARIABLE THAT IS A CONFIGURED TAG OID UPDATES IT THE SAME WAY A POLL DOES
            Dim updated = 0
            For Each v In If(ev.Variables, Array.Empty(Of Variable))
                Dim key = v.Id.ToString
                If Not m_TagsByOid.ContainsKey(key) Then Continue For
                Dim tc = v.Data.TypeCode
                If tc = SnmpType.Null OrElse tc = SnmpType.NoSuchObject OrElse tc = SnmpType.NoSuchInstance OrElse tc = SnmpType.EndOfMibView Then Continue For
                Try
                    m_LastTypes(key) = v.Data.TypeCode
                    ReportOid(key, ToOASValue(v.Data), True, "")
                    updated += 1
                Catch
                End Try
            Next
            LogTransaction(ev.Kind & " from " & ev.Sender & " " & ev.TrapOid & ": " & ev.Variables.Count.ToString & " value(s), " & updated.ToString & " tag OID(s) updated")
        Loop
        ' Any trap makes every group due and, when offline, pulls the retry forward, so the agent
        ' is read right after it signals.
        If any Then
            For Each g In m_Groups
                g.NextDue = Date.UtcNow
            Next
            If m_Offline Then m_NextOnlineAttempt = Date.UtcNow
        End If
    End Sub

    ''' <summary>
    ''' Read from other threads with Interlocked.Read, which gives an untorn 64-bit value.
    ''' </summary>
    Friend ReadOnly Property TrapsReceived As Long
        Get
            Return Interlocked.Read(m_TrapsReceived)
        End Get
    End Property

    '=========================================================================================
    ' Device-read / write service
    '=========================================================================================
    Private Sub ProcessDeviceReads()
        ' Each requested tag is converted and added to the OID index if no working tag with the
        ' same path is there, so the read's value reaches its callback; duplicate OIDs are read
        ' once.
        If m_PendingDeviceReads.IsEmpty Then Exit Sub
        Dim deviceOids As New List(Of ObjectIdentifier)
        Dim di As ClassDriverInterfaceTagAndDelegate = Nothing
        Do While m_PendingDeviceReads.TryDequeue(di)
            Dim t = ToSnmpTag(di)
            If t Is Nothing Then Continue Do
            If t.Oid Is Nothing Then
                'NOT A NUMERIC OID - TAG DEFINITION ERROR, READS BAD
                ReportTag(t, Nothing, False, False)
                Continue Do
            End If
            Dim key = t.Oid.ToString
            Dim lst As List(Of SnmpTag) = Nothing
            If Not m_TagsByOid.TryGetValue(key, lst) Then
                lst = New List(Of SnmpTag)
                m_TagsByOid(key) = lst
            End If
            If Not lst.Any(Function(x) x.FullTagPath = t.FullTagPath AndAlso Not x.Failed) Then lst.Add(t)
            ' Without a client or while offline the tag is answered Bad at once.
            If m_Client Is Nothing OrElse m_Offline Then ReportTag(t, Nothing, False, False)
            If Not deviceOids.Any(Function(o) o.Equals(t.Oid)) Then deviceOids.Add(t.Oid)
        Loop
        If deviceOids.Count = 0 Then Exit Sub
        ' The client error text, when present, explains the failure better than a plain offline
        ' reason.
        If m_Client Is Nothing OrElse m_Offline Then
            MarkBad(deviceOids, If(m_ClientError <> "", m_ClientError, "agent offline"))
            Exit Sub
        End If
        ' A failed read sends the channel offline just as a failed poll does.
        If Not ReadOids(deviceOids) Then GoOffline()
    End Sub

    Private Sub ProcessWrites()
        Dim info As Object() = Nothing
        ' Positions 2, 3 and 4 of the write array hold the OID text, the write type and the value.
        Do While m_Writes.TryDequeue(info)
            Dim oidText As String = ""
            Try
                oidText = CStr(info(2))
                Dim oid = ParseOid(oidText)
                If oid Is Nothing Then
                    CompleteWrite(info, False, """" & oidText & """ is not a numeric OID")
                    Continue Do
                End If
                If m_Client Is Nothing OrElse m_Offline Then
                    CompleteWrite(info, False, If(m_ClientError <> "", m_ClientError, "agent offline"))
                    Continue Do
                End If
                Dim writeType = CType(info(3), ClassOASProperties.SNMPValueTypes)
                ' Type resolution and conversion may throw; the Catch below turns that into a
                ' failed write with the exception text.
                Dim typeCode = ResolveWriteType(oid, writeType)
                Dim data = ToSnmpData(info(4), typeCode)
                Dim r = m_Client.[Set](New List(Of Variable) From {New Variable(oid, data)})
                ' A successful write is completed first, then the OID is read back so every tag on
                ' it shows the new value; the read result is not used to fail the write.
                If r.Ok Then
                    'VERIFY AND REFRESH BY READING BACK THIS SAME OID
                    CompleteWrite(info, True, "")
                    ReadOids(New ObjectIdentifier() {oid})
                ElseIf r.Answered Then
                    CompleteWrite(info, False, "agent rejected the write: " & r.Message & DescribeSetError(r.ErrorStatus))
                Else
                    CompleteWrite(info, False, r.Message & " - a write with a read-only community or v3 user gets no reply; check the write credentials")
                End If
            Catch ex As Exception
                CompleteWrite(info, False, ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Maps the agent's SNMP error status to a hint for the user; statuses without a hint add
    ''' nothing.
    ''' </summary>
    Private Shared Function DescribeSetError(status As Integer) As String
        Select Case CType(status, Lextm.SharpSnmpLib.ErrorCode)
            Case Lextm.SharpSnmpLib.ErrorCode.NoSuchName, Lextm.SharpSnmpLib.ErrorCode.ReadOnly, Lextm.SharpSnmpLib.ErrorCode.NoAccess, Lextm.SharpSnmpLib.ErrorCode.NotWritable
                Return " (the OID is read-only or not writable with these credentials)"
            Case Lextm.SharpSnmpLib.ErrorCode.BadValue, Lextm.SharpSnmpLib.ErrorCode.WrongType
                Return " (set the tag's SNMP Write Type to the type the agent expects)"
            Case Lextm.SharpSnmpLib.ErrorCode.WrongLength, Lextm.SharpSnmpLib.ErrorCode.WrongValue, Lextm.SharpSnmpLib.ErrorCode.InconsistentValue
                Return " (the value is outside what the agent accepts)"
            Case Else
                Return ""
        End Select
    End Function

    ' resolves the SNMP type code to send with a write; an untyped tag reuses the OID's
    ' last known type code first, and only reads the OID once if nothing is known yet
    Private Function ResolveWriteType(oid As ObjectIdentifier, writeType As ClassOASProperties.SNMPValueTypes) As SnmpType
        ' An explicit write type maps straight to its SNMP type. An untyped write reuses the OID's
        ' last known type, so an OID last read as Gauge32 is written as Gauge32; otherwise the OID
        ' is read once, and a failed or no-such reply throws so the write fails with advice.
        Select Case writeType
            Case ClassOASProperties.SNMPValueTypes.Integer32 : Return SnmpType.Integer32
            Case ClassOASProperties.SNMPValueTypes.Gauge32 : Return SnmpType.Gauge32
            Case ClassOASProperties.SNMPValueTypes.Counter32 : Return SnmpType.Counter32
            Case ClassOASProperties.SNMPValueTypes.Counter64 : Return SnmpType.Counter64
            Case ClassOASProperties.SNMPValueTypes.TimeTicks : Return SnmpType.TimeTicks
            Case ClassOASProperties.SNMPValueTypes.OctetString : Return SnmpType.OctetString
            Case ClassOASProperties.SNMPValueTypes.IpAddress : Return SnmpType.IP
            Case ClassOASProperties.SNMPValueTypes.ObjectIdentifier : Return SnmpType.ObjectIdentifier
            Case Else
                Dim known As SnmpType
                If m_LastTypes.TryGetValue(oid.ToString, known) Then Return known
                Dim r = m_Client.Get({oid})
                If r.Ok AndAlso r.Variables.Count = 1 Then
                    Dim code = r.Variables(0).Data.TypeCode
                    Select Case code
                        Case SnmpType.NoSuchObject, SnmpType.NoSuchInstance, SnmpType.EndOfMibView
                        Case Else
                            m_LastTypes(oid.ToString) = code
                            Return code
                    End Select
                End If
                Throw New InvalidOperationException("cannot tell which SNMP type to write to " & oid.ToString & " (it could not be read); set the tag's SNMP Write Type")
        End Select
    End Function

    ''' <summary>
    ''' Answers every party a write may have: a pending OPC UA write (positions 11 and 12), a
    ''' write-tags result with 0 for success or 20 for failure (positions 14 to 16), and the quality
    ''' delegate at 13. Each runs in its own Try so one failing answer does not block the others.
    ''' </summary>
    Private Sub CompleteWrite(info As Object(), ok As Boolean, reason As String)
        Try
            If CBool(info(11)) Then
                Dim pending = TryCast(info(12), ClassOPCUAWriteData)
                If pending IsNot Nothing AndAlso pending.okToUse Then
                    CType(CType(pending.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(pending.operationHandle, CType(pending.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, If(ok, NormeTra.UaBase.StatusCodes.Good, NormeTra.UaBase.StatusCodes.Bad), False)
                End If
            End If
        Catch
        End Try
        Try
            If CBool(info(14)) Then ModuleCommon_Utils.SetWriteTagsResult(True, CStr(info(16)), CInt(info(15)), If(ok, 0, 20))
        Catch
        End Try
        Try
            CType(info(13), ModuleCommon.DelegateQualityUpdate).Invoke(ok)
        Catch
        End Try
        Dim oidText = ""
        Try
            oidText = CStr(info(2))
        Catch
        End Try
        ' relogActive logs every failed write even when the same OID's write error is already
        ' active.
        SetError("Write - " & oidText, 4, Not ok, "Write to OID " & oidText & ": " & If(ok, "OK", reason), True)
    End Sub


    'EVALUATE THE LAST VALUE READ FOR AN OID AGAINST THE DATA TYPE OF A TAG
    Friend Function GetTagDiagnostic(oidText As String, dataType As ClassParameter.DataTypeTypes) As String
        'INVALID OID NUMBER
        Dim oid = ParseOid(oidText)
        ' Called from the interface thread; it reads only m_OidStatus, which is a concurrent
        ' dictionary.
        If oid Is Nothing Then Return "the OID """ & oidText & """ is not numeric (e.g. 1.3.6.1.2.1.1.3.0) - use Browse... to pick one."

        'GET CURRENT VALUES AND COMPARE
        Dim status As OidStatus = Nothing
        If Not m_OidStatus.TryGetValue(oid.ToString, status) Then Return ""            'NO INFO FOR THIS OID YET

        'DID THE AGENT REPORT AN ERROR FOR THE OID
        If status.Err <> "" Then Return "the agent reports """ & status.Err & """ for OID " & oid.ToString & " - use Browse... to pick an OID the agent has."
        ' Returns an empty string both when no problem is found and when there is nothing to judge
        ' yet.
        If status.Value Is Nothing Then Return ""                                      'NO SNMP DATA EXCHANGED YET

        Dim typeText = status.TypeCode.ToString
        Select Case dataType
            Case ClassParameter.DataTypeTypes.ArrayByte
                'NO SIMPLE COMPARE
                Return ""
            Case Else
                'TEXT VALUE - ONLY A NUMBER IN TEXT FITS A NUMERIC DATA TYPE
                Dim asText = TryCast(status.Value, String)
                If asText IsNot Nothing Then
                    Dim d As Double
                    If Double.TryParse(asText, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                        Return ""
                    Else
                        Return "the agent returns " & typeText & " """ & asText & """ for this OID - text can't be stored in a " & FriendlyType(dataType) & " tag, so it reads Bad. Set the tag's Data Type to String."
                    End If
                End If

                'TEST NUMERICAL VALUES AGAINST THE RANGE OF THE TAG'S DATA TYPE
                Dim lo As Decimal, hi As Decimal
                ' Floats and other types have no range here, so numeric values are not checked for
                ' them.
                If Not RangeOf(dataType, lo, hi) Then Return ""

                ' Values from ToOASValue are Integer, Long, ULong or String, and text has been
                ' handled above, so the Decimal conversion sees a number; a Counter32 of
                ' 3,000,000,000 exceeds an Integer tag's 2,147,483,647 and suggests a Long
                ' Integer, while a Counter64 suggests Unsigned Long Integer.
                Dim v = Convert.ToDecimal(status.Value, CultureInfo.InvariantCulture)
                If v < lo OrElse v > hi Then Return "the agent returns " & typeText & " " & v.ToString("N0", CultureInfo.InvariantCulture) & " for this OID, which doesn't fit a " & FriendlyType(dataType) & " tag (" & lo.ToString("N0", CultureInfo.InvariantCulture) & " to " & hi.ToString("N0", CultureInfo.InvariantCulture) & "). " & If(status.TypeCode = SnmpType.Counter64, "Use Unsigned Long Integer.", "Use Long Integer (or Unsigned Integer).")

        End Select
        Return ""           'NO PROBLEMS FOUND
    End Function

    ' Get the range of a data type 
    Private Shared Function RangeOf(dt As ClassParameter.DataTypeTypes, ByRef lo As Decimal, ByRef hi As Decimal) As Boolean
        ' Sets the inclusive range of each integer data type and returns False for any other type.
        Select Case dt
            Case ClassParameter.DataTypeTypes.SByteInteger : lo = -128 : hi = 127
            Case ClassParameter.DataTypeTypes.ByteInteger : lo = 0 : hi = 255
            Case ClassParameter.DataTypeTypes.ShortInteger : lo = -32768 : hi = 32767
            Case ClassParameter.DataTypeTypes.UShortInteger : lo = 0 : hi = 65535
            Case ClassParameter.DataTypeTypes.IntegerNumber : lo = -2147483648L : hi = 2147483647
            Case ClassParameter.DataTypeTypes.UIntegerNumber : lo = 0 : hi = 4294967295L
            Case ClassParameter.DataTypeTypes.LongInteger : lo = Long.MinValue : hi = Long.MaxValue
            Case ClassParameter.DataTypeTypes.ULongInteger : lo = 0 : hi = ULong.MaxValue
            Case Else : Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Display names for the types named in diagnostics; any other type falls back to its enum
    ''' name.
    ''' </summary>
    Private Shared Function FriendlyType(dt As ClassParameter.DataTypeTypes) As String
        Select Case dt
            Case ClassParameter.DataTypeTypes.DoubleFloat : Return "Double Float"
            Case ClassParameter.DataTypeTypes.SingleFloat : Return "Single Float"
            Case ClassParameter.DataTypeTypes.SByteInteger : Return "SByte"
            Case ClassParameter.DataTypeTypes.ByteInteger : Return "Byte"
            Case ClassParameter.DataTypeTypes.ShortInteger : Return "Short Integer"
            Case ClassParameter.DataTypeTypes.UShortInteger : Return "Unsigned Short Integer"
            Case ClassParameter.DataTypeTypes.IntegerNumber : Return "Integer"
            Case ClassParameter.DataTypeTypes.UIntegerNumber : Return "Unsigned Integer"
            Case ClassParameter.DataTypeTypes.LongInteger : Return "Long Integer"
            Case ClassParameter.DataTypeTypes.ULongInteger : Return "Unsigned Long Integer"
            Case Else : Return dt.ToString
        End Select

    End Function
    '=========================================================================================
    ' Value conversion
    '=========================================================================================
    Friend Shared Function ToOASValue(data As ISnmpData) As Object
        ' Unsigned 32-bit types are widened to Long so they fit a signed type; Counter64 stays
        ' Long up to Long.MaxValue and becomes ULong above it, so 2^63 is returned as ULong. Other
        ' types such as IP and OID return their text form.
        Select Case data.TypeCode
            Case SnmpType.Integer32 : Return CType(data, Lextm.SharpSnmpLib.Integer32).ToInt32
            Case SnmpType.Counter32 : Return CLng(CType(data, Lextm.SharpSnmpLib.Counter32).ToUInt32)
            Case SnmpType.Gauge32 : Return CLng(CType(data, Lextm.SharpSnmpLib.Gauge32).ToUInt32)
            Case SnmpType.TimeTicks : Return CLng(CType(data, Lextm.SharpSnmpLib.TimeTicks).ToUInt32)
            Case SnmpType.Counter64
                Dim ul = CType(data, Lextm.SharpSnmpLib.Counter64).ToUInt64
                If ul <= Long.MaxValue Then Return CLng(ul) Else Return ul
            Case SnmpType.OctetString : Return OctetsToText(CType(data, Lextm.SharpSnmpLib.OctetString))
            Case Else : Return data.ToString
        End Select
    End Function

    ''' <summary>
    ''' Printable ASCII plus tab, LF and CR is returned as text with trailing line breaks removed;
    ''' any other byte gives colon-separated hex, so bytes 0x00, 0x1A, 0xFF become "00:1A:FF". An
    ''' empty string returns empty text.
    ''' </summary>
    Friend Shared Function OctetsToText(s As Lextm.SharpSnmpLib.OctetString) As String
        Dim raw = s.GetRaw
        If raw.All(Function(b) (b >= 32 AndAlso b <= 126) OrElse b = 9 OrElse b = 10 OrElse b = 13) Then
            Return System.Text.Encoding.UTF8.GetString(raw).TrimEnd(ChrW(0), ControlChars.Lf, ControlChars.Cr)
        End If
        Return String.Join(":", raw.Select(Function(b) b.ToString("X2")))
    End Function

    ''' <summary>
    ''' Converts with the invariant culture; a value out of range, such as "-1" for Gauge32, makes
    ''' Convert throw, which ProcessWrites reports as a failed write.
    ''' </summary>
    Friend Shared Function ToSnmpData(value As Object, typeCode As SnmpType) As Lextm.SharpSnmpLib.ISnmpData
        Dim ic = CultureInfo.InvariantCulture
        Select Case typeCode
            Case SnmpType.Integer32 : Return New Lextm.SharpSnmpLib.Integer32(Convert.ToInt32(value, ic))
            Case SnmpType.Gauge32 : Return New Lextm.SharpSnmpLib.Gauge32(Convert.ToUInt32(value, ic))
            Case SnmpType.Counter32 : Return New Lextm.SharpSnmpLib.Counter32(Convert.ToUInt32(value, ic))
            Case SnmpType.Counter64 : Return New Lextm.SharpSnmpLib.Counter64(Convert.ToUInt64(value, ic))
            Case SnmpType.TimeTicks : Return New Lextm.SharpSnmpLib.TimeTicks(Convert.ToUInt32(value, ic))
            Case SnmpType.IP : Return New Lextm.SharpSnmpLib.IP(IPAddress.Parse(Convert.ToString(value, ic).Trim).GetAddressBytes)
            Case SnmpType.ObjectIdentifier : Return New Lextm.SharpSnmpLib.ObjectIdentifier(Convert.ToString(value, ic).Trim.TrimStart("."c))
            Case SnmpType.OctetString
                Dim t = Convert.ToString(value, ic)
                ' Hex text is sent as raw bytes and anything else as a text string.
                Dim hex = TryParseHex(t)
                Return If(hex IsNot Nothing, New Lextm.SharpSnmpLib.OctetString(hex), New Lextm.SharpSnmpLib.OctetString(t))
            Case Else : Throw New InvalidOperationException("writing SNMP type " & typeCode.ToString & " is not supported")
        End Select
    End Function

    ''' <summary>
    ''' Accepts "0x" followed by hex digits with optional spaces or colons, or colon-separated pairs
    ''' of at least two bytes: "0x0A 0B" and "0A:0B" both give two bytes. "ABCD", a single "AB",
    ''' "0x" and the odd-length "0xABC" return Nothing and are written as text.
    ''' </summary>
    Private Shared Function TryParseHex(text As String) As Byte()
        Dim s = If(text, "").Trim
        Dim digits As String
        If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
            digits = s.Substring(2).Replace(" ", "").Replace(":", "")
        ElseIf s.Length >= 5 AndAlso s.Split(":"c).All(Function(p) p.Length = 2 AndAlso Uri.IsHexDigit(p(0)) AndAlso Uri.IsHexDigit(p(1))) Then
            digits = s.Replace(":", "")
        Else
            Return Nothing
        End If
        If digits.Length = 0 OrElse digits.Length Mod 2 <> 0 OrElse Not digits.All(AddressOf Uri.IsHexDigit) Then Return Nothing
        Dim b(digits.Length \ 2 - 1) As Byte
        For i As Integer = 0 To b.Length - 1
            b(i) = Convert.ToByte(digits.Substring(i * 2, 2), 16)
        Next
        Return b
    End Function

    '=========================================================================================
    ' Errors with recovery + transactions
    '=========================================================================================
    Private Sub SetError(item As String, id As Integer, active As Boolean, message As String, Optional relogActive As Boolean = False)
        ' Logs only when an item changes state, so a repeated active error is logged once;
        ' relogActive also logs repeats of an active error. Both threads call this, hence the
        ' lock.
        Dim changed As Boolean
        SyncLock m_ActiveErrors
            changed = If(active, m_ActiveErrors.Add(item), m_ActiveErrors.Remove(item))
        End SyncLock
        If changed OrElse (active AndAlso relogActive) Then
            Try
                If active Then
                    OASLogs.LogSystemErrorWithStack(0, True, "SNMP", m_Name, item, id, m_Name & ": " & message, False, False, "", New StackFrame(0, True))
                Else
                    OASLogs.LogSystemError(0, False, "SNMP", m_Name, item, id, m_Name & ": " & message, False, False, "")
                End If
            Catch
            End Try
            LogTransaction(If(active, "*** ", "") & item & ": " & message)
        End If
    End Sub

    ''' <summary>
    ''' Writes to the driver transaction log only when transaction logging is on; failures are
    ''' ignored.
    ''' </summary>
    Private Sub LogTransaction(text As String)
        Try
            If OASLogs.m_LogTransactionsDriverInterface Then OASLogs.LogCustomString("Driver-" & m_Name, "SNMP " & text)
        Catch
        End Try
    End Sub

    ' True while the channel polls the failover address
    Friend ReadOnly Property IsUsingFailoverParameters As Boolean
        Get
            ' Read without Volatile from other threads, so a caller may briefly see the previous
            ' address.
            Return m_UsingFailover
        End Get
    End Property

    ' Force flags set from the device's environment tag; a change is applied by the worker
    ' thread on its next pass.
    Friend WriteOnly Property ForceFailover As Boolean
        Set(value As Boolean)
            ' Only a real change sets the change flag, so repeating the same value triggers no
            ' switch.
            If value <> Volatile.Read(m_ForceFailover) Then
                Volatile.Write(m_ForceFailover, value)
                Volatile.Write(m_ForceFailoverChanged, True)
            End If
        End Set
    End Property
    Friend WriteOnly Property ForcePrimary As Boolean
        Set(value As Boolean)
            ' Holding the primary also stops failover alternation through FailoverAllowed.
            If value <> Volatile.Read(m_ForcePrimary) Then
                Volatile.Write(m_ForcePrimary, value)
                Volatile.Write(m_ForceFailoverChanged, True)
            End If
        End Set
    End Property
    ' FAILOVER ALTERNATION IS ALLOWED ONLY WHEN CONFIGURED, ENABLED AND NOT HELD ON THE PRIMARY ADDRESS BY THE ENVIRONMENT TAG
    Private ReadOnly Property FailoverAllowed As Boolean
        Get
            ' False before any settings exist, when failover is disabled or has no address, or
            ' while the primary is forced.
            Return m_Settings IsNot Nothing AndAlso m_Settings.HasFailover AndAlso Not Volatile.Read(m_ForcePrimary)
        End Get
    End Property
    Friend ReadOnly Property HasCommError As Boolean
        Get
            Return Volatile.Read(m_CommError)
        End Get
    End Property
    Friend ReadOnly Property IsConnected As Boolean
        Get
            Return Volatile.Read(m_Connected)
        End Get
    End Property

    ''' <summary>
    ''' Parsed setup values; the defaults remain only for the trap fields when the info array is too
    ''' short to hold them.
    ''' </summary>
    Private Class Settings
        Friend IPAddress As String = ""
        Friend Port As Integer = 161
        Friend Version As ClassOASProperties.SNMPVersions = ClassOASProperties.SNMPVersions.v2c
        Friend ReadCommunity As String = "public"
        Friend WriteCommunity As String = ""
        Friend V3User As String = ""
        Friend V3AuthProtocol As ClassOASProperties.SNMPAuthProtocols = ClassOASProperties.SNMPAuthProtocols.SHA1
        Friend V3AuthPassword As String = ""
        Friend V3PrivProtocol As ClassOASProperties.SNMPPrivProtocols = ClassOASProperties.SNMPPrivProtocols.AES128
        Friend V3PrivPassword As String = ""
        Friend V3ContextName As String = ""
        Friend MaxOidsPerRequest As Integer = 20
        Friend MaxRepetitions As Integer = 10
        Friend TimeoutMs As Integer = 3000
        Friend Retries As Integer = 1
        Friend EnableFailover As Boolean = False
        Friend FailoverIPAddress As String = ""
        Friend CheckToReturnToOnlineRate As Double = 60
        Friend ReceiveTraps As Boolean = False
        Friend TrapPort As Integer = 162

        ''' <summary>
        ''' Clamps the numeric fields: Max OIDs and Max Repetitions to at least 1, Timeout to at
        ''' least 100 ms, Retries to at least 0, so a timeout of 0 becomes 100.
        ''' </summary>
        Friend Shared Function FromInfo(info() As Object) As Settings
            Dim s As New Settings
            s.IPAddress = CStr(info(InfoIPAddress))
            s.Port = CInt(info(InfoPort))
            s.Version = CType(info(InfoVersion), ClassOASProperties.SNMPVersions)
            s.ReadCommunity = CStr(info(InfoReadCommunity))
            s.WriteCommunity = CStr(info(InfoWriteCommunity))
            s.V3User = CStr(info(InfoV3User))
            s.V3AuthProtocol = CType(info(InfoV3AuthProtocol), ClassOASProperties.SNMPAuthProtocols)
            s.V3AuthPassword = CStr(info(InfoV3AuthPassword))
            s.V3PrivProtocol = CType(info(InfoV3PrivProtocol), ClassOASProperties.SNMPPrivProtocols)
            s.V3PrivPassword = CStr(info(InfoV3PrivPassword))
            s.V3ContextName = CStr(info(InfoV3ContextName))
            s.MaxOidsPerRequest = Math.Max(1, CInt(info(InfoMaxOidsPerRequest)))
            s.MaxRepetitions = Math.Max(1, CInt(info(InfoMaxRepetitions)))
            s.TimeoutMs = Math.Max(100, CInt(info(InfoTimeout)))
            s.Retries = Math.Max(0, CInt(info(InfoRetries)))
            s.EnableFailover = CBool(info(InfoEnableFailover))
            s.FailoverIPAddress = CStr(info(InfoFailoverIPAddress))
            s.CheckToReturnToOnlineRate = CDbl(info(InfoCheckToReturnToOnlineRate))
            'GUARD THE LENGTH IN CASE SETTINGS BUILT ELSEWHERE HAVE NO TRAP FIELDS
            If info.Length > InfoTrapPort Then
                s.ReceiveTraps = CBool(info(InfoReceiveTraps))
                s.TrapPort = CInt(info(InfoTrapPort))
            End If
            Return s
        End Function
        ''' <summary>
        ''' A failover address of only spaces counts as no failover.
        ''' </summary>
        Friend ReadOnly Property HasFailover As Boolean
            Get
                Return EnableFailover AndAlso (FailoverIPAddress & "").Trim <> ""
            End Get
        End Property
        ''' <summary>
        ''' Joined with Chr(0) so neighbouring fields cannot run together; the rate uses the
        ''' invariant culture so the same setup always yields the same text.
        ''' </summary>
        Friend Function Signature() As String
            ' every setup parameter except the two traps fields - those are handled by the
            ' trap subscription sync and must not restart the agent client
            Return String.Join(Chr(0), {IPAddress, Port.ToString, Version.ToString, ReadCommunity, WriteCommunity, V3User, V3AuthProtocol.ToString, V3AuthPassword, V3PrivProtocol.ToString, V3PrivPassword, V3ContextName, MaxOidsPerRequest.ToString, MaxRepetitions.ToString, TimeoutMs.ToString, Retries.ToString, EnableFailover.ToString, FailoverIPAddress, CheckToReturnToOnlineRate.ToString(CultureInfo.InvariantCulture)})
        End Function
        ' everything the trap subscription depends on - empty when traps are not enabled
        Friend Function TrapSignature() As String
            ' The failover address counts only while failover is active, so changing it with
            ' failover disabled does not resubscribe.
            If Not ReceiveTraps Then Return ""
            Return String.Join(Chr(0), {TrapPort.ToString, IPAddress, If(HasFailover, FailoverIPAddress, ""), Version.ToString, ReadCommunity, V3User, V3AuthProtocol.ToString, V3AuthPassword, V3PrivProtocol.ToString, V3PrivPassword})
        End Function
    End Class

    'TAG HELPER CLASS
    Private Class SnmpTag
        ''' <summary>
        ''' OidText keeps what the user entered for messages and callbacks, and Oid is its parsed
        ''' form or Nothing when it is not numeric.
        ''' </summary>
        Friend FullTagPath As String
        Friend OidText As String
        Friend Oid As ObjectIdentifier
        Friend WriteType As ClassOASProperties.SNMPValueTypes
        Friend PollingRate As Double
        Friend Callback As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues
        ''' <summary>
        ''' HasReported, LastValue and LastQuality hold the last report and drive the repeat check
        ''' in ReportTag; Failed blocks all further reports after a callback throws.
        ''' </summary>
        Friend HasReported As Boolean
        Friend LastValue As Object
        Friend LastQuality As Boolean
        Friend Failed As Boolean
    End Class

    'POLL HELPER CLASS
    Private Class PollGroup
        ''' <summary>
        ''' NextDue is pushed forward by RateSeconds before each read, and setting it to the current
        ''' time forces a read on the next pass.
        ''' </summary>
        Friend RateSeconds As Double
        Friend NextDue As Date
        Friend Oids As New List(Of ObjectIdentifier)
    End Class

    ' last known value / quality / error of one OID (for tag diagnostics)
    Private NotInheritable Class OidStatus
        ''' <summary>
        ''' One object per OID, replaced as a whole on each report; Err is empty for a good read and
        ''' Value is Nothing for a Bad one.
        ''' </summary>
        Friend TypeCode As SnmpType
        Friend Value As Object
        Friend Err As String = ""
    End Class

End Class
