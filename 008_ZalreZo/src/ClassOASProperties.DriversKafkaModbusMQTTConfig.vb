' Registers the default configuration properties for the Kafka, Modbus and MQTT driver interfaces,
' one private method per group, each calling the class's Add helpers with a key, a display label,
' a description, usually a default, and a visibility rule. The text after "Visible," in each rule
' is an expression over the selected Driver and over other properties' values, combined with &, |
' and !, using .IsChecked for booleans and .Member for enum choices. Properties therefore form a
' dependency tree: a protocol or toggle chosen in one entry shows or hides the entries that name
' it. Failover groups mirror primary groups under Failover_ or Kafka_Failover_ keys, and several
' keys are shared by more than one driver.
Imports BrateRa

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Primary Kafka producer settings, all gated first on Driver.Kafka. Later rules name
    ''' Kafka_SecurityProtocol, Kafka_SaslMechanism, Kafka_AutomaticallyCreateTopics,
    ''' Kafka_EnableSchemaRegistry and OutputFormat by key, so renaming any of those keys means
    ''' updating every rule in this file that mentions it.
    ''' </summary>
    Private Sub GetDefaultDriversKafkaConfig(Version As Integer)
        ' This is the five-argument AddStr form, with the default "localhost:9092" placed before
        ' the visibility rule. Entries further down that leave out the default use the
        ' four-argument form.
        AddStr("Kafka_BootstrapServers", "Bootstrap Servers", "Comma-delimited list of Kafka broker addresses as host:port, for example broker1.example.com:9092,broker2.example.com:9092. This is a seed list only: the addresses are used to fetch cluster metadata and the full broker set is then learned from the cluster, so listing more than one buys startup and reconnect resilience. Every entry must be a broker of the same cluster; a disaster-recovery cluster belongs in Failover Bootstrap Servers, not here.", "localhost:9092", "Visible,Driver.Kafka")
        ' The default is Plaintext, and under Plaintext none of the SASL or SSL entries below are
        ' shown. The user must choose a Sasl or Ssl protocol before any credential field appears.
        Me.AddEnum(Of KafkaSecurityProtocols)("Kafka_SecurityProtocol", "Security Protocol", "Security Protocol for Kafka connection", KafkaSecurityProtocols.Plaintext, "Visible,Driver.Kafka")
        ' Shown only for SaslSsl or SaslPlaintext, so the mechanism is never offered on a
        ' connection that does no SASL.
        Me.AddEnum(Of KafkaSaslMechanisms)("Kafka_SaslMechanism", "SASL Mechanism", "SASL Mechanism for Kafka connection", KafkaSaslMechanisms.Plain, "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.SaslPlaintext)")
        ' Needs both conditions to hold. With SaslSsl and ScramSha256, username and password
        ' appear. With Ssl, they stay hidden whatever mechanism is stored, because the protocol
        ' clause fails first.
        AddStr("Kafka_SaslUsername", "SASL Username", "SASL Username for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.SaslPlaintext) & (Kafka_SaslMechanism.Plain | Kafka_SaslMechanism.ScramSha256 | Kafka_SaslMechanism.ScramSha512)")
        AddStr("Kafka_SaslPassword", "SASL Password", "SASL Password for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.SaslPlaintext) & (Kafka_SaslMechanism.Plain | Kafka_SaslMechanism.ScramSha256 | Kafka_SaslMechanism.ScramSha512)")
        ' The SSL group is shown for SaslSsl or Ssl but not for SaslPlaintext. With SaslSsl, the
        ' SASL and SSL groups are therefore visible together. The CA, certificate and key each
        ' come in a file-location variant and a PEM-text variant.
        AddStr("Kafka_SslCaLocation", "SSL CA Location", "SSL CA Location for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.Ssl)")
        AddStr("Kafka_SslCaPem", "SSL CA Pem", "SSL CA Pem for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.Ssl)")
        AddStr("Kafka_SslCertificateLocation", "SSL Certificate Location", "SSL Certificate Location for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.Ssl)")
        AddStr("Kafka_SslCertificatePem", "SSL Certificate Pem", "SSL Certificate Pem for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.Ssl)")
        AddStr("Kafka_SslKeyLocation", "SSL Key Location", "SSL Key Location for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.Ssl)")
        AddStr("Kafka_SslKeyPassword", "SSL Key Password", "SSL Key Password for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.Ssl)")
        AddStr("Kafka_SslKeyPem", "SSL Key Pem", "SSL Key Pem for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.Ssl)")
        AddStr("Kafka_SslKeystoreLocation", "SSL Keystore Location", "SSL Keystore Location for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.Ssl)")
        AddStr("Kafka_SslKeystorePassword", "SSL Keystore Password", "SSL Keystore Password for Kafka connection", "Visible,Driver.Kafka & (Kafka_SecurityProtocol.SaslSsl | Kafka_SecurityProtocol.Ssl)")
        ' Acks defaults to Leader.
        Me.AddEnum(Of KafkaAcks)("Kafka_Acks", "Acks", "Acks for Kafka connection", KafkaAcks.Leader, "Visible,Driver.Kafka")
        ' The empty argument skips an optional AddInt parameter between default and rule. The
        ' timing entries below use another call shape, with the rule straight after the default
        ' and a unit string ("ms") last.
        AddInt("Kafka_BatchNumMessages", "Batch Num Messages", "Batch Num Messages for Kafka connection", 10000, , "Visible,Driver.Kafka")
        AddInt("Kafka_BatchSize", "Batch Size", "Batch Size for Kafka connection", 1000000, , "Visible,Driver.Kafka")
        AddStr("Kafka_ClientId", "Client Id", "Client Id for Kafka connection", "oas-kafka", "Visible,Driver.Kafka")
        Me.AddEnum(Of KafkaCompressionTypes)("Kafka_CompressionType", "Compression Type", "Compression Type for Kafka connection", KafkaCompressionTypes.None, "Visible,Driver.Kafka")
        ' Linger is registered as a Double, unlike the other millisecond values, so a fractional
        ' value such as 5.0 or 0.5 ms can be stored.
        AddDouble("Kafka_LingerMs", "Linger", "Linger for Kafka connection", 5.0, "Visible,Driver.Kafka", "ms")
        AddInt("Kafka_MaxInFlight", "Max In Flight", "Max In Flight for Kafka connection", 1000000, , "Visible,Driver.Kafka")
        AddInt("Kafka_MessageMaxBytes", "Message Max Bytes", "Message Max Bytes for Kafka connection", 1000000, , "Visible,Driver.Kafka")
        ' The default is 30000 ms, which is 30 seconds and the same as Kafka_RequestTimeoutMs. The
        ' description spells out the tradeoff a change to this value makes.
        AddInt("Kafka_MessageTimeoutMs", "Message Timeout", "How long the Kafka client keeps retrying a record before the driver is told it failed. Until that expires the value sits in the client's memory, where Store and Forward cannot buffer it, so a long timeout widens the window in which a stopped engine loses it. A short one has the opposite cost: a slow but delivered send is declared failed and republished, which is a duplicate a consumer has to remove by its oas-message-id header. Raise it for slow or lossy links; lower it to hand failures to Store and Forward sooner.", 30000, "Visible,Driver.Kafka", "ms")
        AddInt("Kafka_QueueBufferingMaxKbytes", "Queue Buffering Max Kbytes", "Queue Buffering Max Kbytes for Kafka connection", 1048576, , "Visible,Driver.Kafka")
        AddInt("Kafka_QueueBufferingMaxMessages", "Queue Buffering Max Messages", "Queue Buffering Max Messages for Kafka connection", 100000, , "Visible,Driver.Kafka")
        AddInt("Kafka_RequestTimeoutMs", "Request Timeout", "Request Timeout for Kafka connection", 30000, "Visible,Driver.Kafka", "ms")
        AddInt("Kafka_SocketConnectionSetupTimeoutMs", "Socket Connection Timeout", "Socket Connection Timeout for Kafka connection", 30000, "Visible,Driver.Kafka", "ms")
        ' TCP keep-alive on broker sockets is off by default.
        AddBool("Kafka_SocketKeepaliveEnable", "Socket Keepalive Enable", "Enabled TCP Keep Alives on broker sockets for Kafka connection", False, "Visible,Driver.Kafka")
        AddInt("Kafka_SocketTimeoutMs", "Socket Timeout", "Socket Timeout for Kafka connection", 60000, "Visible,Driver.Kafka", "ms")
        AddInt("Kafka_TransactionTimeoutMs", "Transaction Timeout", "Transaction Timeout for Kafka connection", 60000, "Visible,Driver.Kafka", "ms")
        ' Defaults to True. The two topic-creation entries that follow are shown only while this
        ' box is checked.
        AddBool("Kafka_AutomaticallyCreateTopics", "Automatically Create Topics", "Before a topic is written to the first time the topic will automatically be created if it does not exist already.", True, "Visible,Driver.Kafka")
        ' Replication factor is registered with AddInt16, hence the Short literal -1S. The
        ' partition count below uses AddInt with an Integer -1.
        AddInt16("Kafka_ReplicationFactor", "Replication Factor", "The Replication Factor to use when a topic is created.", -1S, , "Visible,Driver.Kafka & Kafka_AutomaticallyCreateTopics.IsChecked")
        AddInt("Kafka_NumberPartitions", "Number Partitions", "The Number of Partitions to use when a topic is created.", -1, , "Visible,Driver.Kafka & Kafka_AutomaticallyCreateTopics.IsChecked")
        ' This one toggle shows the registry URL, username, API key and subject name. Inverted, it
        ' also hides Kafka_ForceAvroBinary, so the two options are never both visible.
        AddBool("Kafka_EnableSchemaRegistry", "Enable Schema Registry", "Enable connection to Confluent Schema Registry for AVRO schema management.", False, "Visible,Driver.Kafka")
        ' Example is chained on the value AddStr returns, giving a sample URL. No default is
        ' passed, so the sample and the stored value are kept apart.
        AddStr("Kafka_SchemaRegistryUrl", "Schema Registry URL", "The URL of the Confluent Schema Registry used for AVRO schema management.", "Visible,Driver.Kafka & Kafka_EnableSchemaRegistry.IsChecked").Example("http://localhost:8081")
        AddStr("Kafka_SchemaRegistryUsername", "Schema Registry Username", "Username for Schema Registry authentication (if required).", "Visible,Driver.Kafka & Kafka_EnableSchemaRegistry.IsChecked")
        AddStr("Kafka_SchemaRegistryApiKey", "Schema Registry API Key", "API Key for Schema Registry authentication (if required).", 20, "Visible,Driver.Kafka & Kafka_EnableSchemaRegistry.IsChecked")
        ' The description states that the subject name is required when Publish Topic Id is a
        ' topic pattern. No rule here enforces that; it rests on the description alone.
        AddStr("Kafka_SchemaSubjectName", "Schema Subject Name", "The subject name to use when registering or retrieving AVRO schemas in Schema Registry. If left blank, the schema subject will be registered under the subject of <topic name>-value.  When Publish Topic Id is a topic pattern a name is required: with it blank the driver does not connect and raises a schema alarm.  The name is used exactly as written: a variable in braces is not filled in here.", "Visible,Driver.Kafka & Kafka_EnableSchemaRegistry.IsChecked")
        ' OutputFormat has no Kafka_ prefix because it is shared. It is shown for every Kafka
        ' driver, and for an MQTT driver only while Publish_Selected_Tags is checked. The AVRO
        ' entries below repeat that same driver clause.
        Me.AddEnum(Of KafkaOutputFormats)("OutputFormat", "Output Format", "Select the format of published messages: Default (the driver's standard JSON payload), ISA95Lite, or Custom AVRO Schema. The MQTT driver publishes the schema formats as JSON text.", KafkaOutputFormats.Default, "Visible,Driver.Kafka | (Driver.MQTT & Publish_Selected_Tags.IsChecked)")
        ' Schema text and field map both require the Custom_x_AVRO_x_Schema choice. A Kafka driver
        ' on Default or ISA95Lite hides them, and so does an MQTT driver without
        ' Publish_Selected_Tags.
        AddStr("AvroSchema", "AVRO Schema", "Custom AVRO schema definition (JSON format) used when Output Format is set to Custom AVRO Schema.", "Visible,(Driver.Kafka | (Driver.MQTT & Publish_Selected_Tags.IsChecked)) & OutputFormat.Custom_x_AVRO_x_Schema")
        AddStr("AvroSchemaMap", "AVRO Schema Field Map", "JSON mapping configuration that defines how OAS tag fields map to AVRO schema fields. Used when Output Format is set to Custom AVRO Schema.", "Visible,(Driver.Kafka | (Driver.MQTT & Publish_Selected_Tags.IsChecked)) & OutputFormat.Custom_x_AVRO_x_Schema")
        ' The rule has three alternatives. A Kafka driver on Default shows it. A Kafka driver on
        ' the custom schema shows it only with both Publish_Selected_Tags and
        ' Publish_All_Tags_As_One_Topic checked. An MQTT driver shows it on the custom schema with
        ' Publish_Selected_Tags checked. Kafka with ISA95Lite hides it. The default is True.
        AddBool("BatchedMessages", "Batched Messages", "When enabled, multiple tag values are sent in a single message. When disabled, each tag value is sent in a separate message. On a Kafka driver this applies to the Default output format, and to a Custom AVRO Schema that has a tag array or tag map when Publish All Tags As One Topic is on. On an MQTT driver it applies to a Custom AVRO Schema that has a tag array or tag map.", True, "Visible,(Driver.Kafka & OutputFormat.Default) | (Driver.Kafka & Publish_Selected_Tags.IsChecked & Publish_All_Tags_As_One_Topic.IsChecked & OutputFormat.Custom_x_AVRO_x_Schema) | (Driver.MQTT & Publish_Selected_Tags.IsChecked & OutputFormat.Custom_x_AVRO_x_Schema)")
        ' Visible only while the schema registry is unchecked, the inverse of the registry entries
        ' above.
        AddBool("Kafka_ForceAvroBinary", "Force AVRO Binary", "Publish AVRO binary using the Avro single-object encoding, which carries a fingerprint of the schema in place of a Schema Registry ID. The consumer needs a copy of the same schema. When this is off, messages are published as JSON. There is no JSON fallback while this is on - a value that cannot be encoded is discarded and logged.", False, "Visible,Driver.Kafka & !Kafka_EnableSchemaRegistry.IsChecked")

    End Sub


    ''' <summary>
    ''' Failover copy of the Kafka connection settings. Only bootstrap servers, security and
    ''' registry access are duplicated here. Producer tuning, topic creation, subject name and
    ''' output format have no failover counterpart in this method. Every rule begins with
    ''' EnableFailover.IsChecked.
    ''' </summary>
    Private Sub GetDefaultDriversKafkaFailoverConfig(Version As Integer)
        'These parameters are used when the property EnableFailover is set to True
        AddStr("Kafka_Failover_BootstrapServers", "Failover Bootstrap Servers", "Comma-delimited list of Kafka broker addresses as host:port used when the driver is in failover mode. This is where a second, independent cluster belongs; entries here must all be brokers of that failover cluster.", "localhost:9092", "Visible,EnableFailover.IsChecked & Driver.Kafka")
        ' The failover cluster has its own protocol and mechanism, and the rules that follow test
        ' these Kafka_Failover_ keys rather than the primary ones. So, for example, the primary
        ' can run Plaintext while the failover uses SaslSsl with its SSL fields shown.
        Me.AddEnum(Of KafkaSecurityProtocols)("Kafka_Failover_SecurityProtocol", "Failover Security Protocol", "Security Protocol for Kafka connection when in failover mode.", KafkaSecurityProtocols.Plaintext, "Visible,EnableFailover.IsChecked & Driver.Kafka")
        Me.AddEnum(Of KafkaSaslMechanisms)("Kafka_Failover_SaslMechanism", "Failover SASL Mechanism", "SASL Mechanism for Kafka connection when in failover mode.", KafkaSaslMechanisms.Plain, "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.SaslPlaintext)")
        AddStr("Kafka_Failover_SaslUsername", "Failover SASL Username", "SASL Username for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.SaslPlaintext) & (Kafka_Failover_SaslMechanism.Plain | Kafka_Failover_SaslMechanism.ScramSha256 | Kafka_Failover_SaslMechanism.ScramSha512)")
        AddStr("Kafka_Failover_SaslPassword", "Failover SASL Password", "SASL Password for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.SaslPlaintext) & (Kafka_Failover_SaslMechanism.Plain | Kafka_Failover_SaslMechanism.ScramSha256 | Kafka_Failover_SaslMechanism.ScramSha512)")
        ' SSL gating works as on the primary side: SaslSsl or Ssl, never SaslPlaintext. It is
        ' tested against the failover protocol only.
        AddStr("Kafka_Failover_SslCaLocation", "Failover SSL CA Location", "SSL CA Location for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.Ssl)")
        AddStr("Kafka_Failover_SslCaPem", "Failover SSL CA Pem", "SSL CA Pem for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.Ssl)")
        AddStr("Kafka_Failover_SslCertificateLocation", "Failover SSL Certificate Location", "SSL Certificate Location for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.Ssl)")
        AddStr("Kafka_Failover_SslCertificatePem", "Failover SSL Certificate Pem", "SSL Certificate Pem for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.Ssl)")
        AddStr("Kafka_Failover_SslKeyLocation", "Failover SSL Key Location", "SSL Key Location for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.Ssl)")
        AddStr("Kafka_Failover_SslKeyPassword", "Failover SSL Key Password", "SSL Key Password for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.Ssl)")
        AddStr("Kafka_Failover_SslKeyPem", "Failover SSL Key Pem", "SSL Key Pem for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.Ssl)")
        AddStr("Kafka_Failover_SslKeystoreLocation", "Failover SSL Keystore Location", "SSL Keystore Location for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.Ssl)")
        AddStr("Kafka_Failover_SslKeystorePassword", "Failover SSL Keystore Password", "SSL Keystore Password for Kafka connection when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Kafka & (Kafka_Failover_SecurityProtocol.SaslSsl | Kafka_Failover_SecurityProtocol.Ssl)")
        ' The failover registry entries depend on the primary Kafka_EnableSchemaRegistry toggle,
        ' not on a failover toggle. Enabling the registry for the primary therefore also shows
        ' these fields whenever failover is on.
        AddStr("Kafka_Failover_SchemaRegistryUrl", "Failover Schema Registry URL", "The URL of the Confluent Schema Registry paired with the Failover Bootstrap Servers. Must be the registry of the same cluster - schema IDs are not portable between clusters.", "Visible,EnableFailover.IsChecked & Driver.Kafka & Kafka_EnableSchemaRegistry.IsChecked").Example("http://localhost:8081")
        AddStr("Kafka_Failover_SchemaRegistryUsername", "Failover Schema Registry Username", "Username for Failover Schema Registry authentication (if required).", "Visible,EnableFailover.IsChecked & Driver.Kafka & Kafka_EnableSchemaRegistry.IsChecked")
        AddStr("Kafka_Failover_SchemaRegistryApiKey", "Failover Schema Registry API Key", "API Key for Failover Schema Registry authentication (if required).", 20, "Visible,EnableFailover.IsChecked & Driver.Kafka & Kafka_EnableSchemaRegistry.IsChecked")

    End Sub

    ''' <summary>
    ''' Modbus role and transport selection. The Connection and ModbusType keys chosen here drive
    ''' the visibility of the Modbus entries in the methods below.
    ''' </summary>
    Private Sub GetDefaultDriversModbusConnectionConfig(Version As Integer)
        Me.AddEnum(Of ModbusTypes)("ModbusType", "Type", "The type of Modbus connection to use.", ModbusTypes.Master, "Visible,Driver.Modbus")
        ' The device address is a Byte defaulting to 1 and is shown only in the Slave role.
        AddByte("ModbusSlaveDeviceAddress", "Device Address", "The Device Address to use when the Modbus Type is set to Slave.", 1, "Visible,Driver.Modbus & ModbusType.Slave")
        ' The key is the generic name "Connection". Other rules test it as Connection.Serial or
        ' Connection.Ethernet.
        Me.AddEnum(Of ConnectionTypes)("Connection", "Connection", "The connection type.", ConnectionTypes.Ethernet, "Visible,Driver.Modbus")
        ' Serial Type and Ethernet Type both draw on the ModbusSerialTypes enum, with defaults RTU
        ' and TCP. A change to that enum alters the choices of both.
        Me.AddEnum(Of ModbusSerialTypes)("SerialType", "Serial Type", "The serial connection type for Modbus when the Connection is set to Serial.", ModbusSerialTypes.RTU, "Visible,Driver.Modbus & Connection.Serial")
        Me.AddEnum(Of ModbusSerialTypes)("ModbusEthernetType", "Ethernet Type", "The Modbus protocol to use when the Connection is set to Ethernet.  TCP or ENRON TCP is most commonly used, but all protocols can be used.", ModbusSerialTypes.TCP, "Visible,Driver.Modbus & Connection.Ethernet")
    End Sub

    ''' <summary>
    ''' Advanced Modbus write and timing behaviour.
    ''' </summary>
    Private Sub GetDefaultDriversModbusAdvancedConfig(Version As Integer)
        ' A Double in seconds, defaulting to 0, shown only for a Master on Ethernet. A Slave or a
        ' serial link never shows it.
        AddDouble("ModbusDelayBetweenPackets", "Delay Between Packets", "Time delay between packets to Modbus devices.  Leave at the default of 0 unless you have a faulty device that needs to have a forced wait between packets.", 0, "Visible,Driver.Modbus & ModbusType.Master & Connection.Ethernet", "Seconds")
        ' Shown under the same Master-on-Ethernet condition as the packet delay.
        AddBool("DisableNagle", "Disable Nagle", "Disable Nagle will set the TCPClient NoDelay property to true.", False, "Visible,Driver.Modbus & ModbusType.Master & Connection.Ethernet")
        ' The description strings use vbCrLf joins so that each function-code rule appears on its
        ' own line.
        AddBool("EnableSingleWrite", "Enable Single Write", "Enables Function Code 05 to be used when there is only one Output Coil to write." & vbCrLf &
                "Enables Function Code 06 to be used when there is only one Holding Register to write." & vbCrLf &
                "When disabled Function Code 15 will always be used for Output Coils and Function Code 16 for Holding Registers.", True, "Visible,Driver.Modbus")
        ' Going by this description with multiple write disabled, a Float64 holding-register tag
        ' goes out as one write of 4 words and an Int16 tag as one write of 1 word. A string uses
        ' the tag's own word count.
        AddBool("EnableMultipleWrite", "Enable Multiple Write", "When this property is disabled writes to Holding Registers are limited to 1 register per write." & vbCrLf &
                "The tag's Modbus Data Type will determine how many words are written in the single register write." & vbCrLf &
                "Int16 = 1, UInt16 = 1, Int32 = 2, UInt32 = 2, Int64 = 4, UInt64 = 4, Float32 = 2, Float64 = 4" & vbCrLf &
                "Strings are written with the Number of Words specified for the tag." & vbCrLf &
                "Writes will use Function Code 06 or Function Code 16 depending on Enable Single Write property.", True, "Visible,Driver.Modbus")
    End Sub


    ''' <summary>
    ''' Default 502, shown for Ethernet in either the Master or the Slave role.
    ''' </summary>
    Private Sub GetDefaultDriversModbusTCPPortConfig(Version As Integer)
        AddInt("TCPPortNumber", "Port Number", "TCP Port Number", 502, , "Visible,Driver.Modbus & Connection.Ethernet")
    End Sub

    ''' <summary>
    ''' Although grouped with Modbus, this entry is also shown for CANBus and BACnet drivers.
    ''' </summary>
    Private Sub GetDefaultDriversModbusOfflineConfig(Version As Integer)
        ' Defaults to 3. Per the description, 0 keeps communications online no matter how many bad
        ' messages arrive.
        AddInt("NumberOfBadMessagesToOffline", "Bad Msgs to Offline", "Number of bad messages that will temporarily disable communications." & vbCrLf &
               "A value of 0 leaves communications online." & vbCrLf &
               "0 is recommend when there are are multiple modbus slaves on the same Driver Interface." & vbCrLf &
               "When taken offline it will be checked at the frequency of Return to Online.", 3, , "Visible,Driver.Modbus | Driver.CANBus | Driver.BACnet")
    End Sub

    ''' <summary>
    ''' The failover port is stricter than TCPPortNumber: it also requires ModbusType.Master. A
    ''' Slave on Ethernet shows the primary port but never this one.
    ''' </summary>
    Private Sub GetDefaultDriversModbusFailoverTCPPortConfig(Version As Integer)
        'These parameters are used when the property EnableFailover is set to True
        AddInt("Failover_TCPPortNumber", "Failover Port Number", "TCP Port Number when in failover mode.", 502, , "Visible,EnableFailover.IsChecked & Driver.Modbus & Connection.Ethernet & ModbusType.Master")
    End Sub

    Private Sub GetDefaultDriversMQTTPortConfig(Version As Integer)
        ' The MQTT port is shared with the Sparkplug_x_B driver and defaults to 1883.
        AddInt("MQTTPort", "Port", "Port number for MQTT Broker.", 1883, , "Visible,Driver.MQTT | Driver.Sparkplug_x_B")
    End Sub

    ''' <summary>
    ''' Mirrors MQTTPort for failover, gated on EnableFailover and the same two drivers.
    ''' </summary>
    Private Sub GetDefaultDriversMQTTFailoverPortConfig(Version As Integer)
        'These parameters are used when the property EnableFailover is set to True
        AddInt("Failover_MQTTPort", "Failover Port", "Port number for MQTT Broker when in failover mode.", 1883, , "Visible,EnableFailover.IsChecked & (Driver.MQTT | Driver.Sparkplug_x_B)")
    End Sub

    ''' <summary>
    ''' Broker, session and certificate settings shared across MQTT, Sparkplug_x_B,
    ''' AWS_x_IoT_x_Gateway and, for a few keys, oBIX. Each rule lists exactly which of these
    ''' drivers see the entry.
    ''' </summary>
    Private Sub GetDefaultDriversMQTTConfig(Version As Integer)
        ' User name and password are also shown for oBIX, not only for the MQTT-family drivers.
        AddStr("UserName", "User Name", "The User Name for the MQTT connection", "Visible,Driver.MQTT | Driver.Sparkplug_x_B | Driver.oBIX")
        AddStr("Password", "Password", "The Password for the MQTT connection", 20, "Visible,Driver.MQTT | Driver.Sparkplug_x_B | Driver.oBIX")
        AddDouble("KeepAliveTime", "Keep Alive Time", "The Keep Alive Time in seconds for the MQTT connection", 60, "Visible,Driver.MQTT | Driver.Sparkplug_x_B", "Seconds")
        ' Registered as unsigned with AddUInt, defaulting to 0. It is shown only when
        ' MQTTProtcolVersion is V500, a key registered near the end of this method.
        AddUInt("SessionExpiryInterval", "Session Expiry Interval", "The Session Expiry Interval in seconds for the MQTT connection with protocol version 5.0", 0, "Visible,MQTTProtcolVersion.V500 & (Driver.MQTT | Driver.Sparkplug_x_B)", "Seconds")
        ' Reconnect time is the one timing entry here that also applies to AWS_x_IoT_x_Gateway.
        AddDouble("ReconnectTime", "Reconnect Time", "The Reconnect Time in seconds for MQTT and AWS IoT Gateway connections", 1, "Visible,Driver.MQTT | Driver.Sparkplug_x_B | Driver.AWS_x_IoT_x_Gateway", "Seconds")
        ' Defaults to 0 seconds.
        AddDouble("MQTTBufferTimeout", "Buffer Timeout", "The time the broker must respond after a write, if not responsive the buffer will be cleared", 0, "Visible,Driver.MQTT | Driver.Sparkplug_x_B", "Seconds")
        ' Defaults to 30000 queued messages.
        AddInt("MQTTMaxBufferMessages", "Max Buffer Messages", "The maximum number of MQTT messages that will be queued before older messages will be dropped", 30000, , "Visible,Driver.MQTT | Driver.Sparkplug_x_B")
        ' Shown for MQTT and AWS_x_IoT_x_Gateway but not for Sparkplug_x_B.
        AddBool("RetainMessages", "Retain Messages", "Retain messages when published.", False, "Visible,Driver.MQTT | Driver.AWS_x_IoT_x_Gateway")
        ' The key is "SSL" while the label reads "TLS". The rules for TLSVersion and the
        ' certificate entries test SSL.IsChecked.
        AddBool("SSL", "TLS", "Enable TLS for the MQTT connection", False, "Visible,Driver.MQTT | Driver.Sparkplug_x_B")
        Me.AddEnum(Of TLSVersions)("TLSVersion", "TLS Version", "The version of TLS to use.", TLSVersions.TLS13, "Visible,(Driver.MQTT & SSL.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked)")
        ' This toggle swaps two sets of fields. When checked, the certificate, private-key and
        ' server-certificate paths show. When unchecked, the PFX file and password entries show.
        ' For AWS_x_IoT_x_Gateway no SSL check is required.
        AddBool("CreateCertificate", "Create Certificate", "Create certificate using Certificate File and Private Key for AWS.  Set to disabled and define PFX Certificate File when running on Linux.", True, "Visible,(Driver.MQTT & SSL.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked) | Driver.AWS_x_IoT_x_Gateway")
        ' Example: MQTT with SSL checked and CreateCertificate checked shows this field. MQTT with
        ' SSL unchecked hides it. AWS with CreateCertificate checked shows it regardless of SSL.
        AddStr("CertificateFilePath", "Client Certificate File", "The file path for the client certificate.", 3, "Visible,(Driver.MQTT & SSL.IsChecked & CreateCertificate.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & CreateCertificate.IsChecked) | (Driver.AWS_x_IoT_x_Gateway & CreateCertificate.IsChecked)")
        AddStr("PrivateKeyFilePath", "Client Private Key File", "The file path for the client private key.", 3, "Visible,(Driver.MQTT & SSL.IsChecked & CreateCertificate.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & CreateCertificate.IsChecked) | (Driver.AWS_x_IoT_x_Gateway & CreateCertificate.IsChecked)")
        ' This is the inverse branch of CreateCertificate, shown only when the box is unchecked.
        AddStr("PFXCertificateFilePath", "Client PFX Certificate File", "The file path for the client pfx certificate file to load.", 3, "Visible,(Driver.MQTT & SSL.IsChecked & !CreateCertificate.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & !CreateCertificate.IsChecked) | (Driver.AWS_x_IoT_x_Gateway & !CreateCertificate.IsChecked)")
        AddStr("PFXCertificatePassword", "Client PFX Certificate Password", "The password for the client pfx certificate file to load.", 20, "Visible,(Driver.MQTT & SSL.IsChecked & !CreateCertificate.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & !CreateCertificate.IsChecked)  | (Driver.AWS_x_IoT_x_Gateway & !CreateCertificate.IsChecked)")
        ' Also shown for oBIX unconditionally, outside the SSL and CreateCertificate conditions.
        AddStr("ServerCertificateFilePath", "Server Certificate File", "The file path for the server certificate.", 3, "Visible,(Driver.MQTT & SSL.IsChecked & CreateCertificate.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & CreateCertificate.IsChecked) | (Driver.AWS_x_IoT_x_Gateway & CreateCertificate.IsChecked) | Driver.oBIX")
        AddStr("ServerPFXCertificateFilePath", "Server PFX Certificate File", "The file path for the server pfx certificate file to load.", 3, "Visible,(Driver.MQTT & SSL.IsChecked & !CreateCertificate.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & !CreateCertificate.IsChecked) | (Driver.AWS_x_IoT_x_Gateway & !CreateCertificate.IsChecked)")
        AddStr("ServerPFXCertificatePassword", "Server PFX Certificate Password", "The password for the serverpfx certificate file to load.", 20, "Visible,(Driver.MQTT & SSL.IsChecked & !CreateCertificate.IsChecked) | (Driver.Sparkplug_x_B & SSL.IsChecked & !CreateCertificate.IsChecked)  | (Driver.AWS_x_IoT_x_Gateway & !CreateCertificate.IsChecked)")
        ' The default is V311. Because SessionExpiryInterval requires V500, that entry stays
        ' hidden until the user changes this value.
        Me.AddEnum(Of MQTTProtcolVersions)("MQTTProtcolVersion", "Protocol Version", "The MQTT protocol version to use.", MQTTProtcolVersions.V311, "Visible,Driver.MQTT | Driver.Sparkplug_x_B")
        ' The default is built from the OEM short product name with spaces replaced by
        ' underscores, followed by "_Client". A short name of "My Server" gives
        ' "My_Server_Client".
        AddStr("ClientID", "Client ID", "The unique identifier the MQTT broker uses to track this connection. It must be unique per broker - two clients cannot be connected with the same Client ID at the same time.", OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Client", "Visible,Driver.MQTT | Driver.Sparkplug_x_B | Driver.AWS_x_IoT_x_Gateway")
    End Sub


End Class
