' Produces the header line for a CSV export of driver interfaces by joining a fixed, ordered list
' of column names with CSVDelimiter and splicing in the header text that the loaded UDI driver SDK
' supplies for its own driver types. The names are held once in a shared read-only array. The
' string is rebuilt on every call, so the UDI part reflects whatever SDK object is present at that
' moment. The splice point is a fixed array index, so the header lines up with the data rows only
' while three things agree: the list order, that index and the field order of the row writer.
Partial Friend Class OASDrivers

    ''' <summary>
    ''' The header row of the driver interfaces CSV export: one column a field of
    ''' ClassDriverInterface.GetCSVString, in its order, under the names the CSV import reads; the
    ''' columns of the installed UDI driver types stand after "Machine Name", as in the rows.
    ''' </summary>
    Friend Shared Function CSVDriverInterfaceHeaderString() As String
        ' Starts empty so that, with no UDI SDK loaded, nothing is spliced in and the header is
        ' just the fixed names joined in order, with exactly one delimiter at the splice point.
        Dim UDIColumns As String = ""
        ' Only the presence of the SDK object is tested. Its UDIsCSVHeaderString value is then
        ' used exactly as given, so which extra columns appear, and how they are separated from
        ' their neighbours, is decided entirely by that string.
        If OASUDI.m_UDIDriverSDK IsNot Nothing Then UDIColumns = OASUDI.m_UDIDriverSDK.UDIsCSVHeaderString
        ' Names at indexes 0 to 305 are joined first. The UDI text is appended next, with no
        ' delimiter in front of it. Then one delimiter and the remaining names from index 306 to
        ' the end are added. For example, with a comma delimiter, if index 305 holds P and index
        ' 306 holds Q, no UDI text gives "P,Q", while UDI text ",U1,U2" gives "P,U1,U2,Q". So only
        ' a leading delimiter in that text keeps its first column apart from P. The second Join's
        ' count is the array length minus 306, so the array must hold at least 306 names or
        ' String.Join throws ArgumentOutOfRangeException.
        Return String.Join(CSVDelimiter, DriverInterfaceCSVColumns, 0, 306) & UDIColumns & CSVDelimiter &
            String.Join(CSVDelimiter, DriverInterfaceCSVColumns, 306, DriverInterfaceCSVColumns.Length - 306)
    End Function

    ''' <summary>
    ''' Each entry's position is its column position in the export. The split index in the function
    ''' stays 306, so inserting or removing a name before that point changes which name the UDI
    ''' block is spliced after and shifts every later column. Adding names after it only lengthens
    ''' the tail that follows the UDI block. ReadOnly fixes the array reference, not its elements,
    ''' so individual entries could still be reassigned at run time. "Last Column" is the final
    ''' name, so it always ends the header line.
    ''' </summary>
    Private Shared ReadOnly DriverInterfaceCSVColumns() As String = { _
            "Name", "Driver", "Enable", "Enable By Tag", "Enable Tag", "Good Quality When Disabled", "Connection", _
            "Simulation", "IP Address", "Host", "TCP Port Number", "Serial Port Number", "Serial Port Name", _
            "Serial Type", "Baud Rate", "Data Bits", "Parity", "Stop Bits", "RTS Enable", "Modbus Type", _
            "Modbus Slave Device Address", "Modbus Ethernet Type", "Disable Nagle", "Enable Single Write", _
            "Enable Multiple Write", "Modbus Delay Between Packets", "Timeout", "Number Of Retries", _
            "Number Of Bad Messages To Offline", "Offline On Error", "Check To Return To Online Rate", "Simulate", _
            "AB Logix Processor Type", "AB Classic Processor Type", "Backplane", "Slot", "Gateway", _
            "AB Classic Driver", "Transaction Timeout", "Connection Timeout", "AB CSP TCP Port Number", _
            "AB EIP TCP Port Number", "Siemens Processor Type", "Siemens Link Type", "Siemens Rack", "Siemens Slot", _
            "MQTT Port", "SSL", "TLS Version", "UserName", "Password", "Keep Alive Time", "Session Expiry Interval", _
            "Reconnect Time", "MQTT Buffer Timeout", "MQTT Max Buffer Messages", "Retain Messages", "Azure Type", _
            "Schema Type", "Azure Event Hub Host", "Azure IoT Device ID", "Azure IoT Connection String", _
            "Azure IoT Hub URL", "Azure Partition Key", "Azure IoT Transport", "Azure Tenant Id", "Azure Client Id", _
            "Azure Client Secret", "Azure Schema Group", "Azure Schema GUID", "Create Certificate", _
            "Certificate File Path", "Private Key File Path", "PFX Certificate File Path", _
            "PFX Certificate Password", "Server Certificate File Path", "Server PFX Certificate File Path", _
            "Server PFX Certificate Password", "IoT End Point", "MQTT Protcol Version", "Client ID", _
            "AWS Broker Port", "Publish SpB Group ID Filter", "Publish SpB Edge Node ID Filter", _
            "Publish SpB Device ID Filter", "Publish Selected Tags", "Tags To Publish", "Publish Payload Name", _
            "Publish Include Payload Timestamp", "Publish Include Payload Timestamp In Each Value", _
            "Publish Payload Timestamp Id", "Publish Payload Timestamp Type", "Publish Payload Timestamp Format", _
            "Publish Include Payload Id", "Publish Payload Id Name", "Publish Payload Id", "Publish Values Id", _
            "Publish Tag Id", "Publish Value Id", "Publish Include Quality", "Publish Quality Id", _
            "Publish Include Timestamp", "Publish Timestamp Id", "Publish Timestamp Type", _
            "Publish Timestamp Format", "Publish Type", "Publish Interval", "Publish On Startup", _
            "Publish Trigger Tag", "Publish Digital Trigger Type", "Publish Time Of Day", _
            "Publish Latest Value Only", "Publish Boolean As Number", "Override Value When Bad Type", _
            "Override Value Hold Time", "Value When Bad", "Publish All Tags As One Topic", "Max Tags Per Publish", _
            "Publish Topic ID", "Publish Include Topic ID", "Include All Tags Each Publish", _
            "Include Tags For Period", "Include Tags Time", "OPCUA Server", "OPCUA EndPoint", _
            "OPCUA DomainName Security Override", "OPCUA Allow Invalid Certificate", "OPCUA Use Security", _
            "OPCUA Disable Endpoint Validation", "OPCUA Authentication Type", "OPCUA Username", "OPCUA Password", _
            "OPCUA PFX Certificate File Path", "OPCUA PFX Certificate Password", "OPCUA Watchdog Timeout", _
            "OPCUA Session Timeout", "OPCUA Operation Timeout", "OPCUA Publish Timeout", _
            "OPCUA Secure Channel Timeout", "OPCUA Max Keep Alive Time", "OPCUA Lifetime", _
            "OPCUA Max Notifications Per Publish", "OPCUA Priority", "OPCUA Watchdog Cycle Time", _
            "OPCUA Reconnect Delay", "OPCUA Reconnect Timeout", "OPCUA Default Namespace Index", "SpB Mode", _
            "SpB SCADA Host Mode", "SpB SCADA Host ID", "SpB Subscribe", "SpB Version", "SpB Reorder Timeout", _
            "Add Tags Automatically", "SpB Filter Groups", "SpB Filter Edge Nodes", "SpB Filter Devices", _
            "SpB Exclude Metrics", "MTConnect Enable", "MTConnect Add Tags Automatically", "MTConnect Live Data Url", _
            "Interval", "DB Provider", "DB Server Name", "Use Tag Value For DB Server Name", _
            "Tag For DB Server Name", "DB Enable SSL", "DB SSL Certificate", "DB SSL Key", "MySQL SSL Mode", _
            "Cassandra Port", "PostgreSQL Port", "SQL Server Port", "Oracle Port", "mySQL Port", "MariaDB Port", _
            "Oracle Use TNS Names File", "Oracle TNS Names Folder", "Database Name", _
            "Use Tag Value For Database Name", "Tag For Database Name", "Use WinNT Authentication", "DB User Name", _
            "DB Password", "Trust Server Certificate", "DB Connect Timeout", "DB Reconnect Time", "DB Timeout", _
            "Allow Writes", "Disable Writing Null Values", "Write Latest Value Only", "Single Write", _
            "Read After Write", "Enable Store and Forward", "Last In First Out", "Kafka Bootstrap Servers", _
            "Kafka Security Protocol", "Kafka SASL Mechanism", "Kafka SASL Username", "Kafka SASL Password", _
            "Kafka SSL CA Location", "Kafka SSL CA Pem", "Kafka SSL Certificate Location", _
            "Kafka SSL Certificate Pem", "Kafka SSL Key Location", "Kafka SSL Key Password", "Kafka SSL Key Pem", _
            "Kafka SSL Keystore Location", "Kafka SSL Keystore Password", "Kafka Acks", "Kafka Batch Num Messages", _
            "Kafka Batch Size", "Kafka Client Id", "Kafka Compression Type", "Kafka Linger Ms", _
            "Kafka Max In Flight", "Kafka Message Max Bytes", "Kafka Message Timeout Ms", _
            "Kafka Queue Buffering Max Kbytes", "Kafka Queue Buffering Max Messages", "Kafka Request Timeout Ms", _
            "Kafka Socket Connection Setup Timeout Ms", "Kafka Socket Keepalive Enable", "Kafka Socket Timeout Ms", _
            "Kafka Transaction Timeout Ms", "Kafka Automatically Create Topics", "Kafka Replication Factor", _
            "Kafka Number Partitions", "Kafka Enable Schema Registry", "Kafka Schema Registry Url", _
            "Kafka Schema Registry Username", "Kafka Schema Registry Api Key", "Kafka Failover Schema Registry Url", _
            "Kafka Failover Schema Registry Username", "Kafka Failover Schema Registry Api Key", _
            "Kafka Schema Subject Name", "Output Format", "Avro Schema", "Avro Schema Map", "Batched Messages", _
            "Kafka Force Avro Binary", "Enable Failover", "Failover IP Address", "Failover Host", _
            "Failover TCP Port Number", "Failover Serial Port Number", "Failover Serial Port Name", _
            "Failover Baud Rate", "Failover Data Bits", "Failover Parity", "Failover Stop Bits", _
            "Failover RTS Enable", "Failover Backplane", "Failover Slot", "Failover AB CSP TCP Port Number", _
            "Failover AB EIP TCP Port Number", "Failover Siemens Rack", "Failover Siemens Slot", _
            "Failover MQTT Port", "Failover UserName", "Failover Password", "Failover Azure Event Hub Host", _
            "Failover Azure IoT Device ID", "Failover Azure IoT Connection String", "Failover Azure IoT Hub URL", _
            "Failover Azure Partition Key", "Failover Azure IoT Transport", "Failover Azure Tenant Id", _
            "Failover Azure Client Id", "Failover Azure Client Secret", "Failover Azure Schema Group", _
            "Failover Azure Schema GUID", "Failover Create Certificate", "Failover Certificate File Path", _
            "Failover Private Key File Path", "Failover PFX Certificate File Path", _
            "Failover PFX Certificate Password", "Failover Server Certificate File Path", _
            "Failover Server PFX Certificate File Path", "Failover Server PFX Certificate Password", _
            "Failover IoT End Point", "Failover AWS Broker Port", "Failover OPCUA Server", "Failover OPCUA EndPoint", _
            "Failover OPCUA Use Security", "Failover OPCUA Authentication Type", "Failover OPCUA Username", _
            "Failover OPCUA Password", "Failover OPCUA PFX Certificate File Path", _
            "Failover OPCUA PFX Certificate Password", "Failover MTConnect Live Data Url", _
            "Kafka Failover Bootstrap Servers", "Kafka Failover Security Protocol", "Kafka Failover SASL Mechanism", _
            "Kafka Failover SASL Username", "Kafka Failover SASL Password", "Kafka Failover SSL CA Location", _
            "Kafka Failover SSL CA Pem", "Kafka Failover SSL Certificate Location", _
            "Kafka Failover SSL Certificate Pem", "Kafka Failover SSL Key Location", _
            "Kafka Failover SSL Key Password", "Kafka Failover SSL Key Pem", "Kafka Failover SSL Keystore Location", _
            "Kafka Failover SSL Keystore Password", "Machine Name", "Comm Bad", "Comm Bad Tag", "Comm Good", _
            "Comm Good Tag", "Comm Buffering", "Comm Buffering Tag", "Comm Bad Count", "Comm Bad Count Tag", _
            "Comm Bad Read Count", "Comm Bad Read Count Tag", "Comm Bad Time", "Comm Bad Time Tag", _
            "Comm Bad Write Count", "Comm Bad Write Count Tag", "Comm Good Count", "Comm Good Count Tag", _
            "Comm Good Read Count", "Comm Good Read Count Tag", "Comm Good Time", "Comm Good Time Tag", _
            "Comm Good Write Count", "Comm Good Write Count Tag", "Comm Count Reset", "Comm Count Reset Tag", _
            "Snowflake Transport Type", "Snowflake Account Identifier", "Snowflake Account Host Override", _
            "Snowflake User", "Snowflake Auth Type", "Snowflake Private Key Pem", "Snowflake Private Key Path", _
            "Snowflake Private Key Passphrase", "Snowflake Programmatic Access Token", _
            "Snowflake Ingest Host Override", "Snowflake Database", "Snowflake Schema Name", "Snowflake Table", _
            "Snowflake Pipe", "Snowflake Channel Name", "Snowflake Create Table If Missing", _
            "Snowflake Fail On Uncommitted Rows", "Snowflake Column Map", "Snowflake Max Request Bytes", _
            "Snowflake Max Latency Ms", "Snowflake Compression", "Snowflake Request Timeout Ms", _
            "Snowflake Max Retries", "Snowflake Retry Backoff Ms", "Snowflake Enable Validation", _
            "Snowflake Validation Interval", "Snowflake Validation Error Action", _
            "Snowflake Validation Rows Inserted", "Snowflake Validation Rows Inserted Tag", _
            "Snowflake Validation Rows Error Count", "Snowflake Validation Rows Error Count Tag", _
            "Snowflake Validation Last Error Message", "Snowflake Validation Last Error Message Tag", _
            "Snowflake Validation Latency Ms", "Snowflake Validation Latency Ms Tag", _
            "Snowflake Validation Last Committed Offset", "Snowflake Validation Last Committed Offset Tag", _
            "Snowflake Failover Account Identifier", "Snowflake Failover Account Host Override", _
            "Snowflake Failover User", "Snowflake Failover Private Key Pem", "Snowflake Failover Private Key Path", _
            "Snowflake Failover Private Key Passphrase", "Snowflake Failover Programmatic Access Token", _
            "Snowflake Failover Database", "Snowflake Failover Schema Name", "Snowflake Failover Table", _
            "Snowflake Failover Pipe", "Monitor Failover State", "Failover State Tag", "Force Failover By Tag", _
            "Force Failover Tag", "SNMP Port", "SNMP Version", "SNMP Read Community", "SNMP Write Community", _
            "SNMP V3 User", "SNMP V3 Auth Protocol", "SNMP V3 Auth Password", "SNMP V3 Priv Protocol", _
            "SNMP V3 Priv Password", "SNMP V3 Context Name", "SNMP Max OIDs Per Request", "SNMP Max Repetitions", _
            "SNMP Timeout", "SNMP Receive Traps", "SNMP Trap Port", "MongoDB Port", "InfluxDB Port", _
            "InfluxDB Version", "InfluxDB Url", "InfluxDB Bucket", "InfluxDB Org", "InfluxDB Token", "Url", _
            "Secret Key", "Amazon Region", "Cluster", "Access Key", "Redshift Port", "oBIX Lobby URL", _
            "Failover oBIX Lobby URL", "oBIX Version", "oBIX Binding", "oBIX Encoding", "oBIX Read Mode", _
            "oBIX Watch Lease", "oBIX Max Items Per Request", "oBIX Import Alarms", "oBIX Alarm Subject Href", _
            "oBIX Alarm Type", "oBIX Alarm Group Source", "oBIX Alarm Group", "oBIX Alarm Group Child", _
            "oBIX Alarm Priority Child", "oBIX Alarm Default Priority", "oBIX Alarm Ack Remote", _
            "BACnet Local Address", "BACnet Local Port", "BACnet Use BBMD", "BACnet BBMD Address", _
            "BACnet BBMD Time To Live", "BACnet Discovery Cache Lifetime", "BACnet Enable COV", _
            "BACnet COV Lifetime", "BACnet Max Objects Per Read", "Last Column"}

End Class
