' Applies one named Kafka setting, as it arrives from a property grid row, to the matching private
' field of ClassDriverInterface. SetProperties_Kafka is a single Select Case on the property name.
' Plain text, flag and number settings are converted with CType and stored directly. Enumerated
' settings are translated from text labels into ClassOASProperties enum values: output format,
' security protocol, SASL mechanism, acknowledgement mode and compression. A second group of
' Kafka_Failover_ names fills a parallel set of fields using the same labels, and because each
' call changes at most one field, rows can be applied in any order.
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports Microsoft.Azure.Devices.Client
Imports MongoDB.Bson
Imports Newtonsoft.Json.Linq
Imports Org.BouncyCastle.Crypto.Engines
Imports OTAPI
Imports System.Reflection.Metadata
Imports System.Xml.XPath
Imports UAgateway
Imports UAgateway.ClassUAgatewayForAzureDT
Imports UAgateway.ClassUAgatewayForWEBAPI
Imports UAgateway.ClassUAgatewayForSQLDatabase
Imports UAgateway.ClassUAgatewayForASSETMODEL
Imports VB = Microsoft.VisualBasic
Imports ZalreZo.ClassOASProperties.ClassDriverInterface
Imports System.Collections.Concurrent
Imports UAgateway.ClassUAgatewayForWEBAPI.JSONSchema

Partial Class ClassDriverInterface

