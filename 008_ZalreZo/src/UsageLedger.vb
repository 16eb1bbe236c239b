' Keeps a persistent record of when each feature, driver or client behaviour was first observed,
' and turns it into a plain-text quote request. The state lives in a shared UsageLedgerState
' guarded by one semaphore, and it is written to a JSON file in the config directory whenever an
' entry is first stamped or the ledger is reset. A timer calls PollOnce every minute, which scans
' the current configuration (SnapshotStaticConfig) and the in-memory session records
' (DeriveActiveSkuSignals) and latches every true key through RecordFirstSeen. BuildQuoteTabText
' runs the same poll on demand, then merges the static snapshot, a cloned ledger, live session
' signals and license properties into a checklist, which GetQuoteAsObjectArray wraps as a single
' property. Session-derived keys appear only when connection code calls hooks such as
' RecordSessionTransport and RecordSubscription.
Imports BrilaRel
Imports System.Collections.Concurrent
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' All members are Shared, so the ledger, file path, poller timer and session table are
''' process-wide and there is no instance state.
''' </summary>
Friend Class UsageLedger
    Private Const FILE_NAME As String = "UsageLedger.json"
    ''' <summary>
    ''' A loaded file whose SchemaVersion differs from this value is discarded and replaced by a
    ''' fresh state in LoadOrCreateNoLock.
    ''' </summary>
    Private Const CURRENT_SCHEMA_VERSION As Integer = 1

    ''' <summary>
    ''' Read and changed only while s_lock is held, and replaced wholesale by Reset; GetSnapshot
    ''' hands out copies rather than this object.
    ''' </summary>
    Private Shared s_state As UsageLedgerState
    Private Shared s_filePath As String
    ''' <summary>
    ''' Binary semaphore used as a mutex. It is not reentrant, so methods ending in NoLock assume
    ''' the caller already holds it and must never try to take it again.
    ''' </summary>
    Private Shared ReadOnly s_lock As New Threading.SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Set once inside the semaphore; later Initialize calls take the semaphore, see True and exit.
    ''' </summary>
    Private Shared s_initialized As Boolean = False
    ''' <summary>
    ''' Sixty seconds, used both as the first delay and as the repeat period of s_pollTimer.
    ''' </summary>
    Private Const POLL_INTERVAL_MS As Integer = 60000
    Private Shared s_pollTimer As System.Threading.Timer
    ''' <summary>
    ''' Separate from s_lock, so starting or stopping the timer never waits on ledger file I/O.
    ''' </summary>
    Private Shared ReadOnly s_pollerLock As New Object

    ' Drivers whose presence also implies the matching feature SKU.
    Private Shared ReadOnly s_driverImplementedFeatureSkuMap As New Generic.Dictionary(Of String, String) From {
        {"MQTT", "MQTT"},
        {"Kafka", "Kafka"},
        {"AWSIoTGateway", "AWSIoT"},
        {"AzureIoT", "AzureIoT"},
        {"Snowflake", "Snowflake"}
    }

    Friend Shared Sub Initialize()
        Dim startThePoller As Boolean = False
        s_lock.Wait()
        Try
            If s_initialized Then Exit Sub
            ' The path is computed once from FENREVELSystem.configFilesDir and is not recomputed
            ' for the rest of the process.
            s_filePath = IO.Path.Combine(FENREVELSystem.configFilesDir, FILE_NAME)
            s_state = LoadOrCreateNoLock()
            s_initialized = True
            startThePoller = True
        Finally
            s_lock.Release()
        End Try
        ' The poller is started after the semaphore is released, so the poller lock and s_lock are
        ' never held together on this path.
        If startThePoller Then StartPoller()
    End Sub

    Friend Shared Sub RecordFirstSeen(featureKey As String, source As String)
        ' Null or empty keys are ignored without even initializing the ledger.
        If String.IsNullOrEmpty(featureKey) Then Exit Sub
        ' Initialization runs before Wait because Initialize takes the same non-reentrant
        ' semaphore; calling it while holding s_lock would block forever.
        EnsureInitialized()
        s_lock.Wait()
        Try
            Dim fr As FeatureRecord = Nothing
            If Not s_state.Features.TryGetValue(featureKey, fr) Then
                fr = New FeatureRecord()
                s_state.Features(featureKey) = fr
            End If
            ' First-seen is a latch: once a record has a timestamp, later calls with the same key
            ' change neither the time nor the source and do not write the file. A record that
            ' exists but has an empty FirstSeen, for example one read from disk without that
            ' member, is stamped here.
            If String.IsNullOrEmpty(fr.FirstSeen) Then
                fr.FirstSeen = NowIso()
                fr.Source = source
                ' The whole ledger is rewritten on each new stamp, so disk writes grow with the
                ' number of distinct keys, not with the number of calls.
                FlushNoLock()
            End If
        Finally
            s_lock.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Discards every feature record, restarts EngineFirstSeen at the current time, persists that
    ''' state and returns the previous EngineFirstSeen string.
    ''' </summary>
    Friend Shared Function Reset() As String
        EnsureInitialized()
        s_lock.Wait()
        Try
            Dim oldFirstSeen As String = s_state.EngineFirstSeen
            s_state = New UsageLedgerState() With {
                .SchemaVersion = CURRENT_SCHEMA_VERSION,
                .EngineFirstSeen = NowIso(),
                .Features = New Generic.Dictionary(Of String, FeatureRecord)
            }
            FlushNoLock()
            Return oldFirstSeen
        Finally
            s_lock.Release()
        End Try
    End Function

    Friend Shared Function GetSnapshot() As UsageLedgerState
        EnsureInitialized()
        s_lock.Wait()
        Try
            ' A copy is returned so callers can read it after the semaphore is released without
            ' racing RecordFirstSeen or Reset, and changes made to it never reach the ledger or
            ' the file.
            Return CloneState(s_state)
        Finally
            s_lock.Release()
        End Try
    End Function

    Friend Shared ReadOnly Property FilePath As String
        Get
            ' Reading the path forces initialization, since s_filePath stays Nothing until
            ' Initialize runs.
            EnsureInitialized()
            Return s_filePath
        End Get
    End Property

    ' ----- internals -----

    Private Shared Sub EnsureInitialized()
        ' Fast path without the semaphore; Initialize repeats the check under s_lock, so
        ' concurrent first callers load the file only once.
        If Not s_initialized Then Initialize()
    End Sub

    ''' <summary>
    ''' Called only from Initialize while s_lock is held.
    ''' </summary>
    Private Shared Function LoadOrCreateNoLock() As UsageLedgerState
        Try
            If IO.File.Exists(s_filePath) Then
                Dim json As String = IO.File.ReadAllText(s_filePath)
                ' Any failure here, whether a read error or malformed JSON, is swallowed by the
                ' Catch below and falls through to a new empty state.
                Dim state As UsageLedgerState = JsonSerializer.Deserialize(Of UsageLedgerState)(json, SerializerOptions())
                ' A null result, for example a file containing only JSON null, or a different
                ' SchemaVersion is handled like a missing file, and the old content is overwritten
                ' at the next flush.
                If state IsNot Nothing AndAlso state.SchemaVersion = CURRENT_SCHEMA_VERSION Then
                    ' If Features came back Nothing, an empty dictionary is substituted so later
                    ' TryGetValue and CloneState calls always have a dictionary to work on.
                    If state.Features Is Nothing Then state.Features = New Generic.Dictionary(Of String, FeatureRecord)
                    Return state
                End If
            End If
        Catch
            ' Treat as empty/corrupt and proceed to defaults
        End Try
        ' The fresh state is held only in memory here; nothing is written until the first
        ' RecordFirstSeen or Reset flushes it, and EngineFirstSeen records the load time.
        Return New UsageLedgerState() With {
            .SchemaVersion = CURRENT_SCHEMA_VERSION,
            .EngineFirstSeen = NowIso(),
            .Features = New Generic.Dictionary(Of String, FeatureRecord)
        }
    End Function

    ''' <summary>
    ''' Callers must hold s_lock, because two concurrent flushes would share the same .tmp file.
    ''' </summary>
    Private Shared Sub FlushNoLock()
        Try
            Dim json As String = JsonSerializer.Serialize(s_state, SerializerOptions())
            ' For a ledger at <configFilesDir>\UsageLedger.json the staging file is
            ' <configFilesDir>\UsageLedger.json.tmp in the same directory.
            Dim tmp As String = s_filePath & ".tmp"
            ' Write-then-rename to avoid partial reads if the engine is killed mid-write
            IO.File.WriteAllText(tmp, json)
            ' The overwrite flag lets the move replace an existing ledger file; without it the
            ' move would throw once the file exists, and every flush after the first would end in
            ' the Catch.
            IO.File.Move(tmp, s_filePath, True)
        Catch
            ' Swallow — persistence is best-effort. In-memory state remains correct
            ' for the current process; we'll try to persist again on the next add.
        End Try
    End Sub

    ''' <summary>
    ''' Each FeatureRecord is copied field by field, so the clone shares no mutable records with the
    ''' ledger; the new dictionary is presized to the source count.
    ''' </summary>
    Private Shared Function CloneState(src As UsageLedgerState) As UsageLedgerState
        Dim clone As New UsageLedgerState() With {
            .SchemaVersion = src.SchemaVersion,
            .EngineFirstSeen = src.EngineFirstSeen,
            .Features = New Generic.Dictionary(Of String, FeatureRecord)(src.Features.Count)
        }
        For Each kvp As Generic.KeyValuePair(Of String, FeatureRecord) In src.Features
            clone.Features(kvp.Key) = New FeatureRecord() With {
                .FirstSeen = kvp.Value.FirstSeen,
                .Source = kvp.Value.Source
            }
        Next
        Return clone
    End Function

    Private Shared Function NowIso() As String
        ' The round-trip "o" format puts a 'T' between date and time, which BuildQuoteTabText
        ' relies on to print only the date part of EngineFirstSeen.
        Return DateTime.UtcNow.ToString("o")
    End Function

    Private Shared Function SerializerOptions() As JsonSerializerOptions
        ' Built fresh on each call. WhenWritingNull leaves null members, such as a Source passed
        ' as Nothing, out of the file.
        Return New JsonSerializerOptions() With {
            .WriteIndented = True,
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
        }
    End Function

    ' ----- License snapshot -----

    Friend Shared Function SnapshotLicenseContext() As LicenseContextSnapshot
        ' License reads are split into separate Try groups, so a failure in one group leaves that
        ' group's fields at their defaults while the others are still filled.
        Dim ctx As New LicenseContextSnapshot() With {
            .LicensedSKUs = New Generic.Dictionary(Of String, Boolean)()
        }

        ' All assignments in this block share one Try, so a throw partway through leaves the
        ' fields after it unset.
        Try
            ctx.IsDemo = FENREVELLicense.LicenseDemoMode
            ctx.IsDeveloper = FENREVELLicense.DeveloperLicense
            ctx.IsFullyLicensed = FENREVELLicense.FullyLicensed
            ctx.RestrictedNumberOfTags = FENREVELLicense.RestrictedNumberOfTags
            ' A client limit of 1 means networking is not enabled.
            ctx.NetworkingEnabled = (FENREVELLicense.RestrictedNumberOfClients <> 1)
            ' A Nothing serial number becomes an empty string, so the quote line prints an empty
            ' value.
            ctx.LicenseSerialNumber = If(LicenseSerialNumber, "")
            ctx.DemoDaysRemaining = ComputeDemoDaysRemainingNoThrow()
        Catch
        End Try

        Try
            ctx.EntitlementString = FENREVELLicense.GetLicenseString()
        Catch
            ctx.EntitlementString = ""
        End Try

        Try
            ctx.LicenseCode = FENREVELLicense.RawLicenseCode()
        Catch
            ctx.LicenseCode = ""
        End Try

        ' The SKU dictionary is filled in place; if a read throws, the keys written before it
        ' remain.
        PopulateLicensedSKUsNoThrow(ctx.LicensedSKUs)

        Return ctx
    End Function

    Private Shared Function ComputeDemoDaysRemainingNoThrow() As Integer
        ' Non-demo licenses always report 0.
        If Not FENREVELLicense.LicenseDemoMode Then Return 0
        Try
            ' Demo dates more than one day in the past return 0. For a date up to a day in the
            ' past, Days truncates the negative span toward zero and also gives 0; a date 2.5 days
            ' ahead gives 2.
            If FENREVELLicense.LicenseDemoDate < DateTime.UtcNow.AddDays(-1) Then Return 0
            Dim ts As TimeSpan = FENREVELLicense.LicenseDemoDate.Subtract(DateTime.UtcNow)
            Return ts.Days
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Keys are this class's SKU names, mapped from FENREVELLicense flags whose names differ in
    ''' places; for example, TrendNET_License feeds "TrendDotNet". Existing values are overwritten,
    ''' and a throw stops filling at that point.
    ''' </summary>
    Private Shared Sub PopulateLicensedSKUsNoThrow(into As Generic.Dictionary(Of String, Boolean))
        Try
            into("UIEngine") = FENREVELLicense.UIEngine_License
            into("WinFormHMI") = FENREVELLicense.WinFormHMI_License
            into("WPFHMI") = FENREVELLicense.WPFHMI_License
            into("WebHMI") = FENREVELLicense.WebHMI_License
            into("WebTrend") = FENREVELLicense.WebTrend_License
            into("TrendDotNet") = FENREVELLicense.TrendNET_License
            into("WebAlarm") = FENREVELLicense.WebAlarm_License
            into("AlarmDotNet") = FENREVELLicense.AlarmNET_License
            into("DataLog") = FENREVELLicense.DataLog_License
            into("DataRoute") = FENREVELLicense.DataRoute_License
            into("Recipe") = FENREVELLicense.Recipe_License
            into("Report") = FENREVELLicense.Report_License
            into("Excel") = FENREVELLicense.Excel_License
            into("RESTAPI") = FENREVELLicense.REST_License
            into("DotNetConnector") = FENREVELLicense.NETDataConnector_License
            into("OPCClient") = FENREVELLicense.OPCClient_License
            into("MQTT") = FENREVELLicense.MQTT_License
            into("Kafka") = FENREVELLicense.Kafka_License
            into("AWSIoT") = FENREVELLicense.AWSIoTGateway_License
            into("AzureIoT") = FENREVELLicense.Azure_License
            into("MCPService") = FENREVELLicense.MCP_License
            into("Snowflake") = FENREVELLicense.Snowflake_License
            into("oBIX") = FENREVELLicense.m_oBIX_License
            into("Modbus") = FENREVELLicense.Modbus_License
            into("ABLogix") = FENREVELLicense.ABLogix_License
            into("ABClassic") = FENREVELLicense.ABClassic_License
            into("ABSmart") = FENREVELLicense.ABSmart_License
            into("Siemens") = FENREVELLicense.Siemens_License
            into("MTConnect") = FENREVELLicense.MTConnect_License
            into("SNMP") = FENREVELLicense.SNMP_License
            into("BACnet") = FENREVELLicense.BACnet_License
            into("OPCGauge") = FENREVELLicense.OPCGauge_License
            into("PCL") = FENREVELLicense.PCL_License
        Catch
        End Try
    End Sub

    Friend Shared Sub StartPoller()
        SyncLock s_pollerLock
            ' A second call while a timer already exists does nothing.
            If s_pollTimer IsNot Nothing Then Exit Sub
            ' The first tick fires POLL_INTERVAL_MS after creation, not immediately. Callbacks run
            ' on thread-pool threads and can overlap if a poll outlasts the interval; the
            ' semaphore in RecordFirstSeen serializes their ledger writes.
            s_pollTimer = New System.Threading.Timer(AddressOf PollCallback,
                                                     Nothing,
                                                     POLL_INTERVAL_MS,
                                                     POLL_INTERVAL_MS)
        End SyncLock
    End Sub

    Friend Shared Sub StopPoller()
        SyncLock s_pollerLock
            If s_pollTimer Is Nothing Then Exit Sub
            ' Dispose stops future ticks. Setting the field to Nothing lets a later StartPoller
            ' create a new timer.
            s_pollTimer.Dispose()
            s_pollTimer = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Also called directly by BuildQuoteTabText. The two signal sources sit in separate Try
    ''' blocks, so an exception while scanning configuration does not skip the session-derived keys.
    ''' </summary>
    Friend Shared Sub PollOnce()
        Try
            ApplyStaticConfigSignals()
        Catch
        End Try
        Try
            ApplySessionBehaviorSignals()
        Catch
        End Try
    End Sub

    Private Shared Sub PollCallback(ByVal state As Object)
        ' The timer's state argument is always Nothing and is not used.
        PollOnce()
    End Sub

    Private Shared Sub ApplyStaticConfigSignals()
        Dim snap As StaticConfigSnapshot = SnapshotStaticConfig()
        If snap Is Nothing Then Exit Sub

        If snap.DriverTypesConfigured IsNot Nothing Then
            For Each kvp As KeyValuePair(Of String, Boolean) In snap.DriverTypesConfigured
                If kvp.Value Then
                    ' Configured drivers are recorded under a "Driver_" prefix, and drivers listed
                    ' in s_driverImplementedFeatureSkuMap also stamp their SKU. For example,
                    ' AWSIoTGateway = True stamps both "Driver_AWSIoTGateway" and "AWSIoT", while
                    ' Modbus = True stamps only "Driver_Modbus".
                    RecordFirstSeen("Driver_" & kvp.Key, "config")
                    Dim skuKey As String = Nothing
                    If s_driverImplementedFeatureSkuMap.TryGetValue(kvp.Key, skuKey) Then
                        RecordFirstSeen(skuKey, "config")
                    End If
                End If
            Next
        End If

        If snap.FeaturesConfigured IsNot Nothing Then
            For Each kvp As KeyValuePair(Of String, Boolean) In snap.FeaturesConfigured
                ' Feature keys are recorded without a prefix, such as "DataLog" or
                ' "AlarmNotification"; a False value never removes an existing entry.
                If kvp.Value Then RecordFirstSeen(kvp.Key, "config")
            Next
        End If
    End Sub

    ' Active sessions whose SubscribedTo* flags reveal real usage latch the
    ' corresponding SKU based on the session's transport (TCP / WebSocket / REST).
    ' The session-derived rules live in DeriveActiveSkuSignals; this poll hook
    ' just stamps the ledger with first-seen for any active keys this tick.
    Private Shared Sub ApplySessionBehaviorSignals()
        Dim active As Generic.Dictionary(Of String, Boolean) = DeriveActiveSkuSignals()
        If active Is Nothing Then Exit Sub
        For Each kvp As KeyValuePair(Of String, Boolean) In active
            ' False entries are skipped, and a key that later turns False keeps its ledger entry,
            ' so the ledger only grows until Reset.
            If kvp.Value Then RecordFirstSeen(kvp.Key, "session-behavior")
        Next
    End Sub

    ' ----- Get-a-Quote tab -----
    ' Builds a checklist body from the static config snapshot, the ledger and
    ' the live session signals.

    Friend Shared Function BuildQuoteTabText() As String
        ' Refresh all polls (static config + session-behavior) so the snapshot
        ' below reflects the current state. Catch-wrapped so a poller failure
        ' can't stop the report from being produced.
        Try
            PollOnce()
        Catch
        End Try

        Dim sb As New System.Text.StringBuilder()
        Dim static_ As StaticConfigSnapshot = Nothing
        Dim ctx_ As LicenseContextSnapshot = Nothing
        Dim ledger_ As UsageLedgerState = Nothing
        Dim sessionSignals_ As Generic.Dictionary(Of String, Boolean) = Nothing
        ' All four snapshots share one Try, so if any of them throws the method returns a single
        ' error line instead of a partial checklist.
        Try
            static_ = SnapshotStaticConfig()
            ctx_ = SnapshotLicenseContext()
            ledger_ = GetSnapshot()
            sessionSignals_ = DeriveActiveSkuSignals()
        Catch ex As Exception
            sb.AppendLine("Get-a-Quote: snapshot error — " & ex.Message)
            Return sb.ToString()
        End Try

        Dim tagCount As Integer = 0
        Try
            ' A failed tag count prints as 0.
            tagCount = FENREVELTags.GetTagCount()
        Catch
        End Try

        ' Header
        sb.AppendLine("sales@vendor.example")
        sb.AppendLine()
        sb.AppendLine("Get a Quote — FENREVEL Sales Inquiry Summary")
        sb.AppendLine("=========================================")
        ' Times here are UTC, matching the UTC timestamps stored in the ledger.
        sb.AppendLine("Quote generated: " & DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm") & " UTC")
        If ledger_ IsNot Nothing AndAlso Not String.IsNullOrEmpty(ledger_.EngineFirstSeen) Then
            Dim firstSeen As String = ledger_.EngineFirstSeen
            ' Keeps only the text before 'T'; a value with no 'T', or one that starts with it, is
            ' printed unchanged.
            Dim tIdx As Integer = firstSeen.IndexOf("T"c)
            If tIdx > 0 Then firstSeen = firstSeen.Substring(0, tIdx)
            sb.AppendLine("FENREVEL install tracked since: " & firstSeen)
        End If
        sb.AppendLine()

        ' --- Output: license, drivers, features, REST/Web, .NET ---

        ' License info
        sb.AppendLine("Hi FENREVEL Sales,")
        sb.AppendLine()
        sb.AppendLine("I'd like a quote for the following:")
        sb.AppendLine()
        sb.AppendLine("License Information:")
        If ctx_ IsNot Nothing Then
            sb.AppendLine("  Demo License: " & ctx_.IsDemo.ToString())
            If ctx_.IsDemo Then sb.AppendLine("  Demo Days Remaining: " & ctx_.DemoDaysRemaining.ToString())
            sb.AppendLine("  Fully Licensed: " & ctx_.IsFullyLicensed.ToString())
            sb.AppendLine("  Serial Number: " & ctx_.LicenseSerialNumber)
            sb.AppendLine("  License Code: " & ctx_.LicenseCode)
        End If
        sb.AppendLine()
        sb.AppendLine("Tag count: " & tagCount.ToString())

        ' Drivers
        sb.AppendLine()
        sb.AppendLine("Drivers — please check all that apply:")
        ' Driver lines reflect only the current configuration, not the ledger, so a driver removed
        ' since it was first seen prints unchecked.
        sb.AppendLine(Checklist("Modbus", DriverConfigured(static_, "Modbus")))
        sb.AppendLine(Checklist("AB Logix", DriverConfigured(static_, "ABLogix")))
        sb.AppendLine(Checklist("AB Classic", DriverConfigured(static_, "ABClassic")))
        sb.AppendLine(Checklist("AB Smart", DriverConfigured(static_, "ABSmart")))
        sb.AppendLine(Checklist("Siemens", DriverConfigured(static_, "Siemens")))
        sb.AppendLine(Checklist("MTConnect", DriverConfigured(static_, "MTConnect")))
        sb.AppendLine(Checklist("SNMP", DriverConfigured(static_, "SNMP")))
        sb.AppendLine(Checklist("BACnet", DriverConfigured(static_, "BACnet")))
        sb.AppendLine(Checklist("OPC", DriverConfigured(static_, "OPCUA")))

        ' Features
        sb.AppendLine()
        sb.AppendLine("Features — please check all that apply:")
        ' Feature lines also use the live configuration; "DataRoute" is True when a DataRoute
        ' group exists or any tag has a tag target.
        sb.AppendLine(Checklist("Data Log", StaticFeatureSet(static_, "DataLog")))
        sb.AppendLine(Checklist("Data Route", StaticFeatureSet(static_, "DataRoute")))
        sb.AppendLine(Checklist("Recipe", StaticFeatureSet(static_, "Recipe")))
        sb.AppendLine(Checklist("Report", StaticFeatureSet(static_, "Report")))
        ' Excel is printed unchecked regardless of configuration or ledger.
        sb.AppendLine(Checklist("Excel", False))
        ' OPC Client is the only entry in this section read from the ledger, so it stays checked
        ' once any call has stamped "OPCClient".
        sb.AppendLine(Checklist("OPC Client", LedgerFlagSet(ledger_, "OPCClient")))
        ' These lines check driver configuration under DriverTypes names, such as "AWSIoTGateway"
        ' rather than the SKU key "AWSIoT".
        sb.AppendLine(Checklist("MQTT", DriverConfigured(static_, "MQTT")))
        sb.AppendLine(Checklist("Kafka", DriverConfigured(static_, "Kafka")))
        sb.AppendLine(Checklist("Snowflake", DriverConfigured(static_, "Snowflake")))
        sb.AppendLine(Checklist("AWS IoT", DriverConfigured(static_, "AWSIoTGateway")))
        sb.AppendLine(Checklist("Azure IoT", DriverConfigured(static_, "AzureIoT")))

        ' REST / Web Dev
        sb.AppendLine()
        ' The header wording changes when either the ledger or the live session signals show any
        ' web or REST key. Because the ledger keeps past sightings, a WebSocket session that
        ' subscribed to trends and was stamped by a poll keeps this wording after it ends.
        Dim anyRestOrWeb As Boolean = (LedgerFlagSet(ledger_, "RESTAPI") OrElse LedgerFlagSet(ledger_, "WebAlarm") OrElse LedgerFlagSet(ledger_, "WebTrend") _
                                         OrElse LedgerFlagSet(ledger_, "WebHMI") OrElse LedgerFlagSet(ledger_, "WebOrRestOrUI_Activity") _
                                         OrElse SafeFlag(sessionSignals_, "RESTAPI") OrElse SafeFlag(sessionSignals_, "WebAlarm") OrElse SafeFlag(sessionSignals_, "WebTrend") OrElse SafeFlag(sessionSignals_, "WebHMI"))
        If anyRestOrWeb Then
            sb.AppendLine("REST / Web — FENREVEL Engine has detected the use of one or more of the following.")
            sb.AppendLine("Please check all that apply:")
        Else
            sb.AppendLine("REST / Web — please check all that apply:")
        End If
        sb.AppendLine(Checklist("UI Engine", False))
        sb.AppendLine(Checklist("Web HMI", False))
        ' Each line ORs the live signal with the ledger, so activity counts whether it is current
        ' or was latched earlier; the UI Engine and Web HMI lines above are always unchecked.
        sb.AppendLine(Checklist("REST API", SafeFlag(sessionSignals_, "RESTAPI") OrElse LedgerFlagSet(ledger_, "RESTAPI")))
        sb.AppendLine(Checklist("Web Trend", SafeFlag(sessionSignals_, "WebTrend") OrElse LedgerFlagSet(ledger_, "WebTrend")))
        sb.AppendLine(Checklist("Web Alarm", SafeFlag(sessionSignals_, "WebAlarm") OrElse LedgerFlagSet(ledger_, "WebAlarm")))

        ' .NET
        sb.AppendLine()
        ' Same pattern as the REST/Web block: ledger entries or live signals for the .NET keys
        ' decide the header wording.
        Dim anyDotNetDev As Boolean = (LedgerFlagSet(ledger_, "AlarmDotNet") OrElse LedgerFlagSet(ledger_, "TrendDotNet") _
                OrElse LedgerFlagSet(ledger_, "DataConsumer_DotNet") OrElse LedgerFlagSet(ledger_, "DotNetHMI_Activity") OrElse SafeFlag(sessionSignals_, "DataConsumer_DotNet") OrElse SafeFlag(sessionSignals_, "AlarmDotNet") OrElse SafeFlag(sessionSignals_, "TrendDotNet"))
        If anyDotNetDev Then
            sb.AppendLine(".NET — FENREVEL Engine has detected the use of one or more of the following.")
            sb.AppendLine("Please check all that apply:")
        Else
            sb.AppendLine(".NET — please check all that apply:")
        End If
        sb.AppendLine(Checklist("WinForm HMI", False))
        sb.AppendLine(Checklist("WPF HMI", False))
        sb.AppendLine(Checklist(".NET Connector", False))
        ' DataConsumer_DotNet affects only the header above, and no checklist line reads it.
        sb.AppendLine(Checklist("Trend .NET", SafeFlag(sessionSignals_, "TrendDotNet") OrElse LedgerFlagSet(ledger_, "TrendDotNet")))
        sb.AppendLine(Checklist("Alarm .NET", SafeFlag(sessionSignals_, "AlarmDotNet") OrElse LedgerFlagSet(ledger_, "AlarmDotNet")))

        sb.AppendLine()
        sb.AppendLine("Thanks!")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' For example, ("Modbus", True) gives "  [x] Modbus" and ("Modbus", False) gives "  [ ]
    ''' Modbus".
    ''' </summary>
    Private Shared Function Checklist(ByVal name As String, ByVal detected As Boolean) As String
        Return If(detected, "  [x] ", "  [ ] ") & name
    End Function

    Private Shared Function DriverConfigured(ByVal snap As StaticConfigSnapshot, ByVal key As String) As Boolean
        ' A Nothing snapshot or dictionary, or a key that is absent, reads as not configured,
        ' because TryGetValue leaves v False on a miss.
        If snap Is Nothing OrElse snap.DriverTypesConfigured Is Nothing Then Return False
        Dim v As Boolean = False
        snap.DriverTypesConfigured.TryGetValue(key, v)
        Return v
    End Function

    Private Shared Function StaticFeatureSet(ByVal snap As StaticConfigSnapshot, ByVal key As String) As Boolean
        ' Same lookup rules as DriverConfigured, applied to FeaturesConfigured.
        If snap Is Nothing OrElse snap.FeaturesConfigured Is Nothing Then Return False
        Dim v As Boolean = False
        snap.FeaturesConfigured.TryGetValue(key, v)
        Return v
    End Function

    Private Shared Function LedgerFlagSet(ByVal ledger As UsageLedgerState, ByVal key As String) As Boolean
        ' A key counts only if its record exists and has a non-empty FirstSeen, which is the same
        ' test RecordFirstSeen uses for its latch.
        If ledger Is Nothing OrElse ledger.Features Is Nothing Then Return False
        Dim rec As FeatureRecord = Nothing
        If Not ledger.Features.TryGetValue(key, rec) Then Return False
        Return rec IsNot Nothing AndAlso Not String.IsNullOrEmpty(rec.FirstSeen)
    End Function

    Private Shared Function SafeFlag(ByVal d As Generic.Dictionary(Of String, Boolean), ByVal key As String) As Boolean
        ' A Nothing dictionary and a missing key both read as False.
        If d Is Nothing Then Return False
        Dim v As Boolean = False
        d.TryGetValue(key, v)
        Return v
    End Function

    ' ============================================================================
    ' Live session-behavior tracking.
    ' Sessions record their login transport, whether they are a configuration
    ' app, and which kinds of data they subscribed to. DeriveActiveSkuSignals
    ' turns the records into Quote signals.
    ' ============================================================================

    Private Shared ReadOnly s_sessionBehaviors As New ConcurrentDictionary(Of String, SessionBehaviorRecord)

    ' Records how the client logged in. Re-stamps Transport every call so a
    ' session that re-authenticates resets to its current transport.
    Friend Shared Sub RecordSessionTransport(ByVal sessionId As String, ByVal transport As SessionTransport)
        ' Empty ids are ignored here and in the other session hooks, so they never create a
        ' record.
        If String.IsNullOrEmpty(sessionId) Then Exit Sub
        Dim rec As SessionBehaviorRecord = GetOrAddRecord(sessionId)
        ' Assigned on the shared record object without a lock; the subscription flags and config
        ' marker are kept across a transport change.
        rec.Transport = transport
    End Sub

    ' Permanent "this session is a configuration app" marker. Once set, a TCP
    ' session does NOT contribute to runtime SKU signals.
    Friend Shared Sub MarkConfigApp(ByVal sessionId As String)
        If String.IsNullOrEmpty(sessionId) Then Exit Sub
        ' Only the TCP branch of DeriveActiveSkuSignals reads this flag, so a config app on
        ' WebSocket or REST still produces signals.
        GetOrAddRecord(sessionId).IsConfigApp = True
    End Sub

    ' One-way latch into the matching SubscribedTo* flag.
    Friend Shared Sub RecordSubscription(ByVal sessionId As String, ByVal kind As SubscriptionKind)
        If String.IsNullOrEmpty(sessionId) Then Exit Sub
        Dim rec As SessionBehaviorRecord = GetOrAddRecord(sessionId)
        ' Kinds without a case leave the record unchanged, and flags are never cleared except by
        ' ForgetSession dropping the whole record.
        Select Case kind
            Case SubscriptionKind.Alarms
                rec.SubscribedToAlarms = True
            Case SubscriptionKind.Trends
                rec.SubscribedToTrends = True
            Case SubscriptionKind.TagData
                rec.SubscribedToTagData = True
            Case SubscriptionKind.DataLog
                rec.SubscribedToDataLog = True
            Case SubscriptionKind.AlarmLog
                rec.SubscribedToAlarmLog = True
        End Select
    End Sub

    ' Drops the session's record.
    Friend Shared Sub ForgetSession(ByVal sessionId As String)
        If String.IsNullOrEmpty(sessionId) Then Exit Sub
        Dim ignored As SessionBehaviorRecord = Nothing
        ' Removing a session withdraws it from later live signals, but ledger keys a poll already
        ' stamped from it remain.
        s_sessionBehaviors.TryRemove(sessionId, ignored)
    End Sub

    ' Derives active-SKU signals from live session records. Pure: no side
    ' effects on the ledger, no FENREVELLicense calls. Returns true for any SKU
    ' key that should be considered "active" because at least one session
    ' matches the corresponding transport+kind pattern. The poll loop
    ' latches these into the ledger as first-seen events.
    Friend Shared Function DeriveActiveSkuSignals() As Generic.Dictionary(Of String, Boolean)
        ' All seven keys are seeded False, so callers always see the full set even when no
        ' sessions exist.
        Dim signals As New Generic.Dictionary(Of String, Boolean) From {
            {"AlarmDotNet", False},
            {"TrendDotNet", False},
            {"DataConsumer_DotNet", False},
            {"WebAlarm", False},
            {"WebTrend", False},
            {"WebHMI", False},
            {"RESTAPI", False}
        }
        ' Values returns a point-in-time copy, so sessions added or removed during the loop do not
        ' break the enumeration.
        For Each rec As SessionBehaviorRecord In s_sessionBehaviors.Values
            If rec Is Nothing Then Continue For
            Select Case rec.Transport
                Case SessionTransport.TCP
                    ' For example, a TCP session with IsConfigApp and SubscribedToAlarms both True
                    ' adds nothing, while the same session without the marker sets AlarmDotNet.
                    If rec.IsConfigApp Then Continue For   ' config-app sessions don't count as runtime activity
                    If rec.SubscribedToAlarms Then signals("AlarmDotNet") = True
                    If rec.SubscribedToTrends Then signals("TrendDotNet") = True
                    If rec.SubscribedToTagData Then signals("DataConsumer_DotNet") = True
                Case SessionTransport.WebSocket
                    If rec.SubscribedToAlarms Then signals("WebAlarm") = True
                    If rec.SubscribedToTrends Then signals("WebTrend") = True
                    If rec.SubscribedToTagData Then signals("WebHMI") = True
                Case SessionTransport.REST
                    ' REST sessions set RESTAPI regardless of their subscription flags.
                    signals("RESTAPI") = True   ' any REST session = RESTAPI activity
                Case Else
                    ' Unknown / unset transport — contributes nothing.
            End Select
        Next
        Return signals
    End Function

    ' Returns the current count of tracked sessions.
    Friend Shared ReadOnly Property ActiveSessionCount() As Integer
        Get
            ' Counts every record still held, including config-app sessions and records with no
            ' transport set; a session leaves the count only through ForgetSession.
            Return s_sessionBehaviors.Count
        End Get
    End Property

    Private Shared Function GetOrAddRecord(ByVal sessionId As String) As SessionBehaviorRecord
        ' GetOrAdd returns the existing record when there is one; under contention the factory may
        ' run more than once, but only one record is stored and returned to every caller.
        Return s_sessionBehaviors.GetOrAdd(sessionId, Function(id) New SessionBehaviorRecord(id))
    End Function

    ' ----- Static config scan -----
    ' Inspect what's currently configured and return what's present. Each
    ' helper is zero-throw; if an underlying data store is unavailable the
    ' helper returns False and the scan continues.

    Friend Shared Function SnapshotStaticConfig() As StaticConfigSnapshot
        ' The returned object is never Nothing, and both dictionaries are always created.
        Dim s As New StaticConfigSnapshot() With {
            .DriverTypesConfigured = New Generic.Dictionary(Of String, Boolean)(),
            .FeaturesConfigured = New Generic.Dictionary(Of String, Boolean)()
        }

        ' Driver types — seed every enum member with False, then flip on the
        ' ones actually in the runtime driver interface collection.
        For Each n As String In [Enum].GetNames(GetType(DriverTypes))
            ' Seeding makes every DriverTypes name a key, so a driver absent from the runtime
            ' collection reads False instead of missing.
            s.DriverTypesConfigured(n) = False
        Next
        ' Runs after seeding because PopulateDriverTypesNoThrow only sets keys that already exist.
        PopulateDriverTypesNoThrow(s.DriverTypesConfigured)

        ' Features count as configured when they have at least one group/item.
        s.FeaturesConfigured("DataLog") = SafeCountGT0(Function() FENREVELDataLog.DBs.NumberOfDataLoggingGroups())
        ' Each count is read through a lambda, so an exception anywhere in the call chain is
        ' caught inside SafeCountGT0 and gives False for that feature alone.
        s.FeaturesConfigured("Recipe") = SafeCountGT0(Function() FENREVELRecipes.Recipes.NumberOfRecipes())
        s.FeaturesConfigured("Report") = SafeCountGT0(Function() FENREVELReports.Reports.NumberOfReports())
        s.FeaturesConfigured("AlarmLog") = SafeCountGT0(Function() FENREVELAlarmLog.AlarmDBs.NumberOfAlarmLoggingGroups())
        s.FeaturesConfigured("AlarmNotification") = SafeCountGT0(Function() FENREVELAlarmNotification.AlarmNotifications.NumberOfAlarmNotifications())

        ' DataRoute counts as configured if either a DataRoute group exists
        ' OR any tag has a tag target.
        Dim hasDataRouteGroup As Boolean = SafeCountGT0(Function() FENREVELDataRoute.DataRoutes.NumberOfDataRouteGroups())
        Dim hasDataRouteTarget As Boolean = AnyTagHasTagTargetNoThrow()
        ' For example, zero DataRoute groups but one tag with a target still yields True.
        s.FeaturesConfigured("DataRoute") = hasDataRouteGroup OrElse hasDataRouteTarget

        Return s
    End Function

    Private Shared Sub PopulateDriverTypesNoThrow(into As Generic.Dictionary(Of String, Boolean))
        Try
            ' A missing runtime collection leaves every seeded value False.
            Dim di As ClassDriverInterfacesAll = FENREVELDrivers.m_DriverInterfacesRuntimeAll
            If di Is Nothing OrElse di.m_RuntimeInterfaces Is Nothing Then Exit Sub
            ' Enumeration is synchronized on the collection object itself while its runtime
            ' interfaces are read.
            SyncLock di.m_RuntimeInterfaces
                For Each v As Object In di.m_RuntimeInterfaces.Values
                    Dim rec As ClassDriverInterfaceRuntime = TryCast(v, ClassDriverInterfaceRuntime)
                    If rec IsNot Nothing Then
                        ' The driver's ToString names the key, so a Driver whose text is "Modbus"
                        ' sets "Modbus"; names not seeded from the enum are ignored.
                        Dim key As String = rec.Driver.ToString
                        If into.ContainsKey(key) Then into(key) = True
                    End If
                Next
            End SyncLock
        Catch
        End Try
    End Sub

    Private Shared Function SafeCountGT0(getCount As Func(Of Integer)) As Boolean
        Try
            ' A count of 0 or less gives False, and so does any exception.
            Return getCount.Invoke() > 0
        Catch
            Return False
        End Try
    End Function

    ' Returns True if any tag has at least one tag target configured.
    ' Zero-throw; False on failure or empty dictionary.
    Private Shared Function AnyTagHasTagTargetNoThrow() As Boolean
        Try
            If FENREVELTags.m_Tags Is Nothing Then Return False
            ' Returning from inside SyncLock still releases the lock, and the scan stops at the
            ' first tag that has a target.
            SyncLock FENREVELTags.m_Tags
                For Each v As Object In FENREVELTags.m_Tags.Values
                    Dim t As ClassTag = TryCast(v, ClassTag)
                    ' Entries that are not ClassTag, or whose Value is Nothing, are skipped
                    ' instead of failing the scan.
                    If t IsNot Nothing AndAlso t.Value IsNot Nothing AndAlso t.Value.HasTagTarget Then
                        Return True
                    End If
                Next
            End SyncLock
        Catch
        End Try
        Return False
    End Function

    ' ============================================================================
    ' Quote Tab entry point.
    ' Returns ("Success", properties) where the single property "GetaQuote"
    ' holds the plain-text quote body, or ("Error", message) on failure.
    ' ============================================================================

    Friend Shared Function GetQuoteAsObjectArray(ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object
        ' A two-element array: index 0 holds the status string and index 1 the payload or error
        ' text.
        Dim ConvertedArray(1) As Object
        Try
            Dim quoteText As String = BuildQuoteTabText()
            Dim ListOfClassProperties As New List(Of BrateRa.ClassProperty)
            Dim FENREVELProperty As New BrateRa.ClassProperty
            FENREVELProperty.PropName = "GetaQuote"
            FENREVELProperty.PropValue = quoteText
            ListOfClassProperties.Add(FENREVELProperty)
            Dim ClassFENREVELProperties As New ClassFENREVELProperties()
            ConvertedArray(0) = "Success"
            ' ConvertPropertiesVersion and UseProtobuf are passed through unchanged to
            ' ConvertPropertiesToArray.
            ConvertedArray(1) = ClassFENREVELProperties.ConvertPropertiesToArray(ListOfClassProperties, ConvertPropertiesVersion, UseProtobuf)
        Catch ex As Exception
            ' BuildQuoteTabText reports its own snapshot failures inside the returned text, so
            ' this branch is reached only by exceptions raised elsewhere in the block, such as
            ' during conversion.
            ConvertedArray(0) = "Error"
            ConvertedArray(1) = "GetQuoteAsObjectArray failed: " & ex.Message
        End Try
        Return ConvertedArray
    End Function

End Class
