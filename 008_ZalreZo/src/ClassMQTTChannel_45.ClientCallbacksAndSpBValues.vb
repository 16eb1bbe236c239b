' Handles the MQTTnet client callbacks for one MQTT channel and the helpers that feed them.
' certValidate decides whether to accept the broker's TLS certificate: a clean inspection or a
' pinned-certificate match accepts it, and the 'Accept Invalid Certificate' setting can override a
' failed check; a log entry is written only when the decision changes. The disconnect,
' connect-failure and buffer-timeout paths each mark the channel as needing a restart, clear the
' received Sparkplug topics and set every tag to bad quality; the first two also switch between
' the primary and failover broker. m_UseFailoverSettings selects the broker address and the key
' and certificate files, so loads made after a switch read the failover paths. LoadCertificate
' fills m_ServerCertString, and PresentedMatchesPinnedBroker reads it as the pinned PEM.
#Region "Imports"

Imports System.Text
Imports System.Net.Mail
Imports System.IO
Imports System.Timers
Imports System.Threading
Imports System.Collections.Concurrent
Imports MQTTnet
Imports MQTTnet.Client
Imports MQTTnet.Extensions.ManagedClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading.Tasks

#End Region 'Imports

Partial Public Class ClassMQTTChannel_45
    Implements IDriverChannel

#Region "Declares"

    ' Pre-pinned broker authority certificate (PEM). When present, the
    ' OnCertificateValidation callback accepts the connection if the
    ' server's presented certificate thumbprint equals the pinned
    ' cert's thumbprint, or if the pinned cert is in a chain that names
    ' the broker and fails only for want of a trusted root. Cached and
    ' parsed lazily on first connect.

#End Region 'Declares

