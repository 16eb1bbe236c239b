Option Strict On
Option Explicit On
Option Infer On

Namespace oBIXDriver

#Region "Saved settings"

    ''' <summary>Saved lobby credentials: the active lobby URL and password,
    ''' and the failover lobby URL and password.</summary>
    Friend NotInheritable Class ObixSavedCredentials
        Public Property LobbyUrl As String = ""
        Public Property Password As String = ""
        Public Property FailoverLobbyUrl As String = ""
        Public Property FailoverPassword As String = ""
    End Class

#End Region

#Region "Connection test"

    ''' <summary>Input of the 'test oBIX connection' command: the candidate
    ''' lobby, its credentials and its connection options. The driver runs
    ''' the check on a transient session, so the live connection is left
    ''' untouched.</summary>
    Friend NotInheritable Class ObixConnectionTestInput
        Public Property InterfaceName As String = ""
        Public Property LobbyUrl As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property AllowInvalidCertificate As Boolean
        Public Property ServerCertificateFilePath As String = ""
        ''' <summary>Request timeout; values 0 or less keep the session
        ''' default.</summary>
        Public Property TimeoutMs As Integer
        ''' <summary>TCP connect timeout; 0 or less keeps the session
        ''' default.</summary>
        Public Property ConnectionTimeoutMs As Integer
    End Class

    ''' <summary>What the test learned about a candidate lobby. Ok is false
    ''' when a step failed; Step names the step reached, Failure is a
    ''' keyword for the kind of failure. Warnings collects the soft
    ''' findings of the check.</summary>
    Friend NotInheritable Class ObixConnectionTestResult
        Public Property Ok As Boolean
        ''' <summary>
        ''' Step is "settings", "lobby" or "about". Failure is one of the keywords from FailureOf,
        ''' or "settings".
        ''' </summary>
        Public Property [Step] As String = ""
        Public Property Failure As String = ""
        Public Property Message As String = ""
        Public Property Version As ZalreZo.oBIXCore.ObixVersion?
        Public Property LobbyUri As Uri
        Public Property ServerName As String
        Public Property VendorName As String
        Public Property ProductName As String
        Public Property ProductVersion As String
        Public Property Encodings As IReadOnlyList(Of String) = Array.Empty(Of String)
        Public Property Bindings As IReadOnlyList(Of String) = Array.Empty(Of String)
        Public Property WatchService As Boolean
        Public Property Batch As Boolean
        Public Property AlarmSubject As Boolean
        Public Property Warnings As IReadOnlyList(Of String) = Array.Empty(Of String)
    End Class

    ''' <summary>Test runner behind the 'test oBIX connection' command.
    ''' Does the discovery on a transient ObixHttpSession created through
    ''' the factory it is handed, so the tested path is the path a real
    ''' session uses. Holds no state of its own.</summary>
    Friend NotInheritable Class ObixConnectionTest

        ''' <summary>
        ''' Only shared members are used, so no instance is made.
        ''' </summary>
        Private Sub New()
        End Sub

        Private Shared Function FailureOf(discovery As ObixDiscovery) As String
            ' Any discovery error other than a failed request means the server answered but not as
            ' an oBIX lobby, so it is reported as "notALobby" whatever the transport said.
            If discovery.Error <> ObixConnectError.Request Then Return "notALobby"
            ' With no response to inspect, the failure is treated as a generic error.
            Dim failure As ObixFailure = If(discovery.Response Is Nothing,
                                             ObixFailure.Err, discovery.Response.Failure)
            ' Before the about step, a decode error or a generic error means the reply was not a
            ' lobby. On the about step these keep their own keywords, because the lobby was
            ' already found.
            If discovery.Step <> "about" AndAlso (
                failure = ObixFailure.Decode OrElse failure = ObixFailure.Err) Then
                Return "notALobby"
            End If
            Select Case failure
                Case ObixFailure.Connect : Return "connect"
                Case ObixFailure.Tls : Return "tls"
                Case ObixFailure.Timeout : Return "timeout"
                Case ObixFailure.Authentication : Return "authentication"
                Case ObixFailure.HttpStatus : Return "http"
                Case ObixFailure.Decode : Return "decode"
                Case ObixFailure.Refused : Return "refused"
                Case Else : Return "err"
            End Select
        End Function

        Private Shared Function AboutValue(info As ObixLobbyInfo, name As String) As String
            ' A missing about object, a missing child or an empty value all give Nothing, so the
            ' result holds Nothing rather than "".
            Dim value As String = info.About?.Child(name)?.Val
            Return If(String.IsNullOrEmpty(value), Nothing, value)
        End Function

        Private Shared Function Strip(text As String, prefix As String) As String
            ' Every occurrence of prefix is removed, not only a leading one. Null text gives "".
            Return If(text, "").Replace(prefix, "")
        End Function

        Private Shared Function Failed([step] As String, failure As String, message As String) As ObixConnectionTestResult
            Return New ObixConnectionTestResult With {.Step = [step], .Failure = failure, .Message = message}
        End Function

        ''' <summary>Runs the connection test.</summary>
        ''' <param name="input">The candidate lobby.</param>
        ''' <param name="factory">The driver's session factory.</param>
        ''' <param name="transactions">The driver's transaction log panel.
        ''' The test logs through it, and its collector lines are the
        ''' warnings of the check.</param>
        ''' <param name="ct">Cancellation token.</param>
        Friend Shared Async Function RunAsync(input As ObixConnectionTestInput,
                                              factory As Func(Of ObixSessionSettings, ObixSessionLog, ObixHttpSession),
                                              transactions As ObixSessionLog,
                                              ct As Threading.CancellationToken) As Task(Of ObixConnectionTestResult)
            ArgumentNullException.ThrowIfNull(input, NameOf(input))
            ArgumentNullException.ThrowIfNull(factory, NameOf(factory))
            ArgumentNullException.ThrowIfNull(transactions, NameOf(transactions))

            Dim raw = (If(input.LobbyUrl, "")).Trim
            Dim lobby As Uri = Nothing
            ' The URL must be absolute http or https. Anything else fails at the "settings" step
            ' before any session is created.
            If Not Uri.TryCreate(raw, UriKind.Absolute, lobby) OrElse
                    (lobby.Scheme <> Uri.UriSchemeHttp AndAlso lobby.Scheme <> Uri.UriSchemeHttps) Then
                Return Failed("settings", "settings", "the Lobby URL is not an http or https address")
            End If

            ' Null inputs become empty strings. The test session is built with no retries.
            Dim settings As New ObixSessionSettings() With {
                .InterfaceName = If(input.InterfaceName, ""),
                .LobbyUri = lobby,
                .UserName = If(input.UserName, ""),
                .Password = If(input.Password, ""),
                .NumberOfRetries = 0,
                .ServerCertificateFilePath = If(input.ServerCertificateFilePath, ""),
                .AllowInvalidCertificate = input.AllowInvalidCertificate}
            ' Only positive timeouts replace the session defaults.
            If input.TimeoutMs > 0 Then settings.TimeoutMs = input.TimeoutMs
            If input.ConnectionTimeoutMs > 0 Then settings.ConnectionTimeoutMs = input.ConnectionTimeoutMs
            ' This text is removed from collector lines and from the failure message, so they read
            ' without the interface label.
            Dim prefix As String = "oBIX driver interface " & settings.InterfaceName & ": "

            Dim warnings As New List(Of String)()
            ' Transaction logging follows the driver's panel. Collector lines are captured here
            ' instead, because they become the test's warnings.
            Dim log As New ObixSessionLog(
                Function() transactions.TransactionsOn,
                AddressOf transactions.Transaction,
                Sub(text)
                    SyncLock warnings
                        warnings.Add(text)
                    End SyncLock
                End Sub)

            Dim discovery As ObixDiscovery
            ' The session is disposed when discovery ends, including when it throws. Exceptions
            ' and cancellation from DiscoverAsync are not caught here and reach the caller.
            Using session As ObixHttpSession = factory(settings, log)
                ' Version and encoding are negotiated automatically. The binding is always REST.
                discovery = Await ObixLobbyInfo.DiscoverAsync(session, ClassOASProperties.oBIXVersions.Auto, ClassOASProperties.oBIXEncodings.Auto, ClassOASProperties.oBIXBindings.REST, ct).ConfigureAwait(False)
            End Using

            Dim collector As New List(Of String)()
            ' Reads under the same lock the log callback takes, so collector lines added from
            ' another thread are not missed or torn.
            SyncLock warnings
                For Each text As String In warnings
                    Dim line = Strip(text, prefix)
                    ' "connected to " lines are success notes, not warnings, and are left out. The
                    ' "warning, " lead-in is trimmed so each entry is the finding alone.
                    If line.StartsWith("connected to ", StringComparison.Ordinal) Then Continue For
                    If line.StartsWith("warning, ", StringComparison.Ordinal) Then line = line.Substring("warning, ".Length)
                    collector.Add(line)
                Next
            End SyncLock

            If Not discovery.Succeeded Then
                ' Any failing discovery step other than "about" is reported as "lobby". Collector
                ' lines are returned with the failure too.
                Dim failure = Failed(If(discovery.Step = "about", "about", "lobby"), FailureOf(discovery), Strip(discovery.Message, prefix))
                failure.Warnings = collector
                Return failure
            End If

            Dim info As ObixLobbyInfo = discovery.Lobby
            Dim result As New ObixConnectionTestResult() With {
                .Ok = True,
                .Step = "about",
                .Version = info.Version,
                .LobbyUri = info.LobbyUri,
                .ServerName = AboutValue(info, "serverName"),
                .VendorName = AboutValue(info, "vendorName"),
                .ProductName = AboutValue(info, "productName"),
                .ProductVersion = AboutValue(info, "productVersion"),
                .Encodings = info.Encodings,
                .Bindings = info.Bindings,
                .WatchService = Not (info.WatchServiceUri Is Nothing),
                .Batch = Not (info.BatchUri Is Nothing),
                .AlarmSubject = If(info.LobbyObject Is Nothing, False, info.LobbyObject.Children.Any(Function(c) ZalreZo.oBIXCore.ObixContracts.Implements(c, "obix:AlarmSubject")))}
            result.Warnings = collector
            ' Success without an about URI only reached the lobby, so Step says so.
            If info.AboutUri Is Nothing Then result.Step = "lobby"
            ' Only non-empty parts are joined. With product name and version present the message
            ' ends in ", <name> <version>.", and with neither it ends right after the version.
            Dim identity As String = String.Join(" ",
                {result.ProductName, result.ProductVersion}.Where(Function(s) Not String.IsNullOrEmpty(s)))
            result.Message = "connected to " & info.LobbyUri.AbsoluteUri & ", oBIX " &
                ZalreZo.oBIXCore.ObixVersions.ToText(info.Version) &
                If(identity.Length = 0, "", ", " & identity) & "."
            Return result
        End Function

    End Class