#Region "Set Properties by Name"
        ''' <summary> PROPERTY FIELDS SPI
        ''' Maps the specified UI Grid Property row name to the specified value.
        ''' </summary>
        ''' <param name="PropertyName">The name of the property row in the UI grid.</param>
        ''' <param name="Value">The value to assign.</param>
        Private Sub SetProperties_Kafka(PropertyName As String, Value As Object, Version As Integer)
            ' An unrecognised property name matches no Case, and there is no Case Else, so it is
            ' silently ignored and no field changes.
            Select Case PropertyName
                Case "Kafka_BootstrapServers"
                    ' String cases use CType(Value, String): a Nothing value stores Nothing, and a
                    ' non-string value such as the number 9092 is stored as the text "9092".
                    m_Kafka_BootstrapServers = CType(Value, String)
                Case "Kafka_EnableSchemaRegistry"
                    ' Boolean cases use Visual Basic conversion, so True, the text "True" or any
                    ' nonzero number set the flag, while Nothing gives False; text that is not a
                    ' Boolean throws InvalidCastException.
                    m_Kafka_EnableSchemaRegistry = CType(Value, Boolean)
                Case "Kafka_SchemaRegistryUrl"
                    m_Kafka_SchemaRegistryUrl = CType(Value, String)
                Case "Kafka_SchemaRegistryUsername"
                    m_Kafka_SchemaRegistryUsername = CType(Value, String)
                Case "Kafka_SchemaRegistryApiKey"
                    m_Kafka_SchemaRegistryApiKey = CType(Value, String)
                Case "Kafka_SchemaSubjectName"
                    m_Kafka_SchemaSubjectName = CType(Value, String)
                ' The output format is accepted under two names, with and without the Kafka_
                ' prefix, and both write the same field; the AvroSchema, AvroSchemaMap and
                ' BatchedMessages cases below follow the same pattern.
                Case "OutputFormat", "Kafka_OutputFormat"
                    ' Each enumerated setting is matched against a fixed list of labels; a label
                    ' outside the list matches no inner Case, so the field keeps its previous
                    ' value rather than being reset.
                    Select Case CType(Value, String)
                        Case "Default"
                            m_OutputFormat = ClassOASProperties.KafkaOutputFormats.Default
                        ' Three spellings lead to the same format: the label shown to users, a
                        ' compact form, and the enum member name exactly as written, so any of the
                        ' three produces ISA_y_95_x_Lite.
                        Case "ISA-95 Lite", "ISA95Lite", "ISA_y_95_x_Lite"
                            m_OutputFormat = ClassOASProperties.KafkaOutputFormats.ISA_y_95_x_Lite
                        ' As above, "Custom AVRO Schema", "CustomAvroSchema" and
                        ' "Custom_x_AVRO_x_Schema" all select the custom schema format; the schema
                        ' text itself arrives separately through the AvroSchema case.
                        Case "Custom AVRO Schema", "CustomAvroSchema", "Custom_x_AVRO_x_Schema"
                            m_OutputFormat = ClassOASProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema
                    End Select
                ' The schema and its map are stored as raw text with no parsing here, so malformed
                ' content is accepted at this point.
                Case "AvroSchema", "Kafka_AvroSchema"
                    m_AvroSchema = CType(Value, String)
                Case "AvroSchemaMap", "Kafka_AvroSchemaMap"
                    m_AvroSchemaMap = CType(Value, String)
                Case "BatchedMessages", "Kafka_BatchedMessages"
                    m_BatchedMessages = CType(Value, Boolean)
                Case "Kafka_ForceAvroBinary"
                    m_Kafka_ForceAvroBinary = CType(Value, Boolean)
                Case "Kafka_SecurityProtocol"
                    ' Security protocol labels are the enum member names written out, for example
                    ' "SaslSsl" selects KafkaSecurityProtocols.SaslSsl; the failover protocol case
                    ' below uses the same four labels.
                    Select Case CType(Value, String)
                        Case "Plaintext"
                            m_Kafka_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.Plaintext
                        Case "SaslPlaintext"
                            m_Kafka_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.SaslPlaintext
                        Case "SaslSsl"
                            m_Kafka_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.SaslSsl
                        Case "Ssl"
                            m_Kafka_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.Ssl
                    End Select
                Case "Kafka_SaslMechanism"
                    ' Five SASL mechanism labels are recognised; "ScramSha256" and "ScramSha512"
                    ' choose different enum members, so the digits must match exactly.
                    Select Case CType(Value, String)
                        Case "Gssapi"
                            m_Kafka_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.Gssapi
                        Case "OAuthBearer"
                            m_Kafka_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.OAuthBearer
                        Case "Plain"
                            m_Kafka_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.Plain
                        Case "ScramSha256"
                            m_Kafka_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.ScramSha256
                        Case "ScramSha512"
                            m_Kafka_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.ScramSha512
                    End Select
                Case "Kafka_SaslUsername"
                    m_Kafka_SaslUsername = CType(Value, String)
                Case "Kafka_SaslPassword"
                    m_Kafka_SaslPassword = CType(Value, String)
                Case "Kafka_SslCaLocation"
                    m_Kafka_SslCaLocation = CType(Value, String)
                Case "Kafka_SslCaPem"
                    m_Kafka_SslCaPem = CType(Value, String)
                Case "Kafka_Acks"
                    ' Only All, Leader and None are recognised for acknowledgements, each mapping
                    ' to the KafkaAcks member of the same name.
                    Select Case CType(Value, String)
                        Case "All"
                            m_Kafka_Acks = ClassOASProperties.KafkaAcks.All
                        Case "Leader"
                            m_Kafka_Acks = ClassOASProperties.KafkaAcks.Leader
                        Case "None"
                            m_Kafka_Acks = ClassOASProperties.KafkaAcks.None
                    End Select
                Case "Kafka_BatchNumMessages"
                    ' Integer cases use Visual Basic conversion, so numeric text such as "500"
                    ' becomes 500 and Nothing becomes 0. A Double is rounded to the nearest
                    ' integer with halves going to even, so 2.5 becomes 2 and 3.5 becomes 4.
                    ' Non-numeric text throws.
                    m_Kafka_BatchNumMessages = CType(Value, Integer)
                Case "Kafka_BatchSize"
                    m_Kafka_BatchSize = CType(Value, Integer)
                Case "Kafka_ClientId"
                    m_Kafka_ClientId = CType(Value, String)
                Case "Kafka_CompressionType"
                    ' Compression labels map one to one onto KafkaCompressionTypes, including
                    ' "None" for no compression.
                    Select Case CType(Value, String)
                        Case "Gzip"
                            m_Kafka_CompressionType = ClassOASProperties.KafkaCompressionTypes.Gzip
                        Case "Lz4"
                            m_Kafka_CompressionType = ClassOASProperties.KafkaCompressionTypes.Lz4
                        Case "None"
                            m_Kafka_CompressionType = ClassOASProperties.KafkaCompressionTypes.None
                        Case "Snappy"
                            m_Kafka_CompressionType = ClassOASProperties.KafkaCompressionTypes.Snappy
                        Case "Zstd"
                            m_Kafka_CompressionType = ClassOASProperties.KafkaCompressionTypes.Zstd
                    End Select
                Case "Kafka_LingerMs"
                    ' LingerMs is the one timing value kept as a Double, so a fractional value
                    ' such as 0.5 is stored as given rather than rounded as the other millisecond
                    ' settings are.
                    m_Kafka_LingerMs = CType(Value, Double)
                Case "Kafka_MaxInFlight"
                    m_Kafka_MaxInFlight = CType(Value, Integer)
                Case "Kafka_MessageMaxBytes"
                    m_Kafka_MessageMaxBytes = CType(Value, Integer)
                Case "Kafka_MessageTimeoutMs"
                    ' Timeout and buffering values are stored as given; no range check happens
                    ' here, so zero or negative numbers are accepted unchanged.
                    m_Kafka_MessageTimeoutMs = CType(Value, Integer)
                Case "Kafka_QueueBufferingMaxKbytes"
                    m_Kafka_QueueBufferingMaxKbytes = CType(Value, Integer)
                Case "Kafka_QueueBufferingMaxMessages"
                    m_Kafka_QueueBufferingMaxMessages = CType(Value, Integer)
                Case "Kafka_RequestTimeoutMs"
                    m_Kafka_RequestTimeoutMs = CType(Value, Integer)
                Case "Kafka_SocketConnectionSetupTimeoutMs"
                    m_Kafka_SocketConnectionSetupTimeoutMs = CType(Value, Integer)
                Case "Kafka_SocketKeepaliveEnable"
                    m_Kafka_SocketKeepaliveEnable = CType(Value, Boolean)
                Case "Kafka_SocketTimeoutMs"
                    m_Kafka_SocketTimeoutMs = CType(Value, Integer)
                Case "Kafka_SslCertificateLocation"
                    m_Kafka_SslCertificateLocation = CType(Value, String)
                Case "Kafka_SslCertificatePem"
                    m_Kafka_SslCertificatePem = CType(Value, String)
                Case "Kafka_SslKeyLocation"
                    m_Kafka_SslKeyLocation = CType(Value, String)
                Case "Kafka_SslKeyPassword"
                    m_Kafka_SslKeyPassword = CType(Value, String)
                Case "Kafka_SslKeyPem"
                    m_Kafka_SslKeyPem = CType(Value, String)
                Case "Kafka_SslKeystoreLocation"
                    m_Kafka_SslKeystoreLocation = CType(Value, String)
                Case "Kafka_SslKeystorePassword"
                    m_Kafka_SslKeystorePassword = CType(Value, String)
                Case "Kafka_TransactionTimeoutMs"
                    m_Kafka_TransactionTimeoutMs = CType(Value, Integer)
                ' Failover cases write only to their own m_Kafka_Failover_ fields and never touch
                ' the primary fields, so primary and failover connection settings can differ
                ' freely.
                Case "Kafka_Failover_BootstrapServers"
                    m_Kafka_Failover_BootstrapServers = CType(Value, String)
                Case "Kafka_Failover_SecurityProtocol"
                    ' The failover security protocol and SASL mechanism reuse the primary enums
                    ' and labels, so a label valid for one is valid for the other.
                    Select Case CType(Value, String)
                        Case "Plaintext"
                            m_Kafka_Failover_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.Plaintext
                        Case "SaslPlaintext"
                            m_Kafka_Failover_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.SaslPlaintext
                        Case "SaslSsl"
                            m_Kafka_Failover_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.SaslSsl
                        Case "Ssl"
                            m_Kafka_Failover_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.Ssl
                    End Select
                Case "Kafka_Failover_SaslMechanism"
                    Select Case CType(Value, String)
                        Case "Gssapi"
                            m_Kafka_Failover_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.Gssapi
                        Case "OAuthBearer"
                            m_Kafka_Failover_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.OAuthBearer
                        Case "Plain"
                            m_Kafka_Failover_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.Plain
                        Case "ScramSha256"
                            m_Kafka_Failover_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.ScramSha256
                        Case "ScramSha512"
                            m_Kafka_Failover_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.ScramSha512
                    End Select
                Case "Kafka_Failover_SaslUsername"
                    m_Kafka_Failover_SaslUsername = CType(Value, String)
                Case "Kafka_Failover_SaslPassword"
                    m_Kafka_Failover_SaslPassword = CType(Value, String)
                Case "Kafka_Failover_SslCaLocation"
                    m_Kafka_Failover_SslCaLocation = CType(Value, String)
                Case "Kafka_Failover_SslCaPem"
                    m_Kafka_Failover_SslCaPem = CType(Value, String)
                Case "Kafka_Failover_SslCertificateLocation"
                    m_Kafka_Failover_SslCertificateLocation = CType(Value, String)
                Case "Kafka_Failover_SslCertificatePem"
                    m_Kafka_Failover_SslCertificatePem = CType(Value, String)
                Case "Kafka_Failover_SslKeyLocation"
                    m_Kafka_Failover_SslKeyLocation = CType(Value, String)
                Case "Kafka_Failover_SslKeyPassword"
                    m_Kafka_Failover_SslKeyPassword = CType(Value, String)
                Case "Kafka_Failover_SslKeyPem"
                    m_Kafka_Failover_SslKeyPem = CType(Value, String)
                Case "Kafka_Failover_SslKeystoreLocation"
                    m_Kafka_Failover_SslKeystoreLocation = CType(Value, String)
                Case "Kafka_Failover_SchemaRegistryUrl"
                    m_Kafka_Failover_SchemaRegistryUrl = CType(Value, String)
                Case "Kafka_Failover_SchemaRegistryUsername"
                    m_Kafka_Failover_SchemaRegistryUsername = CType(Value, String)
                Case "Kafka_Failover_SchemaRegistryApiKey"
                    m_Kafka_Failover_SchemaRegistryApiKey = CType(Value, String)
                Case "Kafka_Failover_SslKeystorePassword"
                    m_Kafka_Failover_SslKeystorePassword = CType(Value, String)
                ' The topic creation flag is converted like the other Boolean cases.
                Case "Kafka_AutomaticallyCreateTopics"
                    m_Kafka_AutomaticallyCreateTopics = CType(Value, Boolean)
                Case "Kafka_ReplicationFactor"
                    ' Replication factor is converted to Short, so a value above 32767 or below
                    ' -32768 throws OverflowException instead of being stored.
                    m_Kafka_ReplicationFactor = CType(Value, Short)
                Case "Kafka_NumberPartitions"
                    ' The partition count is an Integer and, like the other numeric settings, is
                    ' not checked here against the replication factor or any other limit.
                    m_Kafka_NumberPartitions = CType(Value, Integer)
            End Select
        End Sub

#End Region

End Class