#Region "MQTTClient_CallBacks"

    ''' <summary>
    ''' MQTTnet calls the assigned event OnCertificateValidation right before establishing the connection.
    ''' </summary>
    Private Function certValidate(ByVal args As MqttClientCertificateValidationEventArgs) As Boolean
        ' An empty observation is taken below as a valid certificate. Any other text is treated as
        ' the reason the certificate failed and is copied into the log message.
        Dim rawObservation As String = ""

        ' If inspection throws, its message becomes the observation. The certificate is then not
        ' treated as valid by default and still goes through the pin, override and reject checks.
        Try
            ' Use the currently-effective broker address so any per-broker
            ' peer allow-list (populated via the "Trust this broker" flow
            ' from DriverIPAddresses on the MQTT driver form) can
            ' recognise this specific broker and accept its certificate.
            Dim brokerAddress As String = If(m_UseFailoverSettings, m_Failover_IPAddress, m_IPAddress)
            rawObservation = CertInspector.ObservePeerVerdict(args.Certificate, args.Chain, args.SslPolicyErrors, brokerAddress)
        Catch ex As Exception
            rawObservation = "the certificate could not be inspected: " & ex.Message
        End Try

        ' Decision codes: 1 means accepted as valid, 2 means rejected, and 3 means accepted only
        ' because invalid certificates are allowed. The return at the end of the function rejects
        ' only code 2.
        Dim category As Integer

        ' The checks run in order of precedence: a clean inspection, then a pinned match, then the
        ' override. For example, a certificate with an untrusted root that matches the pinned PEM
        ' gets 1 even when the override is on, so it is logged as valid rather than as overridden.
        If rawObservation = "" Then
            category = 1
        ElseIf PresentedMatchesPinnedBroker(args) Then
            category = 1
        ElseIf m_AllowInvalidCertificate Then
            category = 3
        Else
            category = 2
        End If

        ' Logging happens only when the decision differs from the last one, so repeated reconnects
        ' against the same certificate write one entry. For example, the decisions 2, 2, 3, 1 log
        ' one rejection, one override and one 'now valid'.
        If category <> m_LastCertDecision Then
            Dim prev As Integer = m_LastCertDecision
            m_LastCertDecision = category
            ' Any failure while logging is swallowed, so the verdict returned to MQTTnet does not
            ' depend on the log.
            Try
                Select Case category
                    Case 1
                        ' 'Now valid' is logged only after an earlier invalid decision (2 or 3),
                        ' so the first good connection writes nothing.
                        If prev = 2 OrElse prev = 3 Then
                            Call FENREVELLogs.LogSystemError(0, False, _
                                "DriverInterface", _
                                m_Name, _
                                "Certificate - 001", _
                                30, _
                                "MQTT/TLS: the broker certificate is now valid.", _
                                False, False, "")
                        End If
                    Case 3
                        Call FENREVELLogs.LogSystemError(0, True, _
                            "DriverInterface", _
                            m_Name, _
                            "Certificate - 001", _
                            30, _
                            "MQTT/TLS: the broker certificate is INVALID — " & rawObservation & ". " & _
                            "Accepted because 'Accept Invalid Certificate' is enabled " & _
                            "for this driver.", _
                            False, False, "")
                    Case 2
                        Call FENREVELLogs.LogSystemError(0, True, _
                            "DriverInterface", _
                            m_Name, _
                            "Certificate - 001", _
                            30, _
                            "MQTT/TLS: the broker certificate is INVALID — " & rawObservation & ". " & _
                            "Connection REJECTED. Install/trust the broker's certificate, " & _
                            "or enable 'Accept Invalid Certificate' on this driver to override.", _
                            False, False, "")
                End Select
            Catch
            End Try
        End If

        ' Codes 1 and 3 allow the TLS handshake to continue. Only 2 makes MQTTnet abort the
        ' connection.
        Return category <> 2
    End Function

    ''' <summary>
    ''' Returns True when the presented certificate or any chain element's
    ''' SHA-1 thumbprint equals the pinned broker authority certificate's
    ''' thumbprint. The pinned PEM is parsed once and cached; when the PEM
    ''' changes it is parsed again. Outer fail-safe returns False on any
    ''' internal error. A chain element counts only when the certificate
    ''' names the broker and the chain's statuses are at most an untrusted
    ''' or incomplete root (and the revocation statuses, not enforced).
    ''' </summary>
    Private Function PresentedMatchesPinnedBroker(ByVal args As MqttClientCertificateValidationEventArgs) As Boolean
        Try
            ' The field is read once, so the cache check and the cached key below use the same
            ' text.
            Dim pem As String = m_ServerCertString
            ' When no server certificate file is loaded, nothing is pinned and this check never
            ' accepts.
            If String.IsNullOrWhiteSpace(pem) Then
                Return False
            End If

            ' The PEM is parsed again only when nothing is cached or the PEM text differs by
            ' ordinal comparison from the text that produced the cache.
            If m_pinnedBrokerCert Is Nothing OrElse _
               Not String.Equals(m_pinnedBrokerPemCached, pem, StringComparison.Ordinal) Then
                Try
                    ' A PEM that cannot be parsed leaves the pin empty, and the check then returns
                    ' False instead of throwing.
                    m_pinnedBrokerCert = X509Certificate2.CreateFromPem(pem)
                Catch
                    m_pinnedBrokerCert = Nothing
                End Try
                m_pinnedBrokerPemCached = pem
            End If

            If m_pinnedBrokerCert Is Nothing Then
                Return False
            End If

            ' Thumbprint is the certificate's SHA-1 hash as a hex string. Both comparisons below
            ' ignore case.
            Dim pinnedThumb As String = m_pinnedBrokerCert.Thumbprint
            If String.IsNullOrEmpty(pinnedThumb) Then
                Return False
            End If

            If args.Certificate IsNot Nothing Then
                ' The presented certificate is wrapped to read its Thumbprint. Using disposes the
                ' wrapper only, not args.Certificate.
                Using presentedLeaf As New X509Certificate2(args.Certificate)
                    ' A leaf that matches the pin is accepted outright, whatever the chain or name
                    ' errors are.
                    If String.Equals(presentedLeaf.Thumbprint, pinnedThumb, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                End Using
            End If

            ' Checking against the chain is allowed only when chain errors are the sole policy
            ' error. For example, RemoteCertificateNameMismatch combined with
            ' RemoteCertificateChainErrors is not equal to the single flag, so a certificate that
            ' does not name the broker returns False here.
            If args.Chain Is Nothing OrElse args.SslPolicyErrors <> System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors Then
                Return False
            End If
            For Each st As X509ChainStatus In args.Chain.ChainStatus
                ' The four tolerated flags are masked out, and any remaining bit rejects. For
                ' example, UntrustedRoot or NotTimeValid leaves NotTimeValid, so the result is
                ' False; UntrustedRoot or PartialChain leaves NoError, so the loop continues.
                If (st.Status And Not (X509ChainStatusFlags.UntrustedRoot Or X509ChainStatusFlags.PartialChain Or X509ChainStatusFlags.RevocationStatusUnknown Or X509ChainStatusFlags.OfflineRevocation)) <> X509ChainStatusFlags.NoError Then
                    Return False
                End If
            Next

            ' A match on any chain element counts, whether it is the leaf, an intermediate or the
            ' root.
            If args.Chain.ChainElements IsNot Nothing Then
                For Each element As X509ChainElement In args.Chain.ChainElements
                    If element.Certificate IsNot Nothing Then
                        If String.Equals(element.Certificate.Thumbprint, pinnedThumb, StringComparison.OrdinalIgnoreCase) Then
                            Return True
                        End If
                    End If
                Next
            End If
        Catch
        End Try
        ' This point is reached on no match and on any exception swallowed above, so every failure
        ' means 'not pinned'.
        Return False
    End Function

    ''' <summary>
    ''' Runs synchronously and returns a completed task. It moves the channel to disconnected,
    ''' schedules a restart and resets the per-session state that the next connection rebuilds.
    ''' </summary>
    Private Function mqttClient_DisconnectedAsync(ByVal args As MqttClientDisconnectedEventArgs) As Task

        ' The channel is marked down locally and in the parent runtime before any cleanup, so
        ' readers stop treating it as connected.
        m_ClientConnected = False
        UpdateCommState(False)
        m_ParentDriverInterfaceRuntime.ConnectionLost()

        If m_Driver = DriverTypes.SparkplugB AndAlso m_client IsNot Nothing Then
            ' This must be included when using the NormeTra Library
            ' If not a memory leak occurs because MQTTNET is not able to Dispose of the client properly, at least on Linux
            m_client.StopAsync(False)
        End If
        ' Toggle to the other broker if failover is enabled (or forced).
        If Not m_NeedsRestart Then
            ' The broker is switched only on the first failure after a working connection.
            ' m_NeedsRestart is set to True just below and stays True until something clears it,
            ' so later failures do not flip back and forth. Forced failover always selects the
            ' failover broker. Otherwise, when FailoverAllowed is true, each first failure swaps
            ' primary and failover.
            If m_ForceFailover AndAlso m_EnableFailover Then
                m_UseFailoverSettings = True
            ElseIf FailoverAllowed Then
                m_UseFailoverSettings = Not m_UseFailoverSettings
            End If
        End If
        m_NeedsRestart = True

        ' Cleared under its lock so that no topic received in the old session counts as received
        ' after a reconnect.
        SyncLock m_SpBNTopicsRecieved
            m_SpBNTopicsRecieved.Clear()
        End SyncLock

        ' Tag values from the lost session stay flagged as bad until fresh data arrives.
        SetAllAsBadQuality()

        ' Only this handler clears m_TagsPrevAdded. The connect-failure and buffer-timeout paths
        ' leave it as it is.
        SyncLock m_TagsPrevAdded
            m_TagsPrevAdded.Clear()
        End SyncLock

        'Connected or the channel is not being shutdown due to a server reload
        If Not m_HasBeenShutdown Then

            ' m_SystemErrorMQTTComm03 latches after the first report, so a run of disconnects logs
            ' once until the flag is cleared.
            If m_SystemErrorMQTTComm03 = False Then
                Dim ErrorDescription As String = "MQTT Client Disconnected"
                ' The description gathers the broker's reason string, the exception message and
                ' one level of inner exception, each only when present.
                If args IsNot Nothing Then
                    If args.ReasonString <> "" Then
                        ErrorDescription &= ": Reason: " & args.ReasonString
                    End If
                    If args.Exception IsNot Nothing Then
                        If args.Exception.Message <> "" Then
                            ErrorDescription &= ": Exception: " & args.Exception.Message
                        End If
                        If args.Exception.InnerException IsNot Nothing Then
                            ErrorDescription &= ": Inner Exception: " & args.Exception.InnerException.Message
                        End If
                    End If
                End If

                m_SystemErrorMQTTComm03 = True

                Call FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Communications - 003", 3, ErrorDescription, _
                                                     False, False, "", New StackFrame(0, True))
                ' The transaction log gets the same description when MQTT transaction logging is
                ' on.
                If FENREVELLogs.m_LogTransactionsMQTT Then
                    Call FENREVELLogs.LogCustomString("Driver-" & m_Name, ErrorDescription)
                End If
            End If
        End If

        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Applies the same failover switch, restart flag, topic clearing and bad quality as the
    ''' disconnect handler. It does not call ConnectionLost or clear m_TagsPrevAdded.
    ''' </summary>
    Private Function mqttClient_ConnectingFailed(ByVal e As ConnectingFailedEventArgs) As Task

        If Not m_NeedsRestart Then
            If m_ForceFailover AndAlso m_EnableFailover Then
                m_UseFailoverSettings = True
            ElseIf FailoverAllowed Then
                m_UseFailoverSettings = Not m_UseFailoverSettings
            End If
        End If
        m_NeedsRestart = True

        SyncLock m_SpBNTopicsRecieved
            m_SpBNTopicsRecieved.Clear()
        End SyncLock

        SetAllAsBadQuality()

        ' m_SystemErrorMQTTComm05 latches this report, so repeated failed attempts log once until
        ' the flag is cleared.
        If m_SystemErrorMQTTComm05 = False Then

            m_SystemErrorMQTTComm05 = True
            Dim ErrorDescription As String = "MQTT Client Connecting Failed"
            If e IsNot Nothing Then
                If e.ConnectResult IsNot Nothing Then
                    ' The description includes the connect result code and reason string. User
                    ' properties are reported only as a count.
                    ErrorDescription &= ": Result Code: " & e.ConnectResult.ResultCode.ToString
                    If e.ConnectResult.ReasonString <> "" Then
                        ErrorDescription &= ", Reason: " & e.ConnectResult.ReasonString
                    End If
                    If e.ConnectResult.UserProperties IsNot Nothing Then
                        If e.ConnectResult.UserProperties.Count > 0 Then
                            ErrorDescription &= ", User Properties: " & e.ConnectResult.UserProperties.Count.ToString
                        End If
                    End If
                End If
                If e.Exception IsNot Nothing Then
                    If e.Exception.Message <> "" Then
                        ErrorDescription &= ", Exception: " & e.Exception.Message
                    End If
                    If e.Exception.InnerException IsNot Nothing Then
                        ErrorDescription &= ", Inner Exception: " & e.Exception.InnerException.Message
                    End If
                End If
            End If

            ' If this is a TLS driver and the underlying failure looks like
            ' an SSL/TLS handshake rejection (which .NET's SslStream reports
            ' as an AuthenticationException whose messages are often opaque,
            ' e.g. "Authentication failed because the remote party sent a
            ' TLS alert"), add a helpful breadcrumb so operators don't waste
            ' time chasing a phantom username/password problem.
            Try
                ' Only on TLS channels, the exception chain is flattened into lowercase type names
                ' and messages, up to 8 levels deep. For example, an AuthenticationException whose
                ' message mentions a TLS alert contains 'authentication', so the hint is appended.
                ' Keywords are matched in type names as well as in messages.
                If m_SSL AndAlso e IsNot Nothing AndAlso e.Exception IsNot Nothing Then
                    Dim sb As New System.Text.StringBuilder()
                    Dim walk As Exception = e.Exception
                    Dim depth As Integer = 0
                    Do While walk IsNot Nothing AndAlso depth < 8
                        sb.Append(" "c).Append(walk.GetType().Name).Append(" "c).Append(If(walk.Message, ""))
                        walk = walk.InnerException
                        depth += 1
                    Loop
                    Dim flat As String = sb.ToString().ToLowerInvariant()
                    If flat.Contains("authentication") OrElse _
                       flat.Contains("ssl") OrElse _
                       flat.Contains("tls") OrElse _
                       flat.Contains("handshake") OrElse _
                       flat.Contains("certificate") Then
                        ' Every setting other than TLS13 is shown as TLS 1.2 in the hint.
                        Dim versionText As String = If(m_TLSVersion = ClassFENREVELProperties.TLSVersions.TLS13, "TLS 1.3", "TLS 1.2")
                        ErrorDescription &= " — This is a TLS handshake failure, not a " & _
                            "username/password problem. Check: (1) the broker supports " & _
                            "this driver's TLS Version (" & versionText & "); (2) the " & _
                            "broker's certificate is trusted — use ""Test TLS connection"" " & _
                            "and ""Trust this broker"" on this driver's form; (3) whether " & _
                            "the broker requires a client certificate (mutual TLS)."
                    End If
                End If
            Catch
                ' Best-effort enhancement only; never fail the error path.
            End Try

            Call FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, "Communications - 003", 3, ErrorDescription, _
                                                 False, False, "", New StackFrame(0, True))
            ' The transaction log gets only a fixed text here, not the full description.
            If FENREVELLogs.m_LogTransactionsMQTT Then
                Call FENREVELLogs.LogCustomString("Driver-" & m_Name, "Connection Failed")
            End If
        End If
        Return Task.CompletedTask

    End Function

    ''' <summary>
    ''' Called after the managed client processes each queued message. Once the queue is empty, the
    ''' buffer stopwatch is stopped and reset, and BufferTimer is also stopped when
    ''' m_MQTTBufferTimeout is positive.
    ''' </summary>
    Private Function mqttClient_ApplicationMessageProcessed(ByVal e As ApplicationMessageProcessedEventArgs) As Task
        Dim PendingCnt As Integer
        PendingCnt = m_client.PendingApplicationMessagesCount
        If PendingCnt = 0 Then
            m_SWBufferTime.Stop()
            If m_MQTTBufferTimeout > 0 Then
                BufferTimer.Stop()
            End If
            m_SWBufferTime.Reset()
        End If
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Forces the channel into the disconnected, restart-needed state when the outgoing buffer
    ''' times out. BufferTimer is stopped first so it cannot fire again meanwhile. Unlike the
    ''' disconnect handler, this routine has no error latch and does not switch brokers or clear
    ''' m_TagsPrevAdded.
    ''' </summary>
    Private Sub BufferReconnectRoutine()

        BufferTimer.Stop()

        Call FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, "Client Reconnect - 001", 1, "Buffer Timeout MQTT Client", _
                                    False, False, "")

        If FENREVELLogs.m_LogTransactionsMQTT = True Then
            Call FENREVELLogs.LogCustomString("Driver-" & m_Name, "Buffer Overflow")
        End If

        m_ClientConnected = False
        UpdateCommState(False)
        m_ParentDriverInterfaceRuntime.ConnectionLost()

        If m_Driver = DriverTypes.SparkplugB AndAlso m_client IsNot Nothing Then
            ' This must be included when using the NormeTra Library
            ' If not a memory leak occurs because MQTTNET is not able to Dispose of the client properly, at least on Linux
            m_client.StopAsync(False)
        End If
        ' Only the restart flag is set. The broker choice stays as it is, so the restart uses the
        ' same broker.
        m_NeedsRestart = True

        SyncLock m_SpBNTopicsRecieved
            m_SpBNTopicsRecieved.Clear()
        End SyncLock

        SetAllAsBadQuality()

    End Sub

#End Region 'MQTTClient_CallBacks

#Region "Subs/Functions"

    ''' <summary>
    ''' Looks up a Sparkplug metric alias in two levels: the combined group, edge node and device ID
    ''' string selects a dictionary of metric names to alias values. A miss returns 0 with
    ''' aliasExists False. Callers must check aliasExists, because 0 can also be a stored alias.
    ''' </summary>
    Friend Function GetSpBAlias(ByVal clientGroup_EdgeNode_DeviceID As String, ByVal metricName As String, ByRef aliasExists As Boolean) As ULong
        Try
            ' Returns early without taking the lock when no aliases are stored.
            If m_spBNamesWithAlias.Count < 1 Then
                aliasExists = False
                Return 0
            End If
            SyncLock m_spBNamesWithAlias
                If m_spBNamesWithAlias.ContainsKey(clientGroup_EdgeNode_DeviceID) Then
                    ' If the entry is not a dictionary of the expected type, CType throws, and the
                    ' catch reports it as a miss.
                    Dim metricAliases As Dictionary(Of String, Object) = CType(m_spBNamesWithAlias(clientGroup_EdgeNode_DeviceID), Dictionary(Of String, Object))
                    If metricAliases.ContainsKey(metricName) Then
                        ' CULng throws on a negative or non-numeric stored value. That case also
                        ' ends as a miss with aliasExists False.
                        Dim aliasValue As ULong = CULng(metricAliases(metricName))
                        aliasExists = True
                        Return aliasValue
                    End If
                End If
            End SyncLock
        Catch ex As Exception
        End Try
        aliasExists = False
        Return 0
    End Function

    Private Function getSparkplugValue(ByVal plMetric As Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric, ByRef valSet As Boolean, ByRef BadQuality As Boolean, ByRef DataType As String) As Object
        Dim metricValue As Object = Nothing
        Try
            ' Historical and transient metrics return Nothing without marking bad quality, so they
            ' are ignored rather than shown as faulty.
            If plMetric.IsHistorical Or plMetric.IsTransient Then
                Return Nothing
            End If
            ' An explicit null flag marks the tag as bad quality. IsNull is checked only when the
            ' metric carries the flag.
            If plMetric.HasIsNull AndAlso plMetric.IsNull Then
                BadQuality = True
                Return Nothing
            End If
            If plMetric.Properties IsNot Nothing Then
                Dim propSet As Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertySet = plMetric.Properties
                ' Keys and Values are parallel lists, and Math.Min keeps a length mismatch from
                ' reading past the shorter list.
                For propIndex As Integer = 0 To Math.Min(propSet.Keys.Count, propSet.Values.Count) - 1
                    If String.Equals(propSet.Keys(propIndex), "Quality", StringComparison.OrdinalIgnoreCase) Then
                        Dim propValue As Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertyValue = propSet.Values(propIndex)
                        ' IntValue is unsigned, so its bytes are reinterpreted as a signed Int32
                        ' before the comparison. A 'Quality' property, matched without regard to
                        ' case, with any value other than 192 marks bad quality. For example, 192
                        ' passes and 0 does not.
                        If Not propValue.IsNull AndAlso BitConverter.ToInt32(BitConverter.GetBytes(propValue.IntValue), 0) <> 192 Then
                            BadQuality = True
                            Return Nothing
                        End If
                    End If
                Next
            End If
            ' Datatypes 1 to 7 prefer IntValue and fall back to LongValue. 8 reads only LongValue,
            ' 9 to 11 read their own fields, 12 to 14 read strings, and 17 reads bytes. Any other
            ' Datatype falls through to the value-field fallback below.
            If plMetric.HasDatatype Then
                Select Case plMetric.Datatype
                    Case 1
                        DataType = "SByte"
                        If plMetric.HasIntValue Then
                            ' The signed types go through the spBConvert helpers. The unsigned
                            ' types from case 5 onward use Convert.
                            metricValue = spBConvert.uint32_to_sbyte(plMetric.IntValue)
                            valSet = True
                        End If
                        If Not valSet AndAlso plMetric.HasLongValue Then
                            metricValue = spBConvert.uint64_to_sbyte(plMetric.LongValue)
                            valSet = True
                        End If
                    Case 2
                        DataType = "Short"
                        If plMetric.HasIntValue Then
                            metricValue = spBConvert.uint32_to_int16(plMetric.IntValue)
                            valSet = True
                        End If
                        If Not valSet AndAlso plMetric.HasLongValue Then
                            metricValue = spBConvert.uint64_to_int16(plMetric.LongValue)
                            valSet = True
                        End If
                    Case 3
                        DataType = "Integer"
                        If plMetric.HasIntValue Then
                            metricValue = spBConvert.uint32_to_int32(plMetric.IntValue)
                            valSet = True
                        End If
                        If Not valSet AndAlso plMetric.HasLongValue Then
                            metricValue = spBConvert.uint64_to_int32(plMetric.LongValue)
                            valSet = True
                        End If
                    Case 4
                        DataType = "Long"
                        If plMetric.HasIntValue Then
                            metricValue = spBConvert.uint32_to_int64(plMetric.IntValue)
                            valSet = True
                        End If
                        If Not valSet AndAlso plMetric.HasLongValue Then
                            metricValue = spBConvert.uint64_to_int64(plMetric.LongValue)
                            valSet = True
                        End If
                    Case 5
                        DataType = "Byte"
                        If plMetric.HasIntValue Then
                            ' Convert.ToByte throws OverflowException for values above 255. For
                            ' example, Datatype 5 with IntValue 300 ends in the catch: bad quality
                            ' and Nothing.
                            metricValue = Convert.ToByte(plMetric.IntValue)
                            valSet = True
                        End If
                        If Not valSet AndAlso plMetric.HasLongValue Then
                            metricValue = Convert.ToByte(plMetric.LongValue)
                            valSet = True
                        End If
                    Case 6
                        DataType = "UShort"
                        If plMetric.HasIntValue Then
                            metricValue = Convert.ToUInt16(plMetric.IntValue)
                            valSet = True
                        End If
                        If Not valSet AndAlso plMetric.HasLongValue Then
                            metricValue = Convert.ToUInt16(plMetric.LongValue)
                            valSet = True
                        End If
                    Case 7
                        DataType = "UInteger"
                        If plMetric.HasIntValue Then
                            metricValue = Convert.ToUInt32(plMetric.IntValue)
                            valSet = True
                        End If
                        If Not valSet AndAlso plMetric.HasLongValue Then
                            metricValue = Convert.ToUInt32(plMetric.LongValue)
                            valSet = True
                        End If
                    Case 8
                        DataType = "ULong"
                        If plMetric.HasLongValue Then
                            metricValue = Convert.ToUInt64(plMetric.LongValue)
                            valSet = True
                        End If
                    Case 9
                        DataType = "Single"
                        If plMetric.HasFloatValue Then
                            metricValue = plMetric.FloatValue
                            valSet = True
                        End If
                    Case 10
                        DataType = "Double"
                        If plMetric.HasDoubleValue Then
                            metricValue = plMetric.DoubleValue
                            valSet = True
                        End If
                    Case 11
                        DataType = "Boolean"
                        If plMetric.HasBooleanValue Then
                            metricValue = plMetric.BooleanValue
                            valSet = True
                        End If
                    Case 12, 13, 14
                        DataType = "String"
                        If plMetric.HasStringValue Then
                            metricValue = plMetric.StringValue
                            valSet = True
                        End If
                    Case 17
                        DataType = "ArrayByte"
                        If plMetric.HasBytesValue Then
                            metricValue = plMetric.BytesValue
                            valSet = True
                        End If
                End Select
            End If
            ' The fallback below runs only when the declared Datatype gave no value, either
            ' because the type is not listed or because its field is missing.
            If valSet Then
                Return metricValue
            End If
            ' The choice is made by whichever field is present, and DataType is overwritten.
            ' Integers come back raw as UInteger or ULong. For example, Datatype 9 carrying only
            ' IntValue 7 returns 7 as UInteger. Dataset, extension and template values are
            ' returned as Object.
            Select Case plMetric.ValueCase
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.BooleanValue
                    valSet = True
                    DataType = "Boolean"
                    Return plMetric.BooleanValue
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.BytesValue
                    valSet = True
                    DataType = "ArrayByte"
                    Return plMetric.BytesValue
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.DoubleValue
                    valSet = True
                    DataType = "Double"
                    Return plMetric.DoubleValue
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.FloatValue
                    valSet = True
                    DataType = "Single"
                    Return plMetric.FloatValue
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.IntValue
                    valSet = True
                    DataType = "UInteger"
                    Return plMetric.IntValue
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.LongValue
                    valSet = True
                    DataType = "ULong"
                    Return plMetric.LongValue
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.StringValue
                    valSet = True
                    DataType = "String"
                    Return plMetric.StringValue
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.DatasetValue
                    valSet = True
                    DataType = "Object"
                    Return plMetric.DatasetValue
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.ExtensionValue
                    valSet = True
                    DataType = "Object"
                    Return plMetric.ExtensionValue
                Case Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.ValueOneofCase.TemplateValue
                    valSet = True
                    DataType = "Object"
                    Return plMetric.TemplateValue
            End Select
        Catch ex As Exception
            ' A conversion failure marks bad quality and returns Nothing. valSet stays False,
            ' because each assignment to it follows its conversion.
            BadQuality = True
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the private key file of the active broker (primary or failover) into m_Key. An empty
    ''' path gives an empty key. A read failure also leaves m_Key empty and is reported once,
    ''' latched by m_SystemErrorMQTTConfig05. The next successful call, including one with an empty
    ''' path, logs OK and clears the latch.
    ''' </summary>
    Private Sub LoadPrivateKey()
        Try
            Dim PrivateKeyFilePath = m_PrivateKeyFilePath
            If m_UseFailoverSettings Then PrivateKeyFilePath = m_Failover_PrivateKeyFilePath
            If PrivateKeyFilePath = "" Then
                m_Key = ""
            Else
                ' The whole file is kept as text. The Using block closes the file even if reading
                ' throws.
                Using textReader As TextReader = New StreamReader(PrivateKeyFilePath)
                    m_Key = textReader.ReadToEnd()
                End Using
                If FENREVELLogs.m_LogTransactionsMQTT Then
                    Call FENREVELLogs.LogCustomString("Driver-" & m_Name, "LoadPrivateKey " & _
                                                                     "File: File loaded successfully")
                End If
            End If
            If m_SystemErrorMQTTConfig05 = True Then
                m_SystemErrorMQTTConfig05 = False
                Call FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, _
                                            "Configuration - 005", 5, _
                                            "MQTT: LoadPrivateKey: OK", _
                                            False, False, "")
            End If
        Catch ex As Exception
            m_Key = ""
            If FENREVELLogs.m_LogTransactionsMQTT Then
                Call FENREVELLogs.LogCustomString("Driver-" & m_Name, "LoadPrivateKey " & _
                                                                 "File: Exception: " & ex.Message)
            End If
            If m_SystemErrorMQTTConfig05 = False Then
                m_SystemErrorMQTTConfig05 = True
                Call FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, _
                                                     "Configuration - 005", 5, _
                                                     "MQTT: LoadPrivateKey: Exception: " & _
                                                     ex.Message, _
                                                     False, False, "", New StackFrame(0, True))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Loads two files on their own: the client certificate into m_CertString and the server
    ''' certificate into m_ServerCertString, each from the active broker's path. A failure on the
    ''' first does not stop the second. Each has its own error latch, and an empty path clears only
    ''' the text, not the latch.
    ''' </summary>
    Private Sub LoadCertificate()
        Dim CertificateFilePath As String = m_CertificateFilePath
        If m_UseFailoverSettings Then CertificateFilePath = m_Failover_CertificateFilePath
        If CertificateFilePath <> "" Then
            Try
                Using textReader As TextReader = New StreamReader(CertificateFilePath)
                    m_CertString = textReader.ReadToEnd()
                End Using
                If m_SystemErrorMQTTConfig06 = True Then
                    m_SystemErrorMQTTConfig06 = False
                    Call FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, _
                                                "Configuration - 006", 6, _
                                                "MQTT: Client Certificate LoadCertificate: OK", _
                                                False, False, "")
                End If
                If FENREVELLogs.m_LogTransactionsMQTT Then
                    Call FENREVELLogs.LogCustomString("Driver-" & m_Name, "Client Certificate LoadCertificate " & _
                                                                     "File: File loaded successfully")
                End If
            Catch ex As Exception
                m_CertString = ""
                If FENREVELLogs.m_LogTransactionsMQTT Then
                    Call FENREVELLogs.LogCustomString("Driver-" & m_Name, "Client Certificate LoadCertificate " & _
                                                                     "File: Exception: " & ex.Message)
                End If
                If m_SystemErrorMQTTConfig06 = False Then
                    m_SystemErrorMQTTConfig06 = True
                    Call FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, _
                                                         "Configuration - 006", 6, _
                                                         "MQTT: Client Certificate LoadCertificate: Exception: " & _
                                                         ex.Message, _
                                                         False, False, "", New StackFrame(0, True))
                End If
            End Try
        Else
            m_CertString = ""
        End If
        Dim ServerCertificateFilePath As String = m_ServerCertificateFilePath
        If m_UseFailoverSettings Then ServerCertificateFilePath = m_Failover_ServerCertificateFilePath
        If ServerCertificateFilePath <> "" Then
            Try

                ' This text becomes the pinned PEM that PresentedMatchesPinnedBroker compares
                ' against. When it changes, the pinned certificate is parsed again on the next TLS
                ' handshake.
                Using textReader As TextReader = New StreamReader(ServerCertificateFilePath)
                    m_ServerCertString = textReader.ReadToEnd()
                End Using
                If m_SystemErrorMQTTConfig09 = True Then
                    m_SystemErrorMQTTConfig09 = False
                    Call FENREVELLogs.LogSystemError(0, False, "MQTT", m_Name, _
                                                "Configuration - 009", 9, _
                                                "MQTT: Server Certificate LoadCertificate: OK", _
                                                False, False, "")
                End If
                If FENREVELLogs.m_LogTransactionsMQTT Then
                    Call FENREVELLogs.LogCustomString("Driver-" & m_Name, "Server Certificate CertificateLoadCertificate " & _
                                                                     "File: File loaded successfully")
                End If
            Catch ex As Exception
                ' An empty string turns pinning off, because PresentedMatchesPinnedBroker returns
                ' False for blank PEM text.
                m_ServerCertString = ""
                If FENREVELLogs.m_LogTransactionsMQTT Then
                    Call FENREVELLogs.LogCustomString("Driver-" & m_Name, "Server Certificate LoadCertificate " & _
                                                                     "File: Exception: " & ex.Message)
                End If
                If m_SystemErrorMQTTConfig09 = False Then
                    m_SystemErrorMQTTConfig09 = True
                    Call FENREVELLogs.LogSystemErrorWithStack(0, True, "MQTT", m_Name, _
                                                         "Configuration - 009", 9, _
                                                         "MQTT: Server Certificate LoadCertificate: Exception: " & _
                                                         ex.Message, _
                                                         False, False, "", New StackFrame(0, True))
                End If
            End Try
        Else
            m_ServerCertString = ""
        End If
    End Sub

#End Region 'Subs/Functions

End Class 'ClassMQTTChannel_45