#End Region

#Region "Performance counters"

    ''' <summary>The driver's named counters. Each event the driver counts,
    ''' such as a poll, a value, a write, an alarm record, rides in one of
    ''' these. AddTo sums them into a dictionary under keys prefixed with
    ''' "obixDriver_". A retired instance keeps its counts and is summed by
    ''' AddRetired.</summary>
    Friend NotInheritable Class ObixDriverCounters

#Region "Counters"

        ''' <summary>
        ''' All fields are read and written only through Interlocked, so 64-bit values never tear on
        ''' 32-bit platforms and concurrent callers never lose an increment.
        ''' </summary>
        Private m_ValuesReceived As Long
        Private m_ValuesWritten As Long
        Private m_ValuesDiscarded As Long
        Private m_UpdatesReceived As Long
        Private m_Polls As Long
        Private m_BytesIn As Long
        Private m_Reconnects As Long
        Private m_Errors As Long
        Private m_WritesAccepted As Long
        Private m_WritesSucceeded As Long
        Private m_WritesFailed As Long
        Private m_WritesSkipped As Long
        Private m_ReadbacksDiffering As Long
        Private m_AlarmRecordsReceived As Long
        Private m_AlarmRecordsTaken As Long
        Private m_AlarmRecordsDiscarded As Long
        Private m_AlarmsPosted As Long
        Private m_AcksQueued As Long
        Private m_AcksSent As Long
        Private m_AcksRefused As Long
        Private m_AcksDropped As Long
        Private m_HistoryRecordsRead As Long

#End Region

#Region "Recording"

        Friend ReadOnly Property ValuesDiscarded As Long
            Get
                Return Threading.Interlocked.Read(m_ValuesDiscarded)
            End Get
        End Property

        ''' <summary>A value got in.</summary>
        Friend Sub ValueReceived()
            Threading.Interlocked.Increment(m_ValuesReceived)
        End Sub

        ''' <summary>A value went out.</summary>
        Friend Sub ValueWritten()
            Threading.Interlocked.Increment(m_ValuesWritten)
        End Sub

        ''' <summary>A value was discarded.</summary>
        Friend Sub ValueDiscarded()
            Threading.Interlocked.Increment(m_ValuesDiscarded)
        End Sub

        ''' <summary>A value arrived with no tag to match it to.
        ''' Both counters at once.</summary>
        Friend Sub ValueWithNoTag()
            ' A value with no tag still counts as received, so valuesReceived includes the
            ' discarded ones.
            ValueReceived()
            ValueDiscarded()
        End Sub

        ''' <summary>An update element was received, value or alarm.</summary>
        Friend Sub UpdateReceived()
            Threading.Interlocked.Increment(m_UpdatesReceived)
        End Sub

        ''' <summary>A poll was fired.</summary>
        Friend Sub Poll()
            Threading.Interlocked.Increment(m_Polls)
        End Sub

        ''' <summary>Raw bytes came off the wire.</summary>
        Friend Sub AddBytes(count As Long)
            Threading.Interlocked.Add(m_BytesIn, count)
        End Sub

        ''' <summary>The session re-established under this instance.</summary>
        Friend Sub Reconnect()
            Threading.Interlocked.Increment(m_Reconnects)
        End Sub

        ''' <summary>A call or a message handler failed.</summary>
        Friend Sub [Error]()
            Threading.Interlocked.Increment(m_Errors)
        End Sub

        Friend ReadOnly Property WritesAccepted As Long
            Get
                Return Threading.Interlocked.Read(m_WritesAccepted)
            End Get
        End Property

        ''' <summary>A write or a batch was taken in and sent.</summary>
        Friend Sub WriteAccepted()
            Threading.Interlocked.Increment(m_WritesAccepted)
        End Sub

        ''' <summary>A write or a batch was done.</summary>
        Friend Sub WriteEnded(result As Integer)
            ' 0 counts as succeeded and 14 as skipped. Every other value counts as failed.
            Select Case result
                Case 0
                    Threading.Interlocked.Increment(m_WritesSucceeded)
                Case 14
                    Threading.Interlocked.Increment(m_WritesSkipped)
                Case Else
                    Threading.Interlocked.Increment(m_WritesFailed)
            End Select
        End Sub

        ''' <summary>A readback after a write differed from the value written.</summary>
        Friend Sub ReadbackDiffering()
            Threading.Interlocked.Increment(m_ReadbacksDiffering)
        End Sub

        ''' <summary>An alarm record arrived.</summary>
        Friend Sub AlarmRecordReceived()
            Threading.Interlocked.Increment(m_AlarmRecordsReceived)
        End Sub

        ''' <summary>An alarm record was taken in and posted on.</summary>
        Friend Sub AlarmRecordTaken()
            Threading.Interlocked.Increment(m_AlarmRecordsTaken)
        End Sub

        ''' <summary>An alarm record was discarded.</summary>
        Friend Sub AlarmRecordDiscarded()
            Threading.Interlocked.Increment(m_AlarmRecordsDiscarded)
        End Sub

        ''' <summary>An alarm was posted.</summary>
        Friend Sub AlarmPosted()
            Threading.Interlocked.Increment(m_AlarmsPosted)
        End Sub

        ''' <summary>An acknowledgement was queued to go to the peer.</summary>
        Friend Sub AckQueued()
            Threading.Interlocked.Increment(m_AcksQueued)
        End Sub

        ''' <summary>An acknowledgement was posted to the peer.</summary>
        Friend Sub AckSent()
            Threading.Interlocked.Increment(m_AcksSent)
        End Sub

        ''' <summary>The peer refused an acknowledgement.</summary>
        Friend Sub AckRefused()
            Threading.Interlocked.Increment(m_AcksRefused)
        End Sub

        ''' <summary>An acknowledgement found no alarm to belong to.</summary>
        Friend Sub AckDropped()
            Threading.Interlocked.Increment(m_AcksDropped)
        End Sub

        ''' <summary>History records were read.</summary>
        Friend Sub HistoryRecordsRead(count As Long)
            Threading.Interlocked.Add(m_HistoryRecordsRead, count)
        End Sub

#End Region

#Region "Reporting"

        ''' <summary>Reads the counters, plus the instantaneous gauges the
        ''' caller passes in: the watches the session is subscribed to, the
        ''' count of alarms held right now, and the count of alarm sources.</summary>
        Friend Sub AddTo(d As Dictionary(Of String, Long), watches As Long, Optional acksHeld As Long = 0, Optional alarmSources As Long = 0)
            ' Each counter is read on its own, so the set is not one atomic snapshot. A write may
            ' count as accepted before its end is counted.
            Add(d, "valuesReceived", Threading.Interlocked.Read(m_ValuesReceived))
            Add(d, "valuesWritten", Threading.Interlocked.Read(m_ValuesWritten))
            Add(d, "valuesDiscarded", Threading.Interlocked.Read(m_ValuesDiscarded))
            Add(d, "updatesReceived", Threading.Interlocked.Read(m_UpdatesReceived))
            Add(d, "polls", Threading.Interlocked.Read(m_Polls))
            Add(d, "bytesIn", Threading.Interlocked.Read(m_BytesIn))
            Add(d, "reconnects", Threading.Interlocked.Read(m_Reconnects))
            Add(d, "errors", Threading.Interlocked.Read(m_Errors))
            ' Gauges passed in are summed like counters, so summing several instances gives the
            ' total across them.
            Add(d, "watches", watches)
            Add(d, "writesAccepted", Threading.Interlocked.Read(m_WritesAccepted))
            Add(d, "writesSucceeded", Threading.Interlocked.Read(m_WritesSucceeded))
            Add(d, "writesFailed", Threading.Interlocked.Read(m_WritesFailed))
            Add(d, "writesSkipped", Threading.Interlocked.Read(m_WritesSkipped))
            Add(d, "readbacksDiffering", Threading.Interlocked.Read(m_ReadbacksDiffering))
            Add(d, "alarmRecordsReceived", Threading.Interlocked.Read(m_AlarmRecordsReceived))
            Add(d, "alarmRecordsTaken", Threading.Interlocked.Read(m_AlarmRecordsTaken))
            Add(d, "alarmRecordsDiscarded", Threading.Interlocked.Read(m_AlarmRecordsDiscarded))
            Add(d, "alarmsPosted", Threading.Interlocked.Read(m_AlarmsPosted))
            Add(d, "acksQueued", Threading.Interlocked.Read(m_AcksQueued))
            Add(d, "acksSent", Threading.Interlocked.Read(m_AcksSent))
            Add(d, "acksRefused", Threading.Interlocked.Read(m_AcksRefused))
            Add(d, "acksDropped", Threading.Interlocked.Read(m_AcksDropped))
            Add(d, "acksHeld", acksHeld)
            Add(d, "alarmSources", alarmSources)
            Add(d, "historyRecordsRead", Threading.Interlocked.Read(m_HistoryRecordsRead))
        End Sub

        Private Shared Sub Add(d As Dictionary(Of String, Long), name As String, count As Long)
            ' A missing key starts from 0. The count is added to whatever the key holds, so
            ' several instances can be summed into one dictionary. Calling AddTo twice on the same
            ' dictionary counts an instance twice.
            Dim have As Long = 0 : d.TryGetValue("obixDriver_" & name, have) : d("obixDriver_" & name) = have + count
        End Sub

#End Region

#Region "Retired instances"

        ''' <summary>
        ''' The shared list only grows here. Retiring the same instance twice makes AddRetired count
        ''' it twice.
        ''' </summary>
        Friend Shared Sub Retire(counters As ObixDriverCounters)
            SyncLock s_retired : s_retired.Add(counters) : End SyncLock
        End Sub

        Friend Shared Sub AddRetired(d As Dictionary(Of String, Long))
            ' A fresh all-zero instance is summed first so that every key exists in the dictionary
            ' at zero, even when nothing has been retired.
            Call New ObixDriverCounters().AddTo(d, 0, 0, 0)
            SyncLock s_retired
                ' Retired instances add their counters only. Their gauges are passed as 0 because
                ' they no longer hold watches or alarms.
                For Each counters In s_retired : counters.AddTo(d, 0, 0, 0) : Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Shared by every driver instance in the process and guarded by locking on itself.
        ''' </summary>
        Private Shared ReadOnly s_retired As New List(Of ObixDriverCounters)

#End Region

    End Class

#End Region

End Namespace
