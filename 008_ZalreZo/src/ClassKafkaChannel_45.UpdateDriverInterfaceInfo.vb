' Applies a new configuration array to a Kafka driver channel and rebuilds its table of subscribed
' addresses. UpdateDriverInterfaceInfo snapshots the connection, security, producer, failover and
' schema-registry settings, overwrites the fields from fixed positions in an object array, then
' compares old and new values to set m_DriverInterfaceParameterHasChanged; a change in registry
' connection settings also flushes the consumer schema cache. TagConfigChange rebuilds PollingList
' under its lock from per-tag rows, grouping tag objects by address under one rate key. Both
' methods clear a shutdown state so the channel can connect again, and both latch an error flag so
' a failure and the recovery after it are each logged once.
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Collections.Concurrent
Imports Avro
Imports Avro.Generic
Imports Confluent.Kafka
Imports Confluent.Kafka.Admin
Imports Confluent.SchemaRegistry

Partial Public Class ClassKafkaChannel_45
    Implements IDriverChannel

    ''' <summary>
    ''' Positions in DriverInterfaceInfo are fixed, so element order is the contract with the
    ''' caller. A failed cast or an index past the end jumps to the Catch block. Fields assigned
    ''' before the failure keep their new values, and the change flag is forced there.
    ''' </summary>
    Friend Sub UpdateDriverInterfaceInfo(ByVal DriverInterfaceInfo() As Object) Implements IDriverChannel.UpdateDriverInterfaceInfo
        Try
            ' These snapshots are taken before any field is overwritten, which is what lets the
            ' comparisons after the assignments tell a real change from a resend of the same
            ' values.
            Dim SaveDriver As DriverTypes = m_Driver
            Dim SaveEnableFailover As Boolean = m_EnableFailover
            Dim SaveBootstrapServers As String = m_BootstrapServers
            Dim SaveSecurityProtocol As ClassFENREVELProperties.KafkaSecurityProtocols = m_SecurityProtocol
            Dim SaveSaslMechanism As ClassFENREVELProperties.KafkaSaslMechanisms = m_SaslMechanism
            Dim SaveSaslUsername As String = m_SaslUsername
            Dim SaveSaslPassword As String = m_SaslPassword
            Dim SaveSslCaLocation As String = m_SslCaLocation
            Dim SaveSslCaPem As String = m_SslCaPem
            Dim SaveAcks As ClassFENREVELProperties.KafkaAcks = m_Acks
            Dim SaveBatchNumMessages As Integer = m_BatchNumMessages
            Dim SaveBatchSize As Integer = m_BatchSize
            Dim SaveClientId As String = m_ClientId
            Dim SaveCompressionType As ClassFENREVELProperties.KafkaCompressionTypes = m_CompressionType
            Dim SaveLingerMs As Double = m_LingerMs
            Dim SaveMaxInFlight As Integer = m_MaxInFlight
            Dim SaveMessageMaxBytes As Integer = m_MessageMaxBytes
            Dim SaveMessageTimeoutMs As Integer = m_MessageTimeoutMs
            Dim SaveQueueBufferingMaxKbytes As Integer = m_QueueBufferingMaxKbytes
            Dim SaveQueueBufferingMaxMessages As Integer = m_QueueBufferingMaxMessages
            Dim SaveRequestTimeoutMs As Integer = m_RequestTimeoutMs
            Dim SaveSocketConnectionSetupTimeoutMs As Integer = m_SocketConnectionSetupTimeoutMs
            Dim SaveSocketKeepaliveEnable As Boolean = m_SocketKeepaliveEnable
            Dim SaveSocketTimeoutMs As Integer = m_SocketTimeoutMs
            Dim SaveSslCertificateLocation As String = m_SslCertificateLocation
            Dim SaveSslCertificatePem As String = m_SslCertificatePem
            Dim SaveSslKeyLocation As String = m_SslKeyLocation
            Dim SaveSslKeyPassword As String = m_SslKeyPassword
            Dim SaveSslKeyPem As String = m_SslKeyPem
            Dim SaveSslKeystoreLocation As String = m_SslKeystoreLocation
            Dim SaveSslKeystorePassword As String = m_SslKeystorePassword
            Dim SaveTransactionTimeoutMs As Integer = m_TransactionTimeoutMs
            'Failover
            Dim SaveFailover_BootstrapServers As String = m_Failover_BootstrapServers
            Dim SaveFailover_SecurityProtocol As ClassFENREVELProperties.KafkaSecurityProtocols = m_Failover_SecurityProtocol
            Dim SaveFailover_SaslMechanism As ClassFENREVELProperties.KafkaSaslMechanisms = m_Failover_SaslMechanism
            Dim SaveFailover_SaslUsername As String = m_Failover_SaslUsername
            Dim SaveFailover_SaslPassword As String = m_Failover_SaslPassword
            Dim SaveFailover_SslCaLocation As String = m_Failover_SslCaLocation
            Dim SaveFailover_SslCaPem As String = m_Failover_SslCaPem
            Dim SaveFailover_SslCertificateLocation As String = m_Failover_SslCertificateLocation
            Dim SaveFailover_SslCertificatePem As String = m_Failover_SslCertificatePem
            Dim SaveFailover_SslKeyLocation As String = m_Failover_SslKeyLocation
            Dim SaveFailover_SslKeyPassword As String = m_Failover_SslKeyPassword
            Dim SaveFailover_SslKeyPem As String = m_Failover_SslKeyPem
            Dim SaveFailover_SslKeystoreLocation As String = m_Failover_SslKeystoreLocation
            Dim SaveFailover_SslKeystorePassword As String = m_Failover_SslKeystorePassword
            ' Of this topic and queue group, only LastInFirstOut is compared later, and a change
            ' there resets store-and-forward rather than setting the connection change flag.
            Dim SaveAutomaticallyCreateTopics As Boolean = m_AutomaticallyCreateTopics
            Dim SaveReplicationFactor As Short = m_ReplicationFactor
            Dim SaveNumberPartitions As Integer = m_NumberPartitions
            Dim SaveLastInFirstOut As Boolean = m_LastInFirstOut

            ' The schema registry and output format fields are overwritten only when the incoming
            ' array is long enough, so with a short array these snapshots compare equal to the
            ' kept values.
            Dim SaveEnableSchemaRegistry As Boolean = m_EnableSchemaRegistry
            Dim SaveSchemaRegistryUrl As String = m_SchemaRegistryUrl
            Dim SaveSchemaRegistryUsername As String = m_SchemaRegistryUsername
            Dim SaveSchemaRegistryApiKey As String = m_SchemaRegistryApiKey
            Dim SaveSchemaSubjectName As String = m_SchemaSubjectName
            Dim SaveFailoverSchemaRegistryUrl As String = m_Failover_SchemaRegistryUrl
            Dim SaveFailoverSchemaRegistryUsername As String = m_Failover_SchemaRegistryUsername
            Dim SaveFailoverSchemaRegistryApiKey As String = m_Failover_SchemaRegistryApiKey
            Dim SaveSimulate As Boolean = m_Simulate
            Dim SaveOutputFormat As ClassFENREVELProperties.KafkaOutputFormats = m_OutputFormat
            Dim SaveAvroSchema As String = m_AvroSchema
            Dim SaveDefaultFormatSchema As String = m_DefaultFormatSchema
            Dim SaveDefaultFormatSchemaError As String = m_DefaultFormatSchemaError

            Dim SavePublishTopicID As String = m_PublishTopicID
            Dim SavePublishAllTagsAsOneTopic As Boolean = m_PublishAllTagsAsOneTopic

            ' Transaction logging happens only while the Kafka transaction log switch is on.
            If FENREVELLogs.m_LogTransactionsKafka Then
                FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo")
            End If
            ' Indexes 2 through 54 are read without any length check, so the array needs at least
            ' 55 elements or the out-of-range error lands in the Catch block. These first few
            ' fields take the Object elements by implicit conversion rather than an explicit
            ' CType.
            m_Driver = DriverInterfaceInfo(2)
            m_Simulate = DriverInterfaceInfo(3)
            m_EnableFailover = DriverInterfaceInfo(4)
            m_CheckToReturnToOnlineRate = DriverInterfaceInfo(5)
            m_EnableStoreAndForward = DriverInterfaceInfo(6)
            ' The primary and failover server lists are both stored after passing through
            ' NormalizeBootstrapServers, so the later comparison is between normalized text.
            m_BootstrapServers = KafkaBootstrapServers.NormalizeBootstrapServers(CType(DriverInterfaceInfo(7), String))
            m_SecurityProtocol = CType(DriverInterfaceInfo(8), ClassFENREVELProperties.KafkaSecurityProtocols)
            m_SaslMechanism = CType(DriverInterfaceInfo(9), ClassFENREVELProperties.KafkaSaslMechanisms)
            m_SaslUsername = CType(DriverInterfaceInfo(10), String)
            m_SaslPassword = CType(DriverInterfaceInfo(11), String)
            m_SslCaLocation = CType(DriverInterfaceInfo(12), String)
            m_SslCaPem = CType(DriverInterfaceInfo(13), String)
            m_Acks = CType(DriverInterfaceInfo(14), ClassFENREVELProperties.KafkaAcks)
            m_BatchNumMessages = CType(DriverInterfaceInfo(15), Integer)
            m_BatchSize = CType(DriverInterfaceInfo(16), Integer)
            m_ClientId = CType(DriverInterfaceInfo(17), String)
            m_CompressionType = CType(DriverInterfaceInfo(18), ClassFENREVELProperties.KafkaCompressionTypes)
            ' Linger time is kept as a Double, and the later change test compares it exactly.
            m_LingerMs = CType(DriverInterfaceInfo(19), Double)
            m_MaxInFlight = CType(DriverInterfaceInfo(20), Integer)
            m_MessageMaxBytes = CType(DriverInterfaceInfo(21), Integer)
            m_MessageTimeoutMs = CType(DriverInterfaceInfo(22), Integer)
            m_QueueBufferingMaxKbytes = CType(DriverInterfaceInfo(23), Integer)
            m_QueueBufferingMaxMessages = CType(DriverInterfaceInfo(24), Integer)
            m_RequestTimeoutMs = CType(DriverInterfaceInfo(25), Integer)
            m_SocketConnectionSetupTimeoutMs = CType(DriverInterfaceInfo(26), Integer)
            m_SocketKeepaliveEnable = CType(DriverInterfaceInfo(27), Boolean)
            m_SocketTimeoutMs = CType(DriverInterfaceInfo(28), Integer)
            m_SslCertificateLocation = CType(DriverInterfaceInfo(29), String)
            m_SslCertificatePem = CType(DriverInterfaceInfo(30), String)
            m_SslKeyLocation = CType(DriverInterfaceInfo(31), String)
            m_SslKeyPassword = CType(DriverInterfaceInfo(32), String)
            m_SslKeyPem = CType(DriverInterfaceInfo(33), String)
            m_SslKeystoreLocation = CType(DriverInterfaceInfo(34), String)

            ' The last primary SSL field is followed by the transaction timeout at index 36, and
            ' the failover block begins at index 37.
            m_SslKeystorePassword = CType(DriverInterfaceInfo(35), String)
            m_TransactionTimeoutMs = CType(DriverInterfaceInfo(36), Integer)
            'Fail over 
            m_Failover_BootstrapServers = KafkaBootstrapServers.NormalizeBootstrapServers(CType(DriverInterfaceInfo(37), String))
            m_Failover_SecurityProtocol = CType(DriverInterfaceInfo(38), ClassFENREVELProperties.KafkaSecurityProtocols)
            m_Failover_SaslMechanism = CType(DriverInterfaceInfo(39), ClassFENREVELProperties.KafkaSaslMechanisms)
            m_Failover_SaslUsername = CType(DriverInterfaceInfo(40), String)
            m_Failover_SaslPassword = CType(DriverInterfaceInfo(41), String)
            m_Failover_SslCaLocation = CType(DriverInterfaceInfo(42), String)
            m_Failover_SslCaPem = CType(DriverInterfaceInfo(43), String)
            m_Failover_SslCertificateLocation = CType(DriverInterfaceInfo(44), String)
            m_Failover_SslCertificatePem = CType(DriverInterfaceInfo(45), String)
            m_Failover_SslKeyLocation = CType(DriverInterfaceInfo(46), String)
            m_Failover_SslKeyPassword = CType(DriverInterfaceInfo(47), String)
            m_Failover_SslKeyPem = CType(DriverInterfaceInfo(48), String)
            m_Failover_SslKeystoreLocation = CType(DriverInterfaceInfo(49), String)
            m_Failover_SslKeystorePassword = CType(DriverInterfaceInfo(50), String)

            ' Replication factor is narrowed to Short here, so a value outside the Short range
            ' throws and goes to the Catch block.
            m_AutomaticallyCreateTopics = CType(DriverInterfaceInfo(51), Boolean)
            m_ReplicationFactor = CType(DriverInterfaceInfo(52), Short)
            m_NumberPartitions = CType(DriverInterfaceInfo(53), Integer)
            m_LastInFirstOut = CType(DriverInterfaceInfo(54), Boolean)
            ' Each optional tail block is read only when the array is longer than its guard, so
            ' shorter arrays leave those fields at their previous values. For example, a
            ' 64-element array (indexes 0 to 63) passes Length > 63 and reads 58 through 63, then
            ' fails Length > 64, so the subject name is kept.
            If DriverInterfaceInfo.Length > 63 Then
                m_EnableSchemaRegistry = CType(DriverInterfaceInfo(58), Boolean)
                m_SchemaRegistryUrl = CType(DriverInterfaceInfo(59), String)
                m_SchemaRegistryUsername = CType(DriverInterfaceInfo(60), String)
                m_SchemaRegistryApiKey = CType(DriverInterfaceInfo(61), String)
                m_OutputFormat = CType(DriverInterfaceInfo(62), ClassFENREVELProperties.KafkaOutputFormats)
                m_AvroSchema = CType(DriverInterfaceInfo(63), String)
            End If
            If DriverInterfaceInfo.Length > 64 Then
                m_SchemaSubjectName = CType(DriverInterfaceInfo(64), String)
            End If

            ' The publish topic ID at index 66 needs at least 67 elements.
            If DriverInterfaceInfo.Length > 66 Then
                m_PublishTopicID = CType(DriverInterfaceInfo(66), String)
            End If
            'Failover schema registry
            If DriverInterfaceInfo.Length > 69 Then
                ' These three failover registry values at 67 to 69 are read only when the array
                ' has at least 70 elements.
                m_Failover_SchemaRegistryUrl = CType(DriverInterfaceInfo(67), String)
                m_Failover_SchemaRegistryUsername = CType(DriverInterfaceInfo(68), String)
                m_Failover_SchemaRegistryApiKey = CType(DriverInterfaceInfo(69), String)
            End If
            If DriverInterfaceInfo.Length > 70 Then
                ' m_ForceAvroBinary has no snapshot, so a change here does not by itself set the
                ' change flag.
                m_ForceAvroBinary = CType(DriverInterfaceInfo(70), Boolean)
            End If
            If DriverInterfaceInfo.Length > 72 Then
                ' Appending an empty string turns a Nothing element into "", so these stored
                ' fields are never Nothing after this block runs.
                m_DefaultFormatSchema = CType(DriverInterfaceInfo(71), String) & ""
                m_DefaultFormatSchemaError = CType(DriverInterfaceInfo(72), String) & ""
            End If
            If DriverInterfaceInfo.Length > 73 Then
                m_PublishAllTagsAsOneTopic = CType(DriverInterfaceInfo(73), Boolean)
            End If

            ' Any difference between a snapshot and its new value sets the flag. Nothing in this
            ' method clears it, so a change pending from an earlier call survives an identical
            ' resend. String comparisons follow VB rules, where Nothing and an empty string are
            ' equal.
            If SaveDriver <> m_Driver Then m_DriverInterfaceParameterHasChanged = True
            If SaveEnableFailover <> m_EnableFailover Then m_DriverInterfaceParameterHasChanged = True

            If SaveBootstrapServers <> m_BootstrapServers Then m_DriverInterfaceParameterHasChanged = True
            If SaveSecurityProtocol <> m_SecurityProtocol Then m_DriverInterfaceParameterHasChanged = True
            If SaveSaslMechanism <> m_SaslMechanism Then m_DriverInterfaceParameterHasChanged = True
            If SaveSaslUsername <> m_SaslUsername Then m_DriverInterfaceParameterHasChanged = True
            If SaveSaslPassword <> m_SaslPassword Then m_DriverInterfaceParameterHasChanged = True
            If SaveSslCaLocation <> m_SslCaLocation Then m_DriverInterfaceParameterHasChanged = True
            If SaveSslCaPem <> m_SslCaPem Then m_DriverInterfaceParameterHasChanged = True
            If SaveAcks <> m_Acks Then m_DriverInterfaceParameterHasChanged = True
            If SaveBatchNumMessages <> m_BatchNumMessages Then m_DriverInterfaceParameterHasChanged = True
            If SaveBatchSize <> m_BatchSize Then m_DriverInterfaceParameterHasChanged = True
            If SaveClientId <> m_ClientId Then m_DriverInterfaceParameterHasChanged = True
            If SaveCompressionType <> m_CompressionType Then m_DriverInterfaceParameterHasChanged = True
            If SaveLingerMs <> m_LingerMs Then m_DriverInterfaceParameterHasChanged = True
            If SaveMaxInFlight <> m_MaxInFlight Then m_DriverInterfaceParameterHasChanged = True
            If SaveMessageMaxBytes <> m_MessageMaxBytes Then m_DriverInterfaceParameterHasChanged = True
            If SaveMessageTimeoutMs <> m_MessageTimeoutMs Then m_DriverInterfaceParameterHasChanged = True
            If SaveQueueBufferingMaxKbytes <> m_QueueBufferingMaxKbytes Then m_DriverInterfaceParameterHasChanged = True
            If SaveQueueBufferingMaxMessages <> m_QueueBufferingMaxMessages Then m_DriverInterfaceParameterHasChanged = True
            If SaveRequestTimeoutMs <> m_RequestTimeoutMs Then m_DriverInterfaceParameterHasChanged = True
            If SaveSocketConnectionSetupTimeoutMs <> m_SocketConnectionSetupTimeoutMs Then m_DriverInterfaceParameterHasChanged = True
            If SaveSocketKeepaliveEnable <> m_SocketKeepaliveEnable Then m_DriverInterfaceParameterHasChanged = True
            If SaveSocketTimeoutMs <> m_SocketTimeoutMs Then m_DriverInterfaceParameterHasChanged = True
            If SaveSslCertificateLocation <> m_SslCertificateLocation Then m_DriverInterfaceParameterHasChanged = True
            If SaveSslCertificatePem <> m_SslCertificatePem Then m_DriverInterfaceParameterHasChanged = True
            If SaveSslKeyLocation <> m_SslKeyLocation Then m_DriverInterfaceParameterHasChanged = True
            If SaveSslKeyPassword <> m_SslKeyPassword Then m_DriverInterfaceParameterHasChanged = True
            If SaveSslKeyPem <> m_SslKeyPem Then m_DriverInterfaceParameterHasChanged = True
            If SaveSslKeystoreLocation <> m_SslKeystoreLocation Then m_DriverInterfaceParameterHasChanged = True
            If SaveSslKeystorePassword <> m_SslKeystorePassword Then m_DriverInterfaceParameterHasChanged = True
            If SaveTransactionTimeoutMs <> m_TransactionTimeoutMs Then m_DriverInterfaceParameterHasChanged = True
            'Failover
            If SaveFailover_BootstrapServers <> m_Failover_BootstrapServers Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SecurityProtocol <> m_Failover_SecurityProtocol Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SaslMechanism <> m_Failover_SaslMechanism Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SaslUsername <> m_Failover_SaslUsername Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SaslPassword <> m_Failover_SaslPassword Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SslCaLocation <> m_Failover_SslCaLocation Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SslCaPem <> m_Failover_SslCaPem Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SslCertificateLocation <> m_Failover_SslCertificateLocation Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SslCertificatePem <> m_Failover_SslCertificatePem Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SslKeyLocation <> m_Failover_SslKeyLocation Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SslKeyPassword <> m_Failover_SslKeyPassword Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SslKeyPem <> m_Failover_SslKeyPem Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SslKeystoreLocation <> m_Failover_SslKeystoreLocation Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailover_SslKeystorePassword <> m_Failover_SslKeystorePassword Then m_DriverInterfaceParameterHasChanged = True
            ' A change in queue order only marks store-and-forward for reset; on its own it leaves
            ' the connection change flag untouched.
            If SaveLastInFirstOut <> m_LastInFirstOut Then m_ResetStoreAndForward = True
            ' A change in any registry connection setting, primary or failover, also flushes the
            ' consumer schema cache. A change in the subject name below only sets the flag.
            If SaveEnableSchemaRegistry <> m_EnableSchemaRegistry Then
                m_DriverInterfaceParameterHasChanged = True
                FlushConsumerSchemaCache()
            End If
            If SaveSchemaRegistryUrl <> m_SchemaRegistryUrl Then
                m_DriverInterfaceParameterHasChanged = True
                FlushConsumerSchemaCache()
            End If
            If SaveSchemaRegistryUsername <> m_SchemaRegistryUsername Then
                m_DriverInterfaceParameterHasChanged = True
                FlushConsumerSchemaCache()
            End If
            If SaveSchemaRegistryApiKey <> m_SchemaRegistryApiKey Then
                m_DriverInterfaceParameterHasChanged = True
                FlushConsumerSchemaCache()
            End If
            If SaveSchemaSubjectName <> m_SchemaSubjectName Then m_DriverInterfaceParameterHasChanged = True
            If SaveFailoverSchemaRegistryUrl <> m_Failover_SchemaRegistryUrl Then
                m_DriverInterfaceParameterHasChanged = True
                FlushConsumerSchemaCache()
            End If
            If SaveFailoverSchemaRegistryUsername <> m_Failover_SchemaRegistryUsername Then
                m_DriverInterfaceParameterHasChanged = True
                FlushConsumerSchemaCache()
            End If
            If SaveFailoverSchemaRegistryApiKey <> m_Failover_SchemaRegistryApiKey Then
                m_DriverInterfaceParameterHasChanged = True
                FlushConsumerSchemaCache()
            End If
            ' Switching simulation on or off also clears the connection state, so the next connect
            ' starts over instead of treating the old session as ready.
            If SaveSimulate <> m_Simulate Then
                m_DriverInterfaceParameterHasChanged = True
                'reset old connection
                m_ConnectAttempted = False
                m_CommStatusReady = False
            End If
            If SaveOutputFormat <> m_OutputFormat Then m_DriverInterfaceParameterHasChanged = True
            If SaveAvroSchema <> m_AvroSchema Then m_DriverInterfaceParameterHasChanged = True
            ' Both default format strings are tested together, and a difference in either sets the
            ' flag.
            If SaveDefaultFormatSchema <> m_DefaultFormatSchema OrElse SaveDefaultFormatSchemaError <> m_DefaultFormatSchemaError Then m_DriverInterfaceParameterHasChanged = True
            If SavePublishTopicID <> m_PublishTopicID Then m_DriverInterfaceParameterHasChanged = True
            If SavePublishAllTagsAsOneTopic <> m_PublishAllTagsAsOneTopic Then m_DriverInterfaceParameterHasChanged = True

            ' Setting both reconnect timestamps a century back makes any interval measured from
            ' them already very large. The failover state returns to FirstConnect on every
            ' successful call, whether or not a setting changed.
            m_LastReconnectTime = Date.UtcNow.AddYears(-100)
            m_LastFailoverReconnectTime = m_LastReconnectTime
            m_LastFailoverMode = FailOverState.FirstConnect
            ' After a shutdown, all lifecycle flags are cleared and the change flag is forced, so
            ' the channel is rebuilt even when every setting matches.
            If m_HasBeenShutdown Then
                m_HasBeenShutdown = False
                m_ConnectAttempted = False
                m_CommStatusReady = False
                m_ShuttingDown = False
                m_PendingDisconnect = False
                m_DriverInterfaceParameterHasChanged = True
            End If
            ' Records that configuration has arrived at least once. TagConfigChange checks this
            ' before it forces a rebuild after a shutdown.
            m_DriverInterfaceParameterHaveBeenSetOnce = True
            ' m_SystemErrorKafkaConfig01 latches the error state: the exception is logged only on
            ' the first failing call, and the OK message only on the first success after a
            ' failure.
            If m_SystemErrorKafkaConfig01 Then
                m_SystemErrorKafkaConfig01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "KafkaChannel: UpdateDriverInterfaceInfo: OK", False, False, "")
            End If
        Catch ex As Exception
            ' The change flag is forced on any failure, so fields already assigned before the
            ' exception still lead to a rebuild.
            m_DriverInterfaceParameterHasChanged = True
            If m_SystemErrorKafkaConfig01 = False Then
                m_SystemErrorKafkaConfig01 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 001", 1, "KafkaChannel: UpdateDriverInterfaceInfo: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each element of DevicesForTagsValues is an Object array holding the device name at 0, the
    ''' tag name at 1, the protocol at 2, the address at 3, and two Boolean flags at 4 and 5 that
    ''' are passed to the topic-update object.
    ''' </summary>
    Friend Sub TagConfigChange(ByVal DevicesForTagsValues() As Object)
        Try
            ' This shutdown reset differs from the one in UpdateDriverInterfaceInfo. It forces the
            ' change flag only if configuration has been received before, so a tag update that
            ' arrives first does not start a rebuild without settings.
            If m_HasBeenShutdown Then
                m_HasBeenShutdown = False
                m_ConnectAttempted = False
                m_CommStatusReady = False
                m_ShuttingDown = False
                m_PendingDisconnect = False
                If m_DriverInterfaceParameterHaveBeenSetOnce Then m_DriverInterfaceParameterHasChanged = True
            End If

            ' Transaction text is collected in a buffer and written after the lock is released,
            ' which keeps log output out of the locked section.
            Dim outputString As New System.Text.StringBuilder
            If FENREVELLogs.m_LogTransactionsKafka Then
                outputString.AppendLine("Driver Interface: " & m_Name & " TagConfigChange")
            End If
            ' Clearing and refilling happen under one lock, so any code that also locks
            ' PollingList never sees a half-built table.
            SyncLock PollingList
                PollingList.Clear()
                'Populate the list
                Dim PollingRate As Double
                Dim DictRate As Dictionary(Of String, Object)
                Dim ListTags As List(Of Object)
                ' GetLength(0) of this one-dimensional array is its length. Each row must hold at
                ' least six entries, or reading index 5 throws.
                For i As Integer = 0 To DevicesForTagsValues.GetLength(0) - 1
                    Dim TempArray() As Object = DevicesForTagsValues(i)
                    ' Rows whose index 5 flag is True are skipped entirely. Every tag created
                    ' below therefore receives False as its last constructor argument.
                    Dim IsLast As Boolean = CType(TempArray(5), Boolean)
                    If IsLast = False Then
                        Dim DeviceName As String = TempArray(0)
                        Dim Protocol As String = TempArray(2)
                        ''Protocol 45 - Kafka
                        If Protocol = 45 Then
                            Dim Address As String = TempArray(3)
                            'I don't care about the polling rate - as this is push by exception
                            PollingRate = 1
                            ' Every tag uses rate key 1, so PollingList holds at most one entry: a
                            ' dictionary from address to a list of tag objects. Several tags
                            ' sharing an address share one list.
                            If PollingList.ContainsKey(PollingRate) Then
                                DictRate = PollingList(PollingRate)
                            Else
                                DictRate = New Dictionary(Of String, Object)()
                                PollingList.Add(PollingRate, DictRate)
                            End If
                            If DictRate.ContainsKey(Address) Then
                                ListTags = DictRate(Address)
                            Else
                                ListTags = New List(Of Object)()
                                DictRate.Add(Address, ListTags)
                            End If
                            Dim TagName As String = TempArray(1)
                            ' A new topic-update object is created on every call, even for a tag
                            ' seen before, because the table was cleared above.
                            Dim NewTag As New ClassDriverInterfaceKafkaRuntimeTopicUpdate_45(DeviceName, TagName, Address, CType(TempArray(4), Boolean), CType(TempArray(5), Boolean))
                            ListTags.Add(NewTag)
                            ' The key joins the device name and the address, for example "D1" and
                            ' "T1" give "D1T1". The set persists across calls, so only the first
                            ' appearance of a pair gets the initial UpdateValue with no value;
                            ' resending the same tags later does not repeat it.
                            If Not m_TagsAndAddressesThatHaveBeenAddedBefore.ContainsKey(DeviceName & Address) Then
                                m_TagsAndAddressesThatHaveBeenAddedBefore.Add(DeviceName & Address, Address)
                                'Update Value
                                NewTag.UpdateValue(Nothing, Date.Now(), False)
                            End If
                        End If
                    End If
                Next
            End SyncLock

            ' The buffer holds text only when transaction logging was on at the start, so this
            ' check skips an empty write.
            If FENREVELLogs.m_LogTransactionsKafka AndAlso outputString.Length > 0 Then
                FENREVELLogs.LogTransaction(outputString.ToString())
            End If

            ' m_TagsHaveChanged is set even when no Kafka rows were found, so an empty tag list
            ' still signals the channel.
            m_TagsHaveChanged = True
            ' m_SystemErrorKafkaConfig02 latches like the configuration error flag: the failure is
            ' logged once, and the OK message appears once on recovery.
            If m_SystemErrorKafkaConfig02 Then
                m_SystemErrorKafkaConfig02 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "KafkaChannel: TagConfigChange: OK", False, False, "")
            End If
            If FENREVELLogs.m_LogTransactionsKafka Then
                FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " Client connected " & m_ClientConnected)
            End If
        Catch ex As Exception
            ' SyncLock releases the lock when an exception leaves it. After a failure inside the
            ' loop, PollingList keeps the tags added before the error, and m_TagsHaveChanged is
            ' not set.
            If FENREVELLogs.m_LogTransactionsKafka Then
                FENREVELLogs.LogTransaction("Driver Interface: " & m_Name & " " & ex.Message)
            End If
            If m_SystemErrorKafkaConfig02 = False Then
                m_SystemErrorKafkaConfig02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 002", 2, "KafkaChannel: TagConfigChange: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If
        End Try
    End Sub

End Class
