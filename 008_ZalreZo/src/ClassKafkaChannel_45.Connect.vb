' Builds and verifies the Kafka connection for one channel. It picks the primary or failover
' connection settings and checks the active site's schema registry, then screens the bootstrap
' servers. From these it builds the consumer, verify-consumer, producer and admin-client
' configurations, then rebuilds the clients and proves broker access with a metadata request.
' Failures set m_ClientConnected and m_NeedsRestart, may toggle m_UseFailoverSettings, and mark
' all items bad quality. Boolean m_SystemError flags act as latches, so each failure and each
' recovery is logged once. The producers are reused only when their configuration signature is
' unchanged. The schema check must pass before any client is built, and the admin client must
' exist before the metadata check can mark the channel connected.
Imports System.Collections.Concurrent
Imports System.Xml.Serialization
Imports Confluent.Kafka
Imports Confluent.Kafka.Admin
Imports Confluent.SchemaRegistry

Partial Public Class ClassKafkaChannel_45

#Region "Connect"


    ''' <summary>
    ''' Never lets an exception escape. A connect failure on the Kafka path is handled by the inner
    ''' Try and leaves m_ClientConnected False with m_NeedsRestart True. Anything else that escapes
    ''' to the outer Catch is logged once under "Communications - 002". The function contains no
    ''' Await, so the caller's task has finished by the time it returns.
    ''' </summary>
    Private Async Function Connect() As Task

        ' Set before the Try, so it is recorded even for simulated or non-Kafka channels and even
        ' if a later step throws.
        m_ConnectedCalledAtLeastOnce = True

        Try
            ' The flag is a one-shot latch: the "Trying New Connection" message is logged once,
            ' and only after something set the flag, so repeated retries do not flood the log.
            If (m_SystemErrorChannel01) Then
                m_SystemErrorChannel01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Channel: Trying New Connection", False, False, "")
            End If

            'This sort of system error is for drivers only (the Driver object in the properties file)
            If (m_SystemErrorItem01List.Count > 0) Then
                ' Each pending item key gets its own "Trying New Connection" entry, with the key
                ' passed as the item identifier so the message is tied to that item.
                For Each ItemNumber As String In m_SystemErrorItem01List.Keys
                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Item - 001", 1, ItemNumber & ": Trying New Connection", False, True, ItemNumber)
                Next

                ' Cleared after the loop rather than inside it, so the Keys enumeration is not
                ' disturbed. The messages are not repeated on the next attempt unless new keys are
                ' added.
                m_SystemErrorItem01List.Clear()
            End If

            ' Transaction logging is opt-in through this flag, and the same guard is used for
            ' every LogTransaction call in this method.
            If (FENREVELLogs.m_LogTransactionsKafka = True) Then
                FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " Connect")
            End If

            'kafka connect stuff
            If (m_Driver = DriverTypes.Kafka And m_Simulate = False) Then

                ' Unlike m_ConnectedCalledAtLeastOnce, this is set only on the real Kafka path,
                ' after the simulate and driver-type checks have passed.
                m_ConnectAttempted = True

                'defaults
                Dim BootstrapServers As String = "localhost:9092"
                ' Copying the chosen site's settings into locals once means the consumer, producer
                ' and admin configurations below are all built from the same site.
                Dim SecurityProtocol As ClassFENREVELProperties.KafkaSecurityProtocols = ClassFENREVELProperties.KafkaSecurityProtocols.Plaintext
                Dim SaslMechanism As ClassFENREVELProperties.KafkaSaslMechanisms = ClassFENREVELProperties.KafkaSaslMechanisms.Plain
                Dim SaslUsername As String = ""
                Dim SaslPassword As String = ""
                Dim SslCaLocation As String = ""
                Dim SslCaPem As String = ""
                Dim SslCertificateLocation As String = ""
                Dim SslCertificatePem As String = ""
                Dim SslKeyLocation As String = ""
                Dim SslKeyPassword As String = ""
                Dim SslKeyPem As String = ""
                Dim SslKeystoreLocation As String = ""
                Dim SslKeystorePassword As String = ""

                ' m_UseFailoverSettings selects the whole group of failover fields or the whole
                ' group of primary fields; the two sets are never mixed.
                If (m_UseFailoverSettings = True) Then
                    BootstrapServers = m_Failover_BootstrapServers
                    SecurityProtocol = m_Failover_SecurityProtocol
                    SaslMechanism = m_Failover_SaslMechanism
                    SaslUsername = m_Failover_SaslUsername
                    SaslPassword = m_Failover_SaslPassword
                    SslCaLocation = m_Failover_SslCaLocation
                    SslCaPem = m_Failover_SslCaPem
                    SslCertificateLocation = m_Failover_SslCertificateLocation
                    SslCertificatePem = m_Failover_SslCertificatePem
                    SslKeyLocation = m_Failover_SslKeyLocation
                    SslKeyPassword = m_Failover_SslKeyPassword
                    SslKeyPem = m_Failover_SslKeyPem
                    SslKeystoreLocation = m_Failover_SslKeystoreLocation
                    SslKeystorePassword = m_Failover_SslKeystorePassword
                Else
                    BootstrapServers = m_BootstrapServers
                    SecurityProtocol = m_SecurityProtocol
                    SaslMechanism = m_SaslMechanism
                    SaslUsername = m_SaslUsername
                    SaslPassword = m_SaslPassword
                    SslCaLocation = m_SslCaLocation
                    SslCaPem = m_SslCaPem
                    SslCertificateLocation = m_SslCertificateLocation
                    SslCertificatePem = m_SslCertificatePem
                    SslKeyLocation = m_SslKeyLocation
                    SslKeyPassword = m_SslKeyPassword
                    SslKeyPem = m_SslKeyPem
                    SslKeystoreLocation = m_SslKeystoreLocation
                    SslKeystorePassword = m_SslKeystorePassword
                End If

                'check the schema registry of the active site before building the clients.
                Dim ActiveRegistryUrl As String = ActiveSchemaRegistryUrl()
                ' Registry URL, username and key come from the active-site helpers, so they follow
                ' the same primary or failover choice used for the broker settings.
                Dim ActiveRegistryUsername As String = ActiveSchemaRegistryUsername()
                Dim ActiveRegistryApiKey As String = ActiveSchemaRegistryApiKey()

                ' The schema check runs before any client is built. Two of its results end the
                ' attempt early and leave the existing clients untouched.
                Dim SchemaSiteStatus As SchemaSiteResult = PrepareSchemaForSite(ActiveRegistryUrl, ActiveRegistryUsername, ActiveRegistryApiKey)

                ' A condemned site triggers a site switch followed by a restart. The switch
                ' happens only when no restart is already pending, so repeated failures cannot
                ' flip the choice back. For example, with m_UseFailoverSettings False,
                ' FailoverAllowed True and m_NeedsRestart False, the first condemned result sets
                ' failover True and m_NeedsRestart True; a second one before the restart is
                ' handled leaves failover True.
                If (SchemaSiteStatus = SchemaSiteResult.SiteCondemned) Then
                    'switch to the other site when permitted, then flag a restart.
                    If (m_NeedsRestart = False) Then
                        ' A forced failover wins over toggling and always selects the failover
                        ' settings, but only when failover is enabled.
                        If (m_ForceFailover = True AndAlso m_EnableFailover = True) Then
                            m_UseFailoverSettings = True
                        ElseIf (FailoverAllowed = True) Then
                            m_UseFailoverSettings = Not m_UseFailoverSettings
                        End If
                    End If

                    ' The restart flag is set even when no switch was made, so the pending restart
                    ' is what blocks further toggling.
                    m_NeedsRestart = True
                    m_ClientConnected = False

                    ' Returns without building or closing any client, so items are marked bad
                    ' quality now rather than keeping their last values.
                    SetAllAsBadQuality()

                    Return
                End If

                ' A hard fault neither switches site nor requests a restart. It only marks the
                ' channel disconnected, so the next Connect call tries the same site again.
                If (SchemaSiteStatus = SchemaSiteResult.HardFault) Then
                    'stay disconnected until a new connection attempt succeeds.
                    m_ClientConnected = False

                    SetAllAsBadQuality()

                    Return
                End If

                'screen the bootstrap servers before building the clients.
                Dim Screening As KafkaBootstrapServers.BootstrapServersScreening = KafkaBootstrapServers.ScreenBootstrapServers(BootstrapServers)
                ' Stored on every attempt, even when nothing was rejected, so the last-error text
                ' always describes the current server list.
                m_LastBootstrapServersError = Screening.Detail

                ' Rejected entries are written to the transaction log only when transaction
                ' logging is on. The stored Detail is kept either way.
                If (Screening.RejectedCount > 0 AndAlso FENREVELLogs.m_LogTransactionsKafka = True) Then
                    FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " " & Screening.Detail)
                End If

                ' From here on, only the screened list is used. It may be empty, in which case the
                ' check before the producer build throws and the attempt fails like any other
                ' connect error.
                BootstrapServers = Screening.Usable

                Dim Config = New Confluent.Kafka.ConsumerConfig With
                {
                    .BootstrapServers = BootstrapServers
                }

                ' Maps the program's own enum onto the library enum. A value with no matching Case
                ' leaves the library default in place.
                Select Case SecurityProtocol
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.Plaintext
                        Config.SecurityProtocol = Confluent.Kafka.SecurityProtocol.Plaintext
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.SaslPlaintext
                        Config.SecurityProtocol = Confluent.Kafka.SecurityProtocol.SaslPlaintext
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.SaslSsl
                        Config.SecurityProtocol = Confluent.Kafka.SecurityProtocol.SaslSsl
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.Ssl
                        Config.SecurityProtocol = Confluent.Kafka.SecurityProtocol.Ssl
                End Select

                ' The mechanism is set whatever the protocol is, but it only matters for the SASL
                ' protocols.
                Select Case SaslMechanism
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.Gssapi
                        Config.SaslMechanism = Confluent.Kafka.SaslMechanism.Gssapi
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.OAuthBearer
                        Config.SaslMechanism = Confluent.Kafka.SaslMechanism.OAuthBearer
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.Plain
                        Config.SaslMechanism = Confluent.Kafka.SaslMechanism.Plain
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha256
                        Config.SaslMechanism = Confluent.Kafka.SaslMechanism.ScramSha256
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha512
                        Config.SaslMechanism = Confluent.Kafka.SaslMechanism.ScramSha512
                End Select

                ' Username and password are applied only for SASL protocols with a password-based
                ' mechanism (Plain, ScramSha256, ScramSha512). GSSAPI and OAuthBearer never
                ' receive them, and empty values are skipped so the library default stays.
                If (SecurityProtocol = ClassFENREVELProperties.KafkaSecurityProtocols.SaslPlaintext OrElse SecurityProtocol = ClassFENREVELProperties.KafkaSecurityProtocols.SaslSsl) Then
                    'only use these if the criteria are met.
                    If (SaslMechanism = ClassFENREVELProperties.KafkaSaslMechanisms.Plain OrElse SaslMechanism = ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha256 OrElse SaslMechanism = ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha512) Then
                        If (SaslUsername <> "") Then
                            Config.SaslUsername = SaslUsername
                        End If

                        If (SaslPassword <> "") Then
                            Config.SaslPassword = SaslPassword
                        End If
                    End If
                End If

                ' Each SSL setting is copied only when non-empty. An empty string therefore means
                ' "leave unset" rather than "set to empty", and file locations and PEM text can be
                ' mixed freely.
                If (SslCaLocation <> "") Then
                    Config.SslCaLocation = SslCaLocation
                End If

                If (SslCaPem <> "") Then
                    Config.SslCaPem = SslCaPem
                End If

                If (SslCertificateLocation <> "") Then
                    Config.SslCertificateLocation = SslCertificateLocation
                End If

                If (SslCertificatePem <> "") Then
                    Config.SslCertificatePem = SslCertificatePem
                End If

                If (SslKeyLocation <> "") Then
                    Config.SslKeyLocation = SslKeyLocation
                End If

                If (SslKeyPassword <> "") Then
                    Config.SslKeyPassword = SslKeyPassword
                End If

                If (SslKeyPem <> "") Then
                    Config.SslKeyPem = SslKeyPem
                End If

                If (SslKeystoreLocation <> "") Then
                    Config.SslKeystoreLocation = SslKeystoreLocation
                End If

                If (SslKeystorePassword <> "") Then
                    Config.SslKeystorePassword = SslKeystorePassword
                End If


                ' The client id joins m_ClientId and the channel name with a dash, for example
                ' "abc" and "Line1" give "abc-Line1"; the producer and admin client use the same
                ' form.
                Config.ClientId = m_ClientId & "-" & m_Name
                Config.MaxInFlight = m_MaxInFlight
                Config.MessageMaxBytes = m_MessageMaxBytes
                Config.SocketConnectionSetupTimeoutMs = m_SocketConnectionSetupTimeoutMs
                Config.SocketKeepaliveEnable = m_SocketKeepaliveEnable
                Config.SocketTimeoutMs = m_SocketTimeoutMs


                '' Note: If a key or value deserializer is not set (as is done here), the 
                '' deserializer corresponding to the appropriate type from Confluent.Kafka.Deserializers
                '' will be used automatically (where available). The default deserializer for string
                '' is UTF8.

                Config.GroupId = "FENREVEL-Consumer-" & m_Name
                ' The group id is "FENREVEL-Consumer-" plus the channel name. A group with no
                ' committed offset starts at the newest message, and offsets are never committed
                ' automatically by the client.
                Config.AutoOffsetReset = Confluent.Kafka.AutoOffsetReset.Latest
                Config.EnableAutoCommit = False

                'copy the consumer config for the verify consumer
                Dim dictConsumerConfig As New Dictionary(Of String, String)

                ' ConsumerConfig enumerates its settings as string pairs. Copying them into a
                ' fresh dictionary gives the verify configuration the same connection and security
                ' settings, while the changes below leave Config untouched.
                For Each kvp As KeyValuePair(Of String, String) In Config
                    dictConsumerConfig(kvp.Key) = kvp.Value
                Next

                'create verify config
                Dim verifyConfig = New Confluent.Kafka.ConsumerConfig(dictConsumerConfig)
                ' The verify consumer uses its own group and client id, reads from the earliest
                ' offset, and reports end of partition. No consumer is built here; only the
                ' configuration is kept in m_VerifyConsumerConfig.
                verifyConfig.GroupId = "FENREVEL-Verify-" & m_Name
                verifyConfig.ClientId = m_ClientId & "-" & m_Name & "-verify"
                verifyConfig.EnableAutoCommit = False
                verifyConfig.EnablePartitionEof = True
                verifyConfig.AutoOffsetReset = Confluent.Kafka.AutoOffsetReset.Earliest
                m_VerifyConsumerConfig = verifyConfig

                ' The producer gets the same bootstrap list, protocol, SASL and SSL handling as
                ' the consumer, so both always reach the same cluster with the same credentials.
                Dim producerConfig = New Confluent.Kafka.ProducerConfig With
                    {
                        .BootstrapServers = BootstrapServers
                    }

                ' Same protocol mapping as the consumer; an unmatched value leaves the library
                ' default.
                Select Case SecurityProtocol
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.Plaintext
                        producerConfig.SecurityProtocol = Confluent.Kafka.SecurityProtocol.Plaintext
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.SaslPlaintext
                        producerConfig.SecurityProtocol = Confluent.Kafka.SecurityProtocol.SaslPlaintext
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.SaslSsl
                        producerConfig.SecurityProtocol = Confluent.Kafka.SecurityProtocol.SaslSsl
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.Ssl
                        producerConfig.SecurityProtocol = Confluent.Kafka.SecurityProtocol.Ssl
                End Select

                ' Same mechanism mapping as the consumer; it is set whatever the protocol is.
                Select Case SaslMechanism
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.Gssapi
                        producerConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.Gssapi
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.OAuthBearer
                        producerConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.OAuthBearer
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.Plain
                        producerConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.Plain
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha256
                        producerConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.ScramSha256
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha512
                        producerConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.ScramSha512
                End Select

                ' Same credential rule as the consumer: only SASL protocols with Plain or SCRAM
                ' mechanisms get a username or password, and only when non-empty.
                If (SecurityProtocol = ClassFENREVELProperties.KafkaSecurityProtocols.SaslPlaintext OrElse SecurityProtocol = ClassFENREVELProperties.KafkaSecurityProtocols.SaslSsl) Then
                    'only use these if the criteria are met.
                    If (SaslMechanism = ClassFENREVELProperties.KafkaSaslMechanisms.Plain OrElse SaslMechanism = ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha256 OrElse SaslMechanism = ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha512) Then
                        If (SaslUsername <> "") Then
                            producerConfig.SaslUsername = SaslUsername
                        End If

                        If (SaslPassword <> "") Then
                            producerConfig.SaslPassword = SaslPassword
                        End If
                    End If
                End If

                ' Same empty-means-unset rule for SSL settings as on the consumer.
                If (SslCaLocation <> "") Then
                    producerConfig.SslCaLocation = SslCaLocation
                End If

                If (SslCaPem <> "") Then
                    producerConfig.SslCaPem = SslCaPem
                End If

                If (SslCertificateLocation <> "") Then
                    producerConfig.SslCertificateLocation = SslCertificateLocation
                End If

                If (SslCertificatePem <> "") Then
                    producerConfig.SslCertificatePem = SslCertificatePem
                End If

                If (SslKeyLocation <> "") Then
                    producerConfig.SslKeyLocation = SslKeyLocation
                End If

                If (SslKeyPassword <> "") Then
                    producerConfig.SslKeyPassword = SslKeyPassword
                End If

                If (SslKeyPem <> "") Then
                    producerConfig.SslKeyPem = SslKeyPem
                End If

                If (SslKeystoreLocation <> "") Then
                    producerConfig.SslKeystoreLocation = SslKeystoreLocation
                End If

                If (SslKeystorePassword <> "") Then
                    producerConfig.SslKeystorePassword = SslKeystorePassword
                End If

                'producer specific
                Select Case m_Acks
                    ' The configured acks level is set first and may be overridden to All below
                    ' when idempotence is used.
                    Case ClassFENREVELProperties.KafkaAcks.All
                        producerConfig.Acks = Confluent.Kafka.Acks.All
                    Case ClassFENREVELProperties.KafkaAcks.Leader
                        producerConfig.Acks = Confluent.Kafka.Acks.Leader
                    Case ClassFENREVELProperties.KafkaAcks.None
                        producerConfig.Acks = Confluent.Kafka.Acks.None
                End Select


                ' Batching, linger, queue limits and timeouts are copied unchanged from the
                ' channel fields; these values feed into the configuration signature used to
                ' decide whether the producers are rebuilt.
                producerConfig.BatchNumMessages = m_BatchNumMessages
                producerConfig.BatchSize = m_BatchSize
                producerConfig.ClientId = m_ClientId & "-" & m_Name

                ' Compression type is mapped from the program's enum; an unmatched value leaves
                ' the library default.
                Select Case m_CompressionType
                    Case ClassFENREVELProperties.KafkaCompressionTypes.Gzip
                        producerConfig.CompressionType = Confluent.Kafka.CompressionType.Gzip
                    Case ClassFENREVELProperties.KafkaCompressionTypes.Lz4
                        producerConfig.CompressionType = Confluent.Kafka.CompressionType.Lz4
                    Case ClassFENREVELProperties.KafkaCompressionTypes.None
                        producerConfig.CompressionType = Confluent.Kafka.CompressionType.None
                    Case ClassFENREVELProperties.KafkaCompressionTypes.Snappy
                        producerConfig.CompressionType = Confluent.Kafka.CompressionType.Snappy
                    Case ClassFENREVELProperties.KafkaCompressionTypes.Zstd
                        producerConfig.CompressionType = Confluent.Kafka.CompressionType.Zstd
                End Select

                producerConfig.LingerMs = m_LingerMs
                producerConfig.MaxInFlight = m_MaxInFlight
                producerConfig.MessageMaxBytes = m_MessageMaxBytes
                producerConfig.MessageTimeoutMs = m_MessageTimeoutMs
                producerConfig.QueueBufferingMaxKbytes = m_QueueBufferingMaxKbytes
                producerConfig.QueueBufferingMaxMessages = m_QueueBufferingMaxMessages
                producerConfig.RequestTimeoutMs = m_RequestTimeoutMs
                producerConfig.SocketConnectionSetupTimeoutMs = m_SocketConnectionSetupTimeoutMs
                producerConfig.SocketKeepaliveEnable = m_SocketKeepaliveEnable
                producerConfig.SocketTimeoutMs = m_SocketTimeoutMs
                ' The transaction timeout is passed through as configured, alongside the other
                ' producer timeouts.
                producerConfig.TransactionTimeoutMs = m_TransactionTimeoutMs

                ' Idempotence overrides two settings: acks become All, and MaxInFlight is capped
                ' at IdempotentMaxInFlight. For example, a configured 10 against a cap of 5 gives
                ' 5, while 3 stays 3. Otherwise idempotence is explicitly turned off rather than
                ' left to the default.
                If (UseIdempotence() = True) Then
                    'Idempotence requires acks=All
                    producerConfig.EnableIdempotence = True
                    producerConfig.Acks = Confluent.Kafka.Acks.All

                    ' Only lowers the value, never raises it, so a smaller configured MaxInFlight
                    ' is kept.
                    If (m_MaxInFlight > IdempotentMaxInFlight) Then
                        producerConfig.MaxInFlight = IdempotentMaxInFlight
                    End If
                Else
                    ' Set explicitly so the producer configuration, and its signature, state the
                    ' choice rather than leaving it to the library default.
                    producerConfig.EnableIdempotence = False
                End If

                'Admin Client
                Dim adminClientConfig = New Confluent.Kafka.AdminClientConfig With
                {
                    .BootstrapServers = BootstrapServers
                }

                ' The admin client gets the same protocol mapping, so the metadata check below
                ' tests the same connection the producer and consumer will use.
                Select Case SecurityProtocol
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.Plaintext
                        adminClientConfig.SecurityProtocol = Confluent.Kafka.SecurityProtocol.Plaintext
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.SaslPlaintext
                        adminClientConfig.SecurityProtocol = Confluent.Kafka.SecurityProtocol.SaslPlaintext
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.SaslSsl
                        adminClientConfig.SecurityProtocol = Confluent.Kafka.SecurityProtocol.SaslSsl
                    Case ClassFENREVELProperties.KafkaSecurityProtocols.Ssl
                        adminClientConfig.SecurityProtocol = Confluent.Kafka.SecurityProtocol.Ssl
                End Select

                ' Same mechanism mapping as the other two configurations.
                Select Case SaslMechanism
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.Gssapi
                        adminClientConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.Gssapi
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.OAuthBearer
                        adminClientConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.OAuthBearer
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.Plain
                        adminClientConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.Plain
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha256
                        adminClientConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.ScramSha256
                    Case ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha512
                        adminClientConfig.SaslMechanism = Confluent.Kafka.SaslMechanism.ScramSha512
                End Select

                ' Same SASL credential rule as the consumer and producer.
                If (SecurityProtocol = ClassFENREVELProperties.KafkaSecurityProtocols.SaslPlaintext OrElse SecurityProtocol = ClassFENREVELProperties.KafkaSecurityProtocols.SaslSsl) Then
                    'only use these if the criteria are met.
                    If (SaslMechanism = ClassFENREVELProperties.KafkaSaslMechanisms.Plain OrElse SaslMechanism = ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha256 OrElse SaslMechanism = ClassFENREVELProperties.KafkaSaslMechanisms.ScramSha512) Then
                        If (SaslUsername <> "") Then
                            adminClientConfig.SaslUsername = SaslUsername
                        End If

                        If (SaslPassword <> "") Then
                            adminClientConfig.SaslPassword = SaslPassword
                        End If
                    End If
                End If

                ' Same empty-means-unset rule for SSL settings.
                If (SslCaLocation <> "") Then
                    adminClientConfig.SslCaLocation = SslCaLocation
                End If

                If (SslCaPem <> "") Then
                    adminClientConfig.SslCaPem = SslCaPem
                End If

                If (SslCertificateLocation <> "") Then
                    adminClientConfig.SslCertificateLocation = SslCertificateLocation
                End If

                If (SslCertificatePem <> "") Then
                    adminClientConfig.SslCertificatePem = SslCertificatePem
                End If

                If (SslKeyLocation <> "") Then
                    adminClientConfig.SslKeyLocation = SslKeyLocation
                End If

                If (SslKeyPassword <> "") Then
                    adminClientConfig.SslKeyPassword = SslKeyPassword
                End If

                If (SslKeyPem <> "") Then
                    adminClientConfig.SslKeyPem = SslKeyPem
                End If

                If (SslKeystoreLocation <> "") Then
                    adminClientConfig.SslKeystoreLocation = SslKeystoreLocation
                End If

                If (SslKeystorePassword <> "") Then
                    adminClientConfig.SslKeystorePassword = SslKeystorePassword
                End If

                ' The admin client shares the consumer's client id and socket settings.
                adminClientConfig.ClientId = m_ClientId & "-" & m_Name
                adminClientConfig.MaxInFlight = m_MaxInFlight
                adminClientConfig.MessageMaxBytes = m_MessageMaxBytes
                adminClientConfig.SocketConnectionSetupTimeoutMs = m_SocketConnectionSetupTimeoutMs
                adminClientConfig.SocketKeepaliveEnable = m_SocketKeepaliveEnable
                adminClientConfig.SocketTimeoutMs = m_SocketTimeoutMs

                ' Cleared before any build, so the error text reported after a failure describes
                ' only this attempt. An admin-client failure replaces a consumer failure recorded
                ' earlier.
                m_LastClientBuildError = ""

                Try
                    ' Any existing consumer is closed before the new one is built. Errors are
                    ' swallowed so a failed close cannot stop the reconnect. The comm06 latch logs
                    ' "Trying reconnect." once.
                    If Not (m_consumer Is Nothing) Then
                        If (m_SystemErrorKafkaComm06 = True) Then
                            m_SystemErrorKafkaComm06 = False
                            FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Consumer", 1, "Trying reconnect.", False, False, "")
                        End If

                        'Close out what's there already based on any potential other thread executions or otherwise.
                        CloseConsumer()
                    End If
                Catch ex As Exception
                    'swallow everything 
                End Try

                Try
                    ' Keys are strings and values are byte arrays. If Build throws, the assignment
                    ' does not happen and only the message is recorded, so the admin and producer
                    ' steps still run.
                    m_consumer = New ConsumerBuilder(Of String, Byte())(Config).SetLogHandler(AddressOf ConsumerOnLog).SetErrorHandler(AddressOf Consumer_ErrorHandler).Build()

                Catch ex As Exception
                    m_LastClientBuildError = "Consumer: " & ex.Message
                End Try

                Try
                    'clear last actions in case client is being re-built since the channel didn't cause it.
                    SyncLock (m_TopicsChecked)
                        ' Topic check and failed-creation records are cleared under their own
                        ' locks, so every topic is checked and created again through the new admin
                        ' client.
                        m_TopicsChecked.Clear()
                    End SyncLock

                    SyncLock (m_TopicsFailedCreation)
                        m_TopicsFailedCreation.Clear()
                    End SyncLock

                    Try
                        If Not (m_adminClient Is Nothing) Then
                            ' The old admin client is disposed and set to Nothing first. If the
                            ' Build below throws, m_adminClient stays Nothing, and that is what
                            ' triggers the admin-client exception further down.
                            m_adminClient.Dispose()
                            m_adminClient = Nothing
                        End If

                    Catch

                    End Try

                    'Create a new client with the configuration.
                    m_adminClient = New AdminClientBuilder(adminClientConfig).SetLogHandler(AddressOf AdminClientOnLog).SetErrorHandler(AddressOf AdminClientOnError).Build()

                Catch ex As Exception
                    ' An admin-client build failure is recorded but not rethrown here; it surfaces
                    ' through the Nothing check before the metadata request.
                    m_LastClientBuildError = "AdminClient: " & ex.Message
                End Try

                ' The producers are rebuilt only when needed. They are kept when none is marked
                ' fatal, both producers exist, and the signature of the new producerConfig matches
                ' the stored one.
                Dim producerConfigSignature As String = BuildProducerConfigSignature(producerConfig)
                Dim producerNeedsRebuild As Boolean = True

                ' All four conditions must hold for reuse. A fatal producer error or a missing
                ' producer forces a rebuild even when the settings are unchanged.
                If (m_ProducerFatal = False AndAlso Not m_producer Is Nothing AndAlso Not m_producerBytes Is Nothing AndAlso producerConfigSignature = m_ProducerConfigSignature) Then
                    producerNeedsRebuild = False
                End If

                If (producerNeedsRebuild = True) Then
                    'dispose the old producers before rebuilding them.
                    Try
                        ' Each producer gets up to five seconds to deliver queued messages before
                        ' disposal. Flush errors are ignored so disposal still happens.
                        If Not (m_producer Is Nothing) Then
                            If (m_SystemErrorKafkaComm05 = True) Then
                                m_SystemErrorKafkaComm05 = False
                                FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Producer", 1, "Trying reconnect.", False, False, "")
                            End If

                            Try
                                m_producer.Flush(TimeSpan.FromSeconds(5))
                            Catch
                            End Try

                            m_producer.Dispose()
                        End If

                    Catch ex As Exception
                    End Try

                    ' Set to Nothing even if Dispose threw, so no later code uses a half-disposed
                    ' producer.
                    m_producer = Nothing

                    Try
                        If Not (m_producerBytes Is Nothing) Then
                            Try
                                m_producerBytes.Flush(TimeSpan.FromSeconds(5))
                            Catch
                            End Try

                            m_producerBytes.Dispose()
                        End If

                    Catch ex As Exception
                    End Try

                    m_producerBytes = Nothing
                    Try
                        ' Runs only after both producers are gone, so requeued sends cannot go to
                        ' the old producers. Its errors are ignored so the rebuild continues.
                        RequeueInFlightSends()

                    Catch ex As Exception
                    End Try

                    ' Clearing the signature before the build means that if a build below throws,
                    ' the next call sees a mismatch and rebuilds again. The fatal flag is reset
                    ' for the new producers.
                    m_ProducerConfigSignature = ""
                    m_ProducerFatal = False
                End If

                Try
                    ' An empty screened list is turned into an exception, so it goes through the
                    ' same failover, bad-quality and logging path as a broker failure. After a
                    ' rebuild-path disposal the producers are then left as Nothing.
                    If (BootstrapServers = "") Then
                        Throw New InvalidOperationException("No usable Bootstrap Servers address.")
                    End If

                    If (producerNeedsRebuild = True) Then
                        ' The string-value producer and the byte-array producer share one
                        ' producerConfig, so they always agree on brokers, security and
                        ' idempotence.
                        m_producer = New ProducerBuilder(Of String, String)(producerConfig).SetLogHandler(AddressOf ProducerOnLog).SetErrorHandler(AddressOf Producer_ErrorHandler).Build()

                        Try
                            If Not (m_producerBytes Is Nothing) Then
                                m_producerBytes.Dispose()
                            End If

                        Catch
                        End Try

                        ' The byte-array producer sends its log lines to CaptureKafkaLog and
                        ' passes Nothing as the sender to the shared producer error handler.
                        m_producerBytes = New ProducerBuilder(Of String, Byte())(producerConfig).SetLogHandler(Sub(p, m) CaptureKafkaLog(m)).SetErrorHandler(Sub(p, e) Producer_ErrorHandler(Nothing, e)).Build()

                        ' Stored only after both builds succeed, so a partial build leaves the
                        ' signature empty and forces a rebuild next time.
                        m_ProducerConfigSignature = producerConfigSignature
                    End If

                    ' Without an admin client the metadata check cannot run, so this is a connect
                    ' failure. Any recorded build error text is appended on a new line.
                    If (m_adminClient Is Nothing) Then
                        Throw New Exception("Kafka admin client could not be created; broker connectivity could not be verified." & If(m_LastClientBuildError <> "", ControlChars.NewLine & m_LastClientBuildError, ""))
                    End If

                    'Verify broker connectivity and credentials with a metadata request.
                    'Failure here leaves the channel not-connected and retried.
                    Dim metadataTimeoutMs As Integer = Math.Min(CONNECT_VERIFY_TIMEOUT_MS, m_SocketConnectionSetupTimeoutMs)

                    ' The wait is the smaller of CONNECT_VERIFY_TIMEOUT_MS and the socket setup
                    ' timeout, but never below 500 ms. For example, a socket setup timeout of 300
                    ' gives 500, and a large socket timeout gives the constant.
                    If (metadataTimeoutMs < 500) Then
                        metadataTimeoutMs = 500
                    End If

                    ' The returned metadata is not used; the call only proves that the brokers are
                    ' reachable and the credentials are accepted. Any exception goes to the Catch
                    ' below.
                    m_adminClient.GetMetadata(TimeSpan.FromMilliseconds(metadataTimeoutMs))

                    ' This is the only place the channel is marked connected, and it happens only
                    ' after metadata has come back.
                    m_ClientConnected = True

                    'Once we have metadata back, we are connected and we can clear any failures we might have had so that the next time there is a failure, we will allow logging the first failure again.
                    m_FirstSendFailureUtc = Date.MinValue
                    ' The send-failure records are cleared under their own lock, so the next send
                    ' failure is treated as a first failure and logged again.
                    SyncLock (m_SendFailureReported)
                        m_SendFailureReported.Clear()
                    End SyncLock
                    ' Clearing the last logged failure text lets the next connect failure be
                    ' logged even if its text matches the previous one.
                    m_LastConnectFailureLogged = ""

                    'connected again: open the recovery window.
                    BeginRecovery()

                    'log system error for adminclient
                    If (m_SystemErrorKafkaComm08 = True) Then
                        ' The comm08 latch reports that the admin client is available once after
                        ' it had been flagged.
                        m_SystemErrorKafkaComm08 = False
                        FENREVELLogs.LogSystemError(0, False, "Kafka", m_Name, "Topic Creation", 1, "Admin client is available.", False, False, "")
                    End If

                    ' Clears the connect-failure latch and its disconnect marker and logs the
                    ' recovery, which re-arms first-failure logging for a later failure.
                    If (m_SystemErrorKafkaComm03 = True) Then
                        m_SystemErrorKafkaComm03 = False
                        m_SystemError003IsDisconnect = False
                        FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Kafka Client Connected", False, False, "")
                    End If

                    If (FENREVELLogs.m_LogTransactionsKafka = True) Then
                        FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " Connected")
                    End If

                    ' The pending tag-delegate setup runs once, on the first successful connect
                    ' after it was requested. The flag is cleared before the call so the setup is
                    ' not started twice.
                    If (RunSetupTagDelegatesInGroupAsync = True) Then
                        RunSetupTagDelegatesInGroupAsync = False
                        SetupTagDelegatesInGroupAsync()
                    End If

                Catch ex As Exception
                    ' Same site-switch rule as for a condemned schema site: a forced failover
                    ' wins, otherwise the settings toggle when FailoverAllowed is True, and
                    ' nothing changes while a restart is pending.
                    If (m_NeedsRestart = False) Then
                        If (m_ForceFailover = True AndAlso m_EnableFailover = True) Then
                            'm_ForceFailover gets set back to FALSE when the failover event has been 
                            'successfully executed.
                            m_UseFailoverSettings = True
                        ElseIf (FailoverAllowed = True) Then
                            'only flip-flop if failover is allowed (m_AllowFailover = true) and the failover
                            'settings are present (and validated)
                            m_UseFailoverSettings = Not m_UseFailoverSettings
                        End If
                    End If

                    ' Every connect failure requests a restart and marks the channel disconnected,
                    ' even when no site switch happened.
                    m_NeedsRestart = True
                    m_ClientConnected = False

                    ' Items are marked bad quality so stale values are not presented as current
                    ' while disconnected.
                    SetAllAsBadQuality()

                    ' Decode any certificate-level cause before logging, then
                    ' report every connect failure once per distinct detail.
                    Dim DecodedConnectFailure As String = CertInspector.DecodeException(ex)
                    ' The detail joins the exception message, any certificate-level cause from
                    ' CertInspector, and BuildConnectFailureDetail. A changed cause therefore
                    ' produces a different text that can be logged again.
                    Dim ConnectFailureDetail As String = "Kafka Client Connection Failed" & ControlChars.NewLine & ex.Message & If(DecodedConnectFailure <> "", ControlChars.NewLine & DecodedConnectFailure, "") & BuildConnectFailureDetail()
                    ' The first failure after the latch was cleared is always logged.
                    Dim LogConnectFailure As Boolean = (m_SystemErrorKafkaComm03 = False)

                    ' Once latched, a failure is logged again only when the current 003 error is
                    ' not a disconnect, the text differs from the last one logged, and
                    ' CONNECT_FAILURE_RELOG_SECONDS have passed since then. An identical failure
                    ' on every retry is logged once; a new text inside the window is suppressed.
                    If (LogConnectFailure = False AndAlso m_SystemError003IsDisconnect = False AndAlso ConnectFailureDetail <> m_LastConnectFailureLogged AndAlso Date.UtcNow > m_LastConnectFailureLogTime.AddSeconds(CONNECT_FAILURE_RELOG_SECONDS)) Then
                        LogConnectFailure = True
                    End If

                    If (LogConnectFailure = True) Then
                        ' Sets the latch, the logged text and the time together, so the repeat
                        ' checks above compare against this entry.
                        m_SystemErrorKafkaComm03 = True
                        m_SystemError003IsDisconnect = False
                        m_LastConnectFailureLogged = ConnectFailureDetail
                        m_LastConnectFailureLogTime = Date.UtcNow

                        ' Logged with a stack frame and the error-state argument True, unlike the
                        ' recovery messages, which pass False.
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 003", 3, ConnectFailureDetail, False, False, "", New StackFrame(0, True))

                        ' The transaction log also receives the full detail text when transaction
                        ' logging is on.
                        If (FENREVELLogs.m_LogTransactionsKafka = True) Then
                            FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " Connection Failed" & ControlChars.NewLine & ConnectFailureDetail)
                        End If
                    End If
                End Try

                ' Runs only when the metadata check succeeded in the Try above.
                If (m_ClientConnected = True) Then
                    If (FENREVELLogs.m_LogTransactionsKafka = True) Then
                        FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " Connected")
                    End If

                    ' Checks the same latch as inside the Try, so the recovery message is written
                    ' at most once per failure.
                    If (m_SystemErrorKafkaComm03 = True) Then
                        m_SystemErrorKafkaComm03 = False
                        m_SystemError003IsDisconnect = False
                        FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Kafka Client Connected", False, False, "")
                    End If

                    ' Reports the registered schema id and its site only when an id greater than
                    ' zero has been registered.
                    If (FENREVELLogs.m_LogTransactionsKafka = True AndAlso m_RegisteredSchemaId > 0) Then
                        FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " Publishing AVRO with schema ID " & m_RegisteredSchemaId.ToString() & " from " & SiteRegistryLabel())
                    End If
                End If

            End If

            ' This latch tracks only exceptions that reach the outer Catch. Connect failures
            ' handled by the inner Try still arrive here and clear it.
            If (m_SystemErrorKafkaComm02 = True) Then
                m_SystemErrorKafkaComm02 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "KafkaChannel: Connect: OK", False, False, "")
            End If

        Catch ex As Exception
            ' Logs an unexpected exception once until a later call gets past this point without
            ' throwing.
            If (m_SystemErrorKafkaComm02 = False) Then
                m_SystemErrorKafkaComm02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 002", 2, "KafkaChannel: Connect: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If

        End Try
    End Function

#End Region

End Class
