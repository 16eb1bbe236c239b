Imports Microsoft.AspNetCore.Mvc
Imports System.Collections.Generic
Imports System.Linq

Namespace CalraRen
''' <summary>
''' Exposes a read-only audit of DalveNor
''' usage and configuration so a downstream pricing/automation client can
''' translate it into a structured quote (one LDC per call).
''' </summary>
Public Class QuoteController
    Inherits RESTControllerBase

    ''' <summary>
    ''' Structured JSON snapshot of the connected LDC: every driver type
    ''' in service, every feature in service, session activity, and any
    ''' ambiguous cases the upstream caller should prompt the user
    ''' about. See <see cref="UsageLedger.SnapshotStaticConfig"/> and
    ''' <see cref="UsageLedger.SnapshotLicenseContext"/> for the inputs;
    ''' this controller is presentation-only.
    ''' </summary>
    <HttpGet("quote")>
    Public Function GetQuote() As IActionResult
        ' An exception from polling fails this request, while GetQuoteText ignores it and still
        ' renders.
        UsageLedger.PollOnce()

        Dim static_snap = UsageLedger.SnapshotStaticConfig()
        Dim license_snap = UsageLedger.SnapshotLicenseContext()
        Dim ledger = UsageLedger.GetSnapshot()
        Dim session_signals = UsageLedger.DeriveActiveSkuSignals()

        ' A failing tag count is reported as 0 so the rest of the quote still returns.
        Dim tag_count As Integer = 0
        Try
            tag_count = OASTags.GetTagCount()
        Catch
        End Try

        ' RestrictedNumberOfTags of 0 means unlimited, and with no license snapshot licensedLimit
        ' is 0 and unlimited is False.
        Dim response As New Dictionary(Of String, Object) From {
        {"generatedAt", DateTime.UtcNow.ToString("o")},
        {"schemaVersion", 1},
        {"engineVersion", GetEngineVersionNoThrow()},
        {"license", BuildLicenseSection(license_snap)},
        {"tags", New Dictionary(Of String, Object) From {
         {"currentCount", tag_count},
         {"licensedLimit", If(license_snap?.RestrictedNumberOfTags, 0)},
         {"unlimited", license_snap IsNot Nothing AndAlso license_snap.RestrictedNumberOfTags = 0}
     }},
        {"drivers", BuildDriversSection(static_snap, ledger)},
        {"features", BuildFeaturesSection(static_snap, session_signals, ledger)},
        {"sessionSignals", session_signals},
        {"ledgerEngineFirstSeen", If(ledger?.EngineFirstSeen, "")},
        {"ambiguous", BuildAmbiguousPrompts(session_signals)}
    }

        Return Ok(response)
    End Function

    ''' <summary>
    ''' Plain-text rendering of the same structured snapshot the
    ''' existing Quote Tab UI prints. Convenience endpoint for humans
    ''' and for any downstream client that just wants text. Identical
    ''' in content to the DalveNor UI Quote Tab; this is documented
    ''' in <see cref="UsageLedger.BuildQuoteTabText"/>.
    ''' </summary>
    <HttpGet("quote/text")>
    Public Function GetQuoteText() As IActionResult
        ' A polling failure is ignored, so the text is built from the ledger as it stood.
        Try
            UsageLedger.PollOnce()
        Catch
        End Try

        Dim text As String = ""
        Try
            text = UsageLedger.BuildQuoteTabText()
        Catch ex As Exception
            ' The error is returned as the text body with status 200.
            text = "Error building quote: " & ex.Message
        End Try

        Return Content(text, "text/plain")
    End Function

    ''' <summary>
    ''' Reset the usage ledger to a fresh deployment baseline. The
    ''' previous engineFirstSeen is returned in the response so callers
    ''' can archive the prior history if needed before resetting.
    ''' </summary>
    <HttpPost("quote/reset")>
    Public Function PostQuoteReset() As IActionResult
        ' The previous first-seen value may be Nothing; it is sent as "".
        Dim prev_engine_first_seen As String = UsageLedger.Reset()
        Return Ok(New Dictionary(Of String, Object) From {
        {"resetAt", DateTime.UtcNow.ToString("o")},
        {"previousEngineFirstSeen", If(prev_engine_first_seen, "")}
    })
    End Function

    Private Function BuildLicenseSection(snap As LicenseContextSnapshot) As Dictionary(Of String, Object)
        ' With no snapshot the license section is an empty object, not null.
        If snap Is Nothing Then Return New Dictionary(Of String, Object)()

        Return New Dictionary(Of String, Object) From {
            {"isDemo", snap.IsDemo},
            {"isDeveloper", snap.IsDeveloper},
            {"isFullyLicensed", snap.IsFullyLicensed},
            {"demoDaysRemaining", snap.DemoDaysRemaining},
            {"serialNumber", If(snap.LicenseSerialNumber, "")},
            {"networkingEnabled", snap.NetworkingEnabled},
            {"entitlementString", If(snap.EntitlementString, "")},
            {"licensedSKUs", If(snap.LicensedSKUs, New Dictionary(Of String, Boolean)())}
        }
    End Function

    ''' <summary>
    ''' Per-driver present (configured) flag derived from the live
    ''' <see cref="StaticConfigSnapshot"/>. <c>firstSeen</c> comes
    ''' from the persistent usage ledger so an unconfigured-now driver
    ''' still carries the date it was most recently observed.
    ''' </summary>
    Private Function BuildDriversSection(snap As StaticConfigSnapshot, ledger As UsageLedgerState) As List(Of Object)
        Dim drivers As New List(Of Object)()
        ' Only driver types in this set are listed; MQTT, Kafka and the cloud connectors appear
        ' under features instead.
        If snap Is Nothing OrElse snap.DriverTypesConfigured Is Nothing Then Return drivers

        Dim driver_skus As New HashSet(Of String) From {
            "Modbus", "ABLogix", "ABClassic", "ABSmart", "Siemens",
            "MTConnect", "SNMP", "BACnet", "OPCUA"
        }

        ' The dictionary value is the configured flag, so a type present with False is still
        ' listed with configured false.
        For Each kvp In snap.DriverTypesConfigured
            If Not driver_skus.Contains(kvp.Key) Then Continue For

            ' OPCUA maps to the "OPC" SKU
            Dim sales_sku As String = kvp.Key
            ' The ledger lookup keeps the driver type, for example "Driver_OPCUA", not the sales
            ' SKU.
            If kvp.Key = "OPCUA" Then sales_sku = "OPC"

            drivers.Add(New Dictionary(Of String, Object) From {
            {"driverType", kvp.Key},
            {"salesSku", sales_sku},
            {"mapped", True},
            {"configured", kvp.Value},
            {"firstSeen", FirstSeenFor(ledger, "Driver_" & kvp.Key)}
        })
        Next

        Return drivers
    End Function

    ''' <summary>
    ''' Configured-feature flag derived from <see cref="StaticConfigSnapshot"/>
    ''' plus session-behavior flags folded into the same collection.
    ''' Tags-as-features are intentionally absent.
    ''' </summary>
    Private Function BuildFeaturesSection(staticSnap As StaticConfigSnapshot, sessionSignals As Dictionary(Of String, Boolean), ledger As UsageLedgerState) As List(Of Object)
        Dim features As New List(Of Object)()

        '--Configuration-shaped features sourced from the options file
        Dim config_keys As String() = {"DataLog", "DataRoute", "Recipe", "Report", "AlarmLog", "AlarmNotification"}
        For Each k In config_keys
            ' A key missing from FeaturesConfigured counts as not detected.
            Dim detected As Boolean = staticSnap IsNot Nothing AndAlso staticSnap.FeaturesConfigured IsNot Nothing AndAlso staticSnap.FeaturesConfigured.ContainsKey(k) AndAlso staticSnap.FeaturesConfigured(k)
            features.Add(BuildFeatureEntry(k, detected, "config", ledger))
        Next

        '--Driver-typed features whose configured-presence is the source
        '  of truth. MQTT/Kafka/Snowflake/AWSIoT/AzureIoT live in
        '  StaticConfigSnapshot.DriverTypesConfigured under their
        '  feature SKU name; surface them as features too.
        Dim driver_backed_features As New Dictionary(Of String, String) From {
            {"MQTT", "MQTT"},
            {"Kafka", "Kafka"},
            {"Snowflake", "Snowflake"},
            {"AWSIoTGateway", "AWSIoT"},
            {"AzureIoT", "AzureIoT"}
        }

        ' The key is looked up in DriverTypesConfigured, and the value is the reported SKU and
        ' ledger key, so "AWSIoTGateway" appears as "AWSIoT".
        For Each kvp In driver_backed_features
            Dim detected As Boolean = staticSnap IsNot Nothing AndAlso staticSnap.DriverTypesConfigured IsNot Nothing AndAlso staticSnap.DriverTypesConfigured.ContainsKey(kvp.Key) AndAlso staticSnap.DriverTypesConfigured(kvp.Key)
            features.Add(BuildFeatureEntry(kvp.Value, detected, "config", ledger))
        Next

        '--Session-behavior features sourced from DeriveActiveSkuSignals.
        '  The WebHMI vs. UI Engine signals are surfaced under
        '  "ambiguous" instead.
        Dim session_keys As String() = {"RESTAPI", "AlarmDotNet", "TrendDotNet", "WebAlarm", "WebTrend"}
        ' WebAlarm and WebTrend appear both here and in the WebActivity prompt.
        For Each k In session_keys
            Dim detected As Boolean = sessionSignals IsNot Nothing AndAlso sessionSignals.ContainsKey(k) AndAlso sessionSignals(k)
            features.Add(BuildFeatureEntry(k, detected, "session-behavior", ledger))
        Next

        '--OPCClient: detected once a UA client binds to the OPCSystems
        '  server.
        Dim opc_client_first_seen As String = FirstSeenFor(ledger, "OPCClient")
        ' Detection rests only on the ledger, so any non-empty firstSeen marks OPCClient as
        ' detected.
        features.Add(New Dictionary(Of String, Object) From {
        {"sku", "OPCClient"},
        {"detected", Not String.IsNullOrEmpty(opc_client_first_seen)},
        {"source", "ua-server-session-activated"},
        {"firstSeen", opc_client_first_seen}
     })

        '--UIEngine slot: never detected on its own, but the persistent
        '  ledger may carry a firstSeen. Keeps the quote output shape
        '  forward-compatible.
        features.Add(New Dictionary(Of String, Object) From {
        {"sku", "UIEngine"},
        {"detected", False},
        {"source", "see-ambiguous"},
        {"firstSeen", FirstSeenFor(ledger, "UIEngine")}
     })

        Return features
    End Function

    Private Function BuildFeatureEntry(sku As String, detected As Boolean, source As String, ledger As UsageLedgerState) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"sku", sku},
            {"detected", detected},
            {"source", source},
            {"firstSeen", FirstSeenFor(ledger, sku)}
        }
    End Function

    ''' <summary>
    ''' A missing ledger, feature table or record gives "", meaning never seen.
    ''' </summary>
    Private Function FirstSeenFor(ledger As UsageLedgerState, key As String) As String
        If ledger Is Nothing OrElse ledger.Features Is Nothing Then Return ""
        Dim r As FeatureRecord = Nothing
        If Not ledger.Features.TryGetValue(key, r) Then Return ""
        Return If(r?.FirstSeen, "")
    End Function

    ''' <summary>
    ''' All three prompts are always returned, even when nothing is detected, so the client gets a
    ''' fixed list.
    ''' </summary>
    Private Function BuildAmbiguousPrompts(sessionSignals As Dictionary(Of String, Boolean)) As List(Of Object)
        Dim prompts As New List(Of Object)()

        '--Variant A: Web HMI / Web Alarm / Web Trend disambiguation
        Dim web_hmi_tag_data As Boolean = SafeFlag(sessionSignals, "WebHMI")
        Dim web_alarm As Boolean = SafeFlag(sessionSignals, "WebAlarm")
        Dim web_trend As Boolean = SafeFlag(sessionSignals, "WebTrend")
        ' Any one of the three web signals marks WebActivity as detected.
        Dim web_activity_detected As Boolean = web_hmi_tag_data OrElse web_alarm OrElse web_trend
        prompts.Add(New Dictionary(Of String, Object) From {
            {"category", "WebActivity"},
            {"detected", web_activity_detected},
            {"detectedSignals", New Dictionary(Of String, Boolean) From {
                {"webHmiTagData", web_hmi_tag_data},
                {"webAlarm", web_alarm},
                {"webTrend", web_trend}
            }},
            {"candidateSKUs", New String() {"WebHMI", "UIEngine", "WebAlarm", "WebTrend"}},
            {"prompt", "Browser-based activity detected. Web HMI and UI Engine cannot be fully distinguished from each other in this version. Please confirm which of these web products you are using (multi-select)."}
        })

        '--DataClient disambiguation across WinForm / WPF / DotNet Connector
        Dim dotnet_data As Boolean = SafeFlag(sessionSignals, "DataConsumer_DotNet")
        prompts.Add(New Dictionary(Of String, Object) From {
            {"category", "DotNetClient"},
            {"detected", dotnet_data},
            {"candidateSKUs", New String() {"WinFormHMI", "WPFHMI", "DotNetConnector"}},
            {"prompt", "A .NET tag-data client was detected. This could be WinForm HMI, WPF HMI, or the .NET Connector. Please confirm which (multi-select)."}
        })

        '--Excel: fully ambiguous; no current automatic signal
        prompts.Add(New Dictionary(Of String, Object) From {
            {"category", "Excel"},
            {"detected", False},
            {"candidateSKUs", New String() {"Excel"}},
            {"prompt", "Are you using the OAS Excel add-in? (Cannot auto-detect in this version.)"}
        })

        Return prompts
    End Function

    ''' <summary>
    ''' A missing dictionary or key reads as False.
    ''' </summary>
    Private Function SafeFlag(d As Dictionary(Of String, Boolean), key As String) As Boolean
        If d Is Nothing Then Return False
        Dim v As Boolean = False
        d.TryGetValue(key, v)
        Return v
    End Function

    Private Function GetEngineVersionNoThrow() As String
        Try
            ' The entry assembly can be Nothing under some hosts, so the executing assembly is the
            ' fallback, and any failure yields "".
            Dim Asm = System.Reflection.Assembly.GetEntryAssembly()
            If Asm Is Nothing Then Asm = System.Reflection.Assembly.GetExecutingAssembly()
            Return If(Asm?.GetName()?.Version?.ToString(), "")
        Catch
            Return ""
        End Try
    End Function
End Class
End Namespace
