Imports System.Text
Imports Confluent.Kafka
Imports Confluent.Kafka.Admin
Imports Confluent.SchemaRegistry
Imports Avro.Generic
Imports Avro.IO
Imports ZalreZo.ClassOASProperties

Partial Public Class ClassKafkaChannel_45
    Implements IDriverChannel

    ''' <summary>
    ''' The driver checks if the topic exists. If not it creates it.
    ''' </summary>
    ''' <param name="topic"></param>
    ''' <returns></returns>
    Private Function CheckIfNewTopic(ByVal topic As String) As Boolean

        If m_TopicsChecked.ContainsKey(topic) Then Return True

        'Clear out expired failed topic creations before checking
        SyncLock (m_TopicsFailedCreation)
            If m_TopicsFailedCreation.ContainsKey(topic) Then
                Dim localLastFail As DateTime = m_TopicsFailedCreation(topic)
                ' A failure less than 60 seconds old returns False without contacting the broker.
                ' For example, at 45 seconds it is still refused, and at 60 or more the entry is
                ' removed and creation is tried again.
                If DateTime.UtcNow.Subtract(localLastFail).TotalSeconds < TOPIC_CREATION_RETRY_SECONDS Then
                    Return False
                Else
                    m_TopicsFailedCreation.Remove(topic)
                End If
            End If
        End SyncLock
        If m_adminClient Is Nothing Then
            ' The flag keeps this from being logged on every call while the admin client is
            ' missing.
            If m_SystemErrorKafkaComm08 = False Then
                m_SystemErrorKafkaComm08 = True
                OASLogs.LogSystemError(0, True, "Kafka", m_Name, "Topic Creation", 1, "Admin client is not available. Reconnecting.", False, False, "")
            End If
            m_NeedsRestart = True
            Return False
        End If

        Try

            SyncLock (m_TopicsChecked)
                ' The topic is checked again under the lock, since another caller may have added
                ' it since the first check.
                If m_TopicsChecked.ContainsKey(topic) Then Return True
            End SyncLock

            Dim localTopicSpec As New Admin.TopicSpecification
            localTopicSpec.Name = topic
            localTopicSpec.ReplicationFactor = m_ReplicationFactor
            localTopicSpec.NumPartitions = m_NumberPartitions

            ' The creation is awaited synchronously, so this call blocks until the broker answers
            ' or the call throws.
            m_adminClient.CreateTopicsAsync(New Admin.TopicSpecification() {localTopicSpec}).GetAwaiter().GetResult()

            SyncLock (m_TopicsChecked)
                If Not m_TopicsChecked.ContainsKey(topic) Then
                    m_TopicsChecked.Add(topic, topic)
                End If
            End SyncLock

            m_RefreshConsumer = True

            Return True

        Catch localException As Admin.CreateTopicsException
            'Handle individual topic creation error
            For Each result As Admin.CreateTopicReport In localException.Results
                ' A topic that already exists counts as success and is cached like one that was
                ' just created.
                If result.Error.Code = ErrorCode.TopicAlreadyExists Then
                    SyncLock (m_TopicsChecked)
                        If Not m_TopicsChecked.ContainsKey(topic) Then
                            m_TopicsChecked.Add(topic, topic)
                        End If
                    End SyncLock
                    Return True
                End If
                ' Only one topic is requested, so the first report decides the outcome and the
                ' loop never goes past it.
                OASLogs.LogSystemError(0, True, "Kafka", m_Name, "Topic Creation", 1, $"Failed to create topic '{topic}': {result.Error.Reason}. Will retry in {TOPIC_CREATION_RETRY_SECONDS} seconds.", False, False, "")
                SyncLock (m_TopicsFailedCreation)
                    m_TopicsFailedCreation(topic) = DateTime.UtcNow
                End SyncLock
                Return False
            Next
            'Shouldn't occur, but if it does. Possibly an empty list of results.
            Return False
        Catch localException As Exception
            'Generic error. Retry in 60 seconds.
            OASLogs.LogSystemErrorWithStack(0, True, "Kafka", m_Name, "Topic Creation", 1, $"Exception creating topic '{topic}': {localException.Message}. Will retry in {TOPIC_CREATION_RETRY_SECONDS} seconds.", False, False, "", New StackFrame(0, True))
            SyncLock (m_TopicsFailedCreation)
                m_TopicsFailedCreation(topic) = DateTime.UtcNow
            End SyncLock
            ' Unlike a per-topic refusal, a general exception also asks for a restart.
            m_NeedsRestart = True
            Return False
        End Try

    End Function

    Private Sub SetAllAsBadQuality()

        m_SetAllAsBad = True

    End Sub
    ''' <summary>
    ''' Passes a Kafka client log message on as a client diagnostic.
    ''' </summary>
    ''' <param name="localLogMessage"></param>
    Private Sub CaptureKafkaLog(ByVal localLogMessage As Confluent.Kafka.LogMessage)

        Try
            ' Syslog levels run from Emergency at 0 up to Debug, so Emergency, Alert, Critical and
            ' Error count as significant. Warnings and below are only written to the transaction
            ' log. Any failure here is swallowed.
            CaptureKafkaClientDiagnostic(localLogMessage.Level.ToString & " " & localLogMessage.Facility & ": " & localLogMessage.Message, localLogMessage.Level <= SyslogLevel.Error)
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Passes a Kafka client error on as a client diagnostic.
    ''' </summary>
    ''' <param name="localError"></param>
    Private Sub CaptureKafkaError(ByVal localError As Confluent.Kafka.Error)

        Try
            ' Only an error reported with a real error code is kept as the last significant
            ' diagnostic.
            CaptureKafkaClientDiagnostic("Admin: " & localError.Reason, localError.IsError)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Remembers a significant Kafka client diagnostic for the connect failure detail and writes it to the transaction log
    ''' when Kafka transaction logging is on.
    ''' </summary>
    ''' <param name="localText"></param>
    ''' <param name="localSignificant"></param>
    Private Sub CaptureKafkaClientDiagnostic(ByVal localText As String, ByVal localSignificant As Boolean)

        If localSignificant Then
            ' The log text and its time are written and read under the same lock, so
            ' BuildConnectFailureDetail never sees a message paired with another message's time.
            SyncLock m_LastKafkaClientLogLock
                m_LastKafkaClientLog = localText
                m_LastKafkaClientLogTime = DateTime.UtcNow
            End SyncLock
        End If

        If OASLogs.m_LogTransactionsKafka = True Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Kafka client: " & localText)

    End Sub

    ''' <summary>
    ''' Builds the detail text for a failed connection: the last bootstrap servers error, the last client creation error,
    ''' a Kafka client diagnostic from the last two minutes and the broker in use.
    ''' </summary>
    Private Function BuildConnectFailureDetail() As String

        Dim localDetail As New StringBuilder

        If m_LastBootstrapServersError <> "" Then localDetail.AppendLine(m_LastBootstrapServersError)
        If m_LastClientBuildError <> "" Then localDetail.AppendLine("Client creation: " & m_LastClientBuildError)

        SyncLock (m_LastKafkaClientLogLock)
            If m_LastKafkaClientLog <> "" Then
                ' A diagnostic older than two minutes is left out as unrelated to the current
                ' failure.
                If m_LastKafkaClientLogTime > DateTime.UtcNow.AddMinutes(-2) Then
                    localDetail.AppendLine("Kafka client: " & m_LastKafkaClientLog)
                End If
            End If
        End SyncLock

        localDetail.Append("Broker: " & If(m_UseFailoverSettings, m_Failover_BootstrapServers, m_BootstrapServers))

        ' The leading line break starts the detail on its own line after the caller's message.
        Return vbCrLf & localDetail.ToString()

    End Function

    ''' <summary>
    ''' Brings the AVRO schema in line with Enable Schema Registry and the Output Format for the site in use. A schema ID only
    ''' names a schema on the cluster that issued it, so a change of site clears the settled schema.
    ''' </summary>
    ''' <returns></returns>
    Private Function PrepareSchemaForSite(ByVal localRegistryUrl As String, ByVal localRegistryUsername As String, ByVal localRegistryApiKey As String) As ZalreZo.ClassKafkaChannel_45.SchemaSiteResult

        'A change of site clears the settled schema so that it is registered again.
        Dim localSiteInUse As Integer = If(m_UseFailoverSettings, 1, 0)
        ' Schema IDs belong to the cluster that issued them, so the site is compared before the
        ' shape. Either change clears the settled schema before anything else is decided.
        If m_SchemaStateSite <> localSiteInUse Then
            ClearSchemaState()
            m_SchemaStateSite = localSiteInUse
        End If

        'So does a changed Output Format or schema configuration.
        Dim localSchemaShape As String = CurrentSchemaShape()
        If m_SchemaStateShape <> localSchemaShape Then
            ClearSchemaState()
            m_SchemaStateShape = localSchemaShape
        End If

        If m_EnableSchemaRegistry = False Then

            ' With the registry off, no registry ID may remain, so the settled schema is cleared
            ' before the forced binary path decides.
            ClearSchemaState()
            m_SchemaRetryPending = False

            'Force AVRO Binary only applies while Enable Schema Registry is off.
            If m_ForceAvroBinary Then Return PrepareForcedAvroBinary()

            ClearSchemaAlarm()

            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.NotUsed

        End If

        ' Only Default, ISA-95-Lite and Custom AVRO Schema have an engine schema.
        If m_OutputFormat <> KafkaOutputFormats.Default And m_OutputFormat <> KafkaOutputFormats.ISA_y_95_x_Lite And m_OutputFormat <> KafkaOutputFormats.Custom_x_AVRO_x_Schema Then
            'No engine schema for any other format, so there is nothing for the serializer to enforce.
            ClearSchemaState()
            ClearSchemaAlarm()
            m_SchemaRetryPending = False
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.NotUsed
        End If

        'No registry address for this site. With failover enabled this is a configuration fault that the other site cannot fix.
        If String.IsNullOrWhiteSpace(localRegistryUrl) Then
            ClearSchemaState()
            If m_EnableFailover Then
                RaiseSchemaAlarm($"Enable Schema Registry is on, but there is no address in {SiteRegistryLabel()}. That is a configuration fault rather than an outage -- moving to the other site cannot fix it -- so nothing will be published until an address is set or Enable Schema Registry is turned off.")
                m_SchemaRetryPending = True
                Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
            End If
            RaiseSchemaAlarm($"Enable Schema Registry is on, but there is no address in {SiteRegistryLabel()}. Messages will be sent as plain strings until one is set.")
            m_SchemaRetryPending = False
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.Degraded
        End If

        'A topic pattern names no single topic, so the schema subject has to be named explicitly.
        If PublishTopicIsPattern() AndAlso String.IsNullOrWhiteSpace(m_SchemaSubjectName) Then
            ClearSchemaState()
            RaiseSchemaAlarm($"Enable Schema Registry is on and Publish Topic Id '{m_PublishTopicID}' is a topic pattern, but Schema Subject Name is blank. With a pattern the subject has to be named, so nothing will be published until Schema Subject Name is set or Enable Schema Registry is turned off.")
            m_SchemaRetryPending = True
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
        End If

        Try

            Using localClient As New KafkaSchemaRegistryClient(localRegistryUrl, localRegistryUsername, localRegistryApiKey)

                ' The registry is tested before anything is resolved, so an unreachable registry
                ' goes to the outage handling rather than to the schema checks.
                Dim localTest As System.ValueTuple(Of Boolean, String) = localClient.TestConnectionAsync().GetAwaiter().GetResult()
                If localTest.Item1 = False Then
                    Return HandleRegistryUnreachable(localClient.EndpointSummary, localTest.Item2)
                End If

                Dim localSchemaJson As String = ResolveConfiguredSchemaJson()
                Dim localSchemaSubjectName As String = ResolveSchemaSubjectName()
                If String.IsNullOrWhiteSpace(localSchemaJson) OrElse String.IsNullOrWhiteSpace(localSchemaSubjectName) Then
                    'There is no schema to register and nothing to encode against.
                    ClearSchemaState()
                    RaiseSchemaAlarm($"{SiteRegistryLabel()} is reachable, but there is no schema to register for output format {m_OutputFormat} and subject '{localSchemaSubjectName}'. Nothing will be published until the Output Format or the AVRO Schema is corrected.")
                    m_SchemaRetryPending = True
                    Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
                End If

                'A schema that cannot be parsed cannot be used for encoding.
                Try
                    ' The parsed schema is stored before registration. If registration is refused,
                    ' ClearSchemaState discards it again.
                    m_ParsedAvroSchema = Avro.Schema.Parse(localSchemaJson)
                Catch localParseException As Exception
                    ClearSchemaState()
                    RaiseSchemaAlarm($"The AVRO schema for subject '{localSchemaSubjectName}' could not be parsed: {localParseException.Message} Nothing will be published until the schema is corrected.")
                    m_SchemaRetryPending = True
                    Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
                End Try

                'Builds the cached registry client with the URL stripped of credentials. The credentials come from the
                'username and API key, or else from the ones embedded in the URL.
                Try
                    ' The previous cached client is disposed before the new one replaces it, so
                    ' only one is held at a time.
                    DisposeCachedRegistryClient()
                    Dim localRegistryConfig As New SchemaRegistryConfig With {
                        .Url = KafkaSchemaRegistryClient.StripCredentials(localRegistryUrl)
                    }
                    ' An explicit username takes precedence over credentials embedded in the URL.
                    ' The URL itself is stripped of credentials either way.
                    If String.IsNullOrWhiteSpace(localRegistryUsername) = False Then
                        localRegistryConfig.BasicAuthUserInfo = $"{localRegistryUsername}:{localRegistryApiKey}"
                    Else
                        Dim localEmbeddedUsername As String = Nothing
                        Dim localEmbeddedPassword As String = Nothing
                        If KafkaSchemaRegistryClient.TryGetEmbeddedCredentials(localRegistryUrl, localEmbeddedUsername, localEmbeddedPassword) Then
                            localRegistryConfig.BasicAuthUserInfo = $"{localEmbeddedUsername}:{localEmbeddedPassword}"
                        End If
                    End If
                    m_CachedSchemaRegistryClient = New CachedSchemaRegistryClient(localRegistryConfig)
                Catch localClientException As Exception
                    ClearSchemaState()
                    RaiseSchemaAlarm($"The AVRO serializer's client for {SiteRegistryLabel()} could not be built: {localClientException.Message} Nothing will be published until this is resolved.")
                    m_SchemaRetryPending = True
                    Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
                End Try

                Dim localRegistration As System.ValueTuple(Of Integer, String) = localClient.RegisterSchemaAsync(localSchemaSubjectName, localSchemaJson).GetAwaiter().GetResult()
                ' Only an ID above zero counts as registered. Anything else is a refusal, with
                ' Item2 carrying the registry's reason when it gave one.
                If localRegistration.Item1 > 0 Then
                    m_RegisteredSchemaId = localRegistration.Item1
                    m_SchemaSubject = localSchemaSubjectName
                    ' The fingerprint belongs only to the forced binary path, so it is blanked
                    ' when a registry ID is in use.
                    m_AvroWirePrefix = BuildConfluentPrefix(m_RegisteredSchemaId)
                    m_SchemaFingerprint = ""
                    m_SchemaRetryPending = False
                    ClearSchemaAlarm()
                    OASLogs.LogSystemError(0, False, "Kafka", m_Name, "Schema Registry", 1, $"Registered schema '{localSchemaSubjectName}' with {SiteRegistryLabel()} (ID: {m_RegisteredSchemaId}).", False, False, "")
                    Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.Ready
                End If

                'The registry refused the schema. That is a schema or permissions fault, not an outage, so the site is kept.
                Dim localRefusalDetail As String = $"{SiteRegistryLabel()} refused schema '{localSchemaSubjectName}'."
                If String.IsNullOrWhiteSpace(localRegistration.Item2) = False Then localRefusalDetail = $"{localRefusalDetail} {localRegistration.Item2}"
                ClearSchemaState()
                RaiseSchemaAlarm($"{localRefusalDetail} This is a schema or permissions fault, not an outage, so the driver stays on the {SiteLabel()} site and publishes nothing rather than falling back to JSON that no AVRO consumer can read.")
                m_SchemaRetryPending = True
                Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault

            End Using

        Catch localException As Exception
            ' Any exception inside the Using block, including one from registration itself, is
            ' treated as an unreachable registry, so a schema already settled on this site may
            ' stay in use.
            Return HandleRegistryUnreachable(KafkaSchemaRegistryClient.RedactCredentials(localRegistryUrl), localException.Message)
        End Try

    End Function

    ''' <summary>
    ''' The configured settings that shape the schema: output format, schema subject name, publish topic, Force AVRO Binary,
    ''' AVRO schema and the default format schema with its error. A change in any of them clears the settled schema.
    ''' </summary>
    ''' <returns></returns>
    Private Function CurrentSchemaShape() As String

        ' The null-character separators keep adjacent settings from running together, so "ab"
        ' followed by "c" and "a" followed by "bc" give different shapes.
        Return CStr(Me.m_OutputFormat) & vbNullChar &
               Me.m_SchemaSubjectName & vbNullChar &
               Me.m_PublishTopicID & vbNullChar &
               CStr(Me.m_ForceAvroBinary) & vbNullChar &
               Me.m_AvroSchema & vbNullChar &
               Me.m_DefaultFormatSchema & vbNullChar &
               Me.m_DefaultFormatSchemaError

    End Function


    ''' <summary>
    ''' Prepares plain AVRO binary without a schema registry. The schema is parsed locally and the wire prefix carries the
    ''' schema's fingerprint instead of a registry ID.
    ''' </summary>
    ''' <returns></returns>
    Private Function PrepareForcedAvroBinary() As ZalreZo.ClassKafkaChannel_45.SchemaSiteResult

        ' Only Default, ISA-95-Lite and Custom AVRO Schema carry an AVRO schema.
        If m_OutputFormat <> KafkaOutputFormats.Default And m_OutputFormat <> KafkaOutputFormats.ISA_y_95_x_Lite And m_OutputFormat <> KafkaOutputFormats.Custom_x_AVRO_x_Schema Then
            'Only Default, ISA-95-Lite and Custom AVRO Schema carry an AVRO schema.
            RaiseSchemaAlarm($"Force AVRO Binary is on, but Output Format {m_OutputFormat} carries no AVRO schema to encode with. Nothing will be published until the Output Format is changed or Force AVRO Binary is turned off.")
            m_SchemaRetryPending = True
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
        End If

        ' The Default format's schema error is checked first so the alarm names it. Left
        ' unchecked, ResolveConfiguredSchemaJson would only return an empty schema.
        Dim localDefaultSchemaFault As String = DefaultFormatSchemaFault()
        If localDefaultSchemaFault <> "" Then
            RaiseSchemaAlarm($"Force AVRO Binary is on, but the Default format cannot be given an AVRO schema: {localDefaultSchemaFault} Nothing will be published until the name is corrected or Force AVRO Binary is turned off.")
            m_SchemaRetryPending = True
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
        End If

        Dim localSchemaJson As String = ResolveConfiguredSchemaJson()
        If String.IsNullOrWhiteSpace(localSchemaJson) Then
            'There is no schema for this format, so there is nothing to encode against.
            RaiseSchemaAlarm($"Force AVRO Binary is on, but there is no schema for Output Format {m_OutputFormat}. Nothing will be published until the AVRO Schema is supplied.")
            m_SchemaRetryPending = True
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
        End If

        'A schema that cannot be parsed can be neither encoded against nor fingerprinted.
        Try
            m_ParsedAvroSchema = Avro.Schema.Parse(localSchemaJson)
        Catch localParseException As Exception
            ClearSchemaState()
            RaiseSchemaAlarm($"Force AVRO Binary is on, but the AVRO schema could not be parsed: {localParseException.Message} Nothing will be published until the schema is corrected.")
            m_SchemaRetryPending = True
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
        End Try

        'The prefix carries the schema's fingerprint, which is also kept as hex for the log messages.
        Try
            m_AvroWirePrefix = BuildSingleObjectPrefix(m_ParsedAvroSchema)
            ' The fingerprint is bytes 2 to 9 of the prefix. BitConverter gives "AB-CD-..." and
            ' removing the dashes leaves 16 hex characters.
            m_SchemaFingerprint = BitConverter.ToString(m_AvroWirePrefix, 2, 8).Replace("-", "")
        Catch localFingerprintException As Exception
            ClearSchemaState()
            RaiseSchemaAlarm($"Force AVRO Binary is on, but the schema's fingerprint could not be computed: {localFingerprintException.Message} Nothing will be published.")
            m_SchemaRetryPending = True
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.HardFault
        End Try

        m_SchemaRetryPending = False
        ClearSchemaAlarm()
        If OASLogs.m_LogTransactionsKafka = True Then OASLogs.LogTransaction("Driver Interface: " & m_Name & " Publishing AVRO binary with schema fingerprint " & m_SchemaFingerprint)

        Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.Ready

    End Function

    ''' <summary>
    ''' The AVRO schema for the configured Output Format. Shared by the registration path and the forced AVRO binary path so
    ''' that both encode against the same schema.
    ''' </summary>
    ''' <returns></returns>
    Private Function ResolveConfiguredSchemaJson() As String

        Select Case m_OutputFormat
            Case KafkaOutputFormats.Default
                'A default format schema with an error gives no schema. A configured default format schema is used in
                'place of the built-in one.
                If m_DefaultFormatSchemaError <> "" Then Return ""
                If m_DefaultFormatSchema <> "" Then Return m_DefaultFormatSchema
                Return KafkaSchemaManager.Instance.DefaultSchemaRaw
            Case KafkaOutputFormats.ISA_y_95_x_Lite
                Return KafkaSchemaManager.Instance.ISA95SchemaRaw
            Case KafkaOutputFormats.Custom_x_AVRO_x_Schema
                Return m_AvroSchema
        End Select

        Return ""

    End Function

    ''' <summary>
    ''' The error of the default format schema, or nothing. Only applies to the Default output format.
    ''' </summary>
    ''' <returns></returns>
    Private Function DefaultFormatSchemaFault() As String

        If m_OutputFormat <> KafkaOutputFormats.Default Then Return ""

        Return m_DefaultFormatSchemaError

    End Function


    ''' <summary>
    ''' True where all tags are published as one topic and the configured Publish Topic Id is a pattern rather than a single topic.
    ''' </summary>
    ''' <returns></returns>
    Private Function PublishTopicIsPattern() As Boolean

        If m_PublishAllTagsAsOneTopic = False Then Return False
        ' Without a '{' the topic is never a pattern, so the parse is skipped. A null topic is
        ' read as an empty one.
        If If(m_PublishTopicID, "").IndexOf("{"c) < 0 Then Return False
        Return PublishTopicPattern.Parse(m_PublishTopicID).IsPattern

    End Function

    ''' <summary>
    ''' The schema subject name the driver registers against: the configured name, or else the publish topic followed by -value.
    ''' </summary>
    ''' <returns></returns>
    Private Function ResolveSchemaSubjectName() As String

        If String.IsNullOrWhiteSpace(m_SchemaSubjectName) = False Then Return m_SchemaSubjectName
        ' For example, topic "plant1" gives subject "plant1-value".
        Return $"{m_PublishTopicID}-value"

    End Function

    ''' <summary>
    ''' The five bytes of Confluent's wire format: the magic byte zero followed by the schema ID as a four-byte big-endian number.
    ''' </summary>
    ''' <param name="localSchemaId"></param>
    ''' <returns></returns>
    Private Shared Function BuildConfluentPrefix(ByVal localSchemaId As Integer) As Byte()

        ' Big-endian order, for example schema ID 258 gives the bytes 0, 0, 0, 1, 2.
        Return New Byte() {0, _
            CByte((localSchemaId >> 24) And &HFF), _
            CByte((localSchemaId >> 16) And &HFF), _
            CByte((localSchemaId >> 8) And &HFF), _
            CByte(localSchemaId And &HFF)}

    End Function

    ''' <summary>
    ''' Renders a schema's fingerprint as hex, taken from the fingerprint bytes of the single object prefix.
    ''' </summary>
    ''' <param name="schemaJson"></param>
    ''' <returns></returns>
    Friend Shared Function SchemaFingerprintHex(ByVal schemaJson As String) As String

        ' Offset 2 skips the two marker bytes so that only the fingerprint is rendered.
        Return FingerprintHex(BuildSingleObjectPrefix(Avro.Schema.Parse(schemaJson)), 2)

    End Function

    ''' <summary>
    ''' The ten-byte prefix of the single object encoding: the two marker bytes followed by the schema's CRC-64-AVRO fingerprint.
    ''' </summary>
    ''' <param name="localSchema"></param>
    ''' <returns></returns>
    Private Shared Function BuildSingleObjectPrefix(ByVal localSchema As Avro.Schema) As Byte()

        Dim localFingerprint As Byte() = Avro.SchemaNormalization.ParsingFingerprint("CRC-64-AVRO", localSchema)
        ' Any length other than eight would leave the prefix short or overrun it, so it is refused
        ' before copying.
        If localFingerprint Is Nothing OrElse localFingerprint.Length <> 8 Then
            Throw New InvalidOperationException("CRC-64-AVRO did not return the eight bytes the single-object encoding requires.")
        End If

        ' Ten bytes: the two marker bytes 0xC3 0x01 of the Avro single-object encoding, then the
        ' eight fingerprint bytes at index 2 to 9.
        Dim localPrefix(9) As Byte
        localPrefix(0) = AVRO_SINGLE_OBJECT_MARKER_0
        localPrefix(1) = AVRO_SINGLE_OBJECT_MARKER_1
        Array.Copy(localFingerprint, 0, localPrefix, 2, 8)

        Return localPrefix

    End Function

    ''' <summary>
    ''' Handles a Schema Registry that cannot be reached. A schema already registered on this cluster stays in use. Otherwise,
    ''' with failover enabled the site is condemned, and without it messages are sent as plain strings.
    ''' </summary>
    ''' <param name="localEndpoint"></param>
    ''' <param name="localError"></param>
    ''' <returns></returns>
    Private Function HandleRegistryUnreachable(ByVal localEndpoint As String, ByVal localError As String) As ZalreZo.ClassKafkaChannel_45.SchemaSiteResult

        ' A schema settled earlier on this cluster stays usable only while its ID, parsed schema
        ' and wire prefix are all present; it is kept as Ready with a retry pending rather than
        ' dropped.
        If m_RegisteredSchemaId > 0 AndAlso m_ParsedAvroSchema IsNot Nothing AndAlso m_AvroWirePrefix IsNot Nothing Then
            RaiseSchemaAlarm($"Unable to reach {SiteRegistryLabel()} at {localEndpoint}. {localError} Continuing with schema ID {m_RegisteredSchemaId}, already registered on this cluster.")
            m_SchemaRetryPending = True
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.Ready
        End If

        'No schema is settled for this site.
        ClearSchemaState()

        If m_EnableFailover Then
            RaiseSchemaAlarm($"Unable to reach {SiteRegistryLabel()} at {localEndpoint}. {localError} The {SiteLabel()} site is condemned and its Bootstrap Servers will not be used, because a message stamped with one cluster's schema IDs decodes into the wrong values at another.")
            ' A condemned site is not retried here, so the retry flag is cleared rather than set.
            m_SchemaRetryPending = False
            Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.SiteCondemned
        End If

        'No other site is available, so messages are published as plain strings until the registry answers.
        RaiseSchemaAlarm($"Unable to reach {SiteRegistryLabel()} at {localEndpoint}. {localError} Messages will be sent as plain strings until it answers again.")
        m_SchemaRetryPending = True
        Return ZalreZo.ClassKafkaChannel_45.SchemaSiteResult.Degraded

    End Function

    ''' <summary>
    ''' Invalidates the settled schema so that no stale schema ID is published.
    ''' </summary>
    Private Sub ClearSchemaState()

        ' -1 marks no registered schema. HandleRegistryUnreachable only keeps an ID above zero.
        m_RegisteredSchemaId = -1
        m_SchemaSubject = ""
        m_ParsedAvroSchema = Nothing
        m_AvroWirePrefix = Nothing
        m_SchemaFingerprint = ""
        DisposeCachedRegistryClient()
        FlushConsumerSchemaCache()

    End Sub

    ''' <summary>
    ''' Disposes the cached Schema Registry client, ignoring any error, and clears the reference.
    ''' </summary>
    Private Sub DisposeCachedRegistryClient()

        Try
            ' Only a client that implements IDisposable is disposed. Errors from Dispose are
            ' ignored, and the reference is cleared regardless.
            Dim localDisposable As IDisposable = TryCast(m_CachedSchemaRegistryClient, IDisposable)
            If localDisposable IsNot Nothing Then localDisposable.Dispose()
        Catch localException As Exception
        End Try
        m_CachedSchemaRegistryClient = Nothing

    End Sub

    ''' <summary>
    ''' Records a schema or registration fault as a system error.
    ''' </summary>
    ''' <param name="localMessage"></param>
    Private Sub RaiseSchemaAlarm(ByVal localMessage As String)

        m_SystemErrorSchemaSite = True
        OASLogs.LogSystemError(0, True, "Kafka", m_Name, "Schema Registry", 1, localMessage, False, False, "")

    End Sub

    ''' <summary>
    ''' Clears the schema fault once the schema is settled again.
    ''' </summary>
    Private Sub ClearSchemaAlarm()

        ' The recovery is logged once for each raised fault, not on every call.
        If m_SystemErrorSchemaSite = False Then Exit Sub

        m_SystemErrorSchemaSite = False

        Dim localMessage As String
        If ForcedAvroBinary() Then
            localMessage = $"Publishing AVRO binary with schema fingerprint {m_SchemaFingerprint}."
        Else
            localMessage = $"{SiteRegistryLabel()} is available."
        End If
        ClearSchemaSlotIfIdle(localMessage)

    End Sub

    ''' <summary>
    ''' Logs a recovery, but only when neither a schema fault nor an encode fault is still active.
    ''' </summary>
    ''' <param name="localMessage"></param>
    Private Sub ClearSchemaSlotIfIdle(ByVal localMessage As String)

        ' Schema faults and encode faults share one log slot, so a recovery is logged only once
        ' both flags are clear. Each caller clears its own flag before calling.
        If m_SystemErrorSchemaSite OrElse m_SystemErrorAvroEncode Then Exit Sub

        OASLogs.LogSystemError(0, False, "Kafka", m_Name, "Schema Registry", 1, localMessage, False, False, "")

    End Sub

    ''' <summary>
    ''' Clears an encode fault once a message encodes cleanly again.
    ''' </summary>
    Private Sub ClearAvroEncodeAlarm()

        ' The recovery is logged once for each raised fault, not on every call.
        If m_SystemErrorAvroEncode = False Then Exit Sub

        m_SystemErrorAvroEncode = False

        Dim localMessage As String
        If ForcedAvroBinary() Then
            localMessage = $"AVRO encoding succeeded. Messages are being published as AVRO binary again, schema fingerprint {m_SchemaFingerprint}."
        Else
            localMessage = "AVRO encoding succeeded. Messages are being published as AVRO again rather than as JSON."
        End If
        ClearSchemaSlotIfIdle(localMessage)

    End Sub

    ''' <summary>
    ''' Tests whether the Schema Registry of the site in use answers.
    ''' </summary>
    ''' <returns></returns>
    Private Function SchemaRegistryIsReachable() As Boolean

        Dim localRegistryUrl As String = ActiveSchemaRegistryUrl()
        If String.IsNullOrWhiteSpace(localRegistryUrl) Then Return False

        Try
            Using localClient As New KafkaSchemaRegistryClient(localRegistryUrl, ActiveSchemaRegistryUsername(), ActiveSchemaRegistryApiKey())
                Return localClient.TestConnectionAsync().GetAwaiter().GetResult().Item1
            End Using
        Catch localException As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The Schema Registry URL of the site currently in use.
    ''' </summary>
    ''' <returns></returns>
    Private Function ActiveSchemaRegistryUrl() As String

        If m_UseFailoverSettings = False Then Return m_SchemaRegistryUrl
        Return m_Failover_SchemaRegistryUrl

    End Function

    ''' <summary>
    ''' The Schema Registry username of the site currently in use.
    ''' </summary>
    ''' <returns></returns>
    Private Function ActiveSchemaRegistryUsername() As String

        If m_UseFailoverSettings = False Then Return m_SchemaRegistryUsername
        Return m_Failover_SchemaRegistryUsername

    End Function

    ''' <summary>
    ''' The Schema Registry API key of the site currently in use.
    ''' </summary>
    ''' <returns></returns>
    Private Function ActiveSchemaRegistryApiKey() As String

        If m_UseFailoverSettings = False Then Return m_SchemaRegistryApiKey
        Return m_Failover_SchemaRegistryApiKey

    End Function

    ''' <summary>
    ''' The Schema Registry of the site in use, phrased for a message.
    ''' </summary>
    ''' <returns></returns>
    Private Function SiteRegistryLabel() As String

        If m_UseFailoverSettings = False Then Return "the Schema Registry"
        Return "the Failover Schema Registry"

    End Function

    Private Function SiteLabel() As String

        If m_UseFailoverSettings = False Then Return "primary"
        Return "failover"

    End Function

    ''' <summary>
    ''' True where Force AVRO Binary is on and Enable Schema Registry is off.
    ''' </summary>
    ''' <returns></returns>
    Private Function ForcedAvroBinary() As Boolean

        Return m_ForceAvroBinary = True AndAlso m_EnableSchemaRegistry = False

    End Function

    ''' <summary>
    ''' Encodes the JSON payload to AVRO binary against the settled schema, preceded by the wire prefix. Returns Nothing where
    ''' no schema is settled or the encode failed.
    ''' </summary>
    ''' <param name="jsonPayload"></param>
    ''' <returns></returns>
    Private Function EncodeAvroPayload(ByVal jsonPayload As String) As Byte()

        ' With no prefix there is no settled schema. Only the forced binary path logs this, since
        ' the registry path has already raised its own alarm.
        If m_AvroWirePrefix Is Nothing Then
            'No schema is settled. With Force AVRO Binary this is logged as an encode failure.
            If ForcedAvroBinary() Then LogAvroEncodeFailure("Force AVRO Binary is on, but no schema is settled.")
            Return Nothing
        End If

        If m_ParsedAvroSchema Is Nothing Then
            LogAvroEncodeFailure("the wire format is AVRO but no parsed AVRO schema is available.")
            Return Nothing
        End If

        Try

            Dim localPayloadRecord As GenericRecord = CreateGenericRecordFromJson(jsonPayload)

            Dim localBody As Byte()
            Using localStream As New System.IO.MemoryStream()
                Dim localEncoder As New BinaryEncoder(localStream)
                Dim localWriter As New GenericDatumWriter(Of GenericRecord)(m_ParsedAvroSchema)
                localWriter.Write(localPayloadRecord, localEncoder)
                ' Flush before ToArray so that any bytes the encoder still buffers are included.
                localEncoder.Flush()
                localBody = localStream.ToArray()
            End Using

            ' VB array bounds are the last index, hence the -1. For example, a 5-byte prefix and a
            ' 20-byte body give a 25-byte array.
            Dim localBinary As Byte() = New Byte(m_AvroWirePrefix.Length + localBody.Length - 1) {}
            Array.Copy(m_AvroWirePrefix, 0, localBinary, 0, m_AvroWirePrefix.Length)
            Array.Copy(localBody, 0, localBinary, m_AvroWirePrefix.Length, localBody.Length)

            'A successful encode clears the encode fault.
            m_LastAvroEncodeFailure = ""
            ClearAvroEncodeAlarm()

            Return localBinary

        Catch localException As Exception
            LogAvroEncodeFailure(DescribeAvroEncodeException(localException, jsonPayload))
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Logs an encode fault, once for each change of the failure reason.
    ''' </summary>
    ''' <param name="reason"></param>
    Private Sub LogAvroEncodeFailure(ByVal reason As String)

        ' The same reason is logged once, however many messages fail. The stored reason is reset
        ' only by a successful encode, so a recurrence after a success is logged again.
        If reason = m_LastAvroEncodeFailure Then Exit Sub

        m_LastAvroEncodeFailure = reason
        m_SystemErrorAvroEncode = True

        Dim localOutcome As String

        If ForcedAvroBinary() Then
            localOutcome = "The message was discarded, and every message will be until this is corrected, because Force AVRO Binary leaves no format to fall back to."
        Else
            localOutcome = "The message was published as JSON instead."
        End If

        OASLogs.LogSystemError(0, True, "Kafka", m_Name, "Schema Registry", 1, $"AVRO encoding failed: {reason} {localOutcome} Correct the schema or the field mapping.", False, False, "")

    End Sub

End Class
