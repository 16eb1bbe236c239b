' Declares a flat settings message that Newtonsoft.Json reads and writes field by field, with no
' constructor, validation or logic in this declaration. Each public field carries a JsonProperty
' attribute that fixes its JSON key, and every attribute also sets NullValueHandling.Ignore. As a
' result, a field left as Nothing is omitted on output and a JSON null leaves the field untouched
' on input. One instance can therefore carry only the keys that matter for one connection, such as
' serial, Modbus, MQTT, database, Kafka, SNMP or oBIX, and leave the rest absent. Most fields are
' typed Object, so the boxed runtime type of each value depends on the JSON token that arrived,
' and callers must convert before use.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Partial Public Class Driver
        ''' <summary>
        ''' This is the only key written in lowercase. On input, Newtonsoft first looks for an exact
        ''' key match and then falls back to a case-insensitive one, so "name", "Name" and "NAME"
        ''' all bind here. Output always uses "name". The field is typed String, so unlike the
        ''' Object fields it does not keep a boxed token of arbitrary type.
        ''' </summary>
        <JsonProperty(PropertyName:="name", NullValueHandling:=NullValueHandling.Ignore)>
        Public Name As String
        ''' <summary>
        ''' Holds whatever token the "Driver" key carried: a JSON string arrives as a String, a
        ''' whole number as a boxed Int64, and a nested object as a JObject. This type limits the
        ''' value to no fixed set, so any code that branches on it has to convert and compare
        ''' itself, for example with CStr, rather than rely on a typed enum.
        ''' </summary>
        <JsonProperty(PropertyName:="Driver", NullValueHandling:=NullValueHandling.Ignore)>
        Public Driver As Object
        ''' <summary>
        ''' A JSON true arrives as a boxed Boolean, but a quoted "true" arrives as a String, because
        ''' an Object field keeps the token type. CBool accepts both forms. DirectCast(Enable,
        ''' Boolean) throws InvalidCastException on the String form.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable", NullValueHandling:=NullValueHandling.Ignore)>
        Public Enable As Object
        ''' <summary>
        ''' Enable_By_Tag and Enable_Tag are separate keys, and nothing here links them. A payload
        ''' may send either one alone, and a missing key leaves its field as Nothing, so each must
        ''' be checked for Nothing on its own before use.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_By_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public EnableByTag As Object
        <JsonProperty(PropertyName:="Enable_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public EnableTag As Object
        ''' <summary>
        ''' Absence and false are different states here. If the key is missing, the field stays
        ''' Nothing, and it is omitted again when the object is written back. Only an explicit false
        ''' yields a boxed Boolean False.
        ''' </summary>
        <JsonProperty(PropertyName:="Good_Quality_When_Disabled", NullValueHandling:=NullValueHandling.Ignore)>
        Public GoodQualityWhenDisabled As Object
        ''' <summary>
        ''' Connection and Simulation each bind only their own key. Neither value affects how the
        ''' other fields are read, because Newtonsoft fills every field present in the payload no
        ''' matter which connection kind it names.
        ''' </summary>
        <JsonProperty(PropertyName:="Connection", NullValueHandling:=NullValueHandling.Ignore)>
        Public Connection As Object
        <JsonProperty(PropertyName:="Simulation", NullValueHandling:=NullValueHandling.Ignore)>
        Public Simulation As Object
        ''' <summary>
        ''' IP_Address and Host go into separate fields. When a payload carries both, both are kept
        ''' as sent, and this type does not choose between them.
        ''' </summary>
        <JsonProperty(PropertyName:="IP_Address", NullValueHandling:=NullValueHandling.Ignore)>
        Public IPAddress As Object
        <JsonProperty(PropertyName:="Host", NullValueHandling:=NullValueHandling.Ignore)>
        Public Host As Object
        ''' <summary>
        ''' Worked example: "TCP_Port_Number": 502 deserializes as a boxed Int64 502, "502" as a
        ''' String, and 502.0 as a Double. CInt turns each of them into 502.
        ''' DirectCast(TCPPortNumber, Integer) fails on all three, because none of the boxes holds
        ''' an Integer. No range check runs on input, so 70000 is stored as received.
        ''' </summary>
        <JsonProperty(PropertyName:="TCP_Port_Number", NullValueHandling:=NullValueHandling.Ignore)>
        Public TCPPortNumber As Object
        ''' <summary>
        ''' Serial_Port_Number and Serial_Port_Name are independent keys, and nothing here checks
        ''' that they agree. A payload that sends both keeps both, and a payload that sends neither
        ''' leaves both as Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Serial_Port_Number", NullValueHandling:=NullValueHandling.Ignore)>
        Public SerialPortNumber As Object
        <JsonProperty(PropertyName:="Serial_Port_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public SerialPortName As Object
        <JsonProperty(PropertyName:="Serial_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public SerialType As Object
        ''' <summary>
        ''' Baud_Rate is not checked against any list of rates. A negative number, a fraction or a
        ''' text value is stored exactly as received and only fails later, when a consumer converts
        ''' or applies it.
        ''' </summary>
        <JsonProperty(PropertyName:="Baud_Rate", NullValueHandling:=NullValueHandling.Ignore)>
        Public BaudRate As Object
        <JsonProperty(PropertyName:="Data_Bits", NullValueHandling:=NullValueHandling.Ignore)>
        Public DataBits As Object
        ''' <summary>
        ''' Parity and the following Stop_Bits may arrive as names or as numbers, depending on the
        ''' sender. A string such as "None" stays a String and a number stays an Int64, so code that
        ''' maps them onto an enum must handle both token types.
        ''' </summary>
        <JsonProperty(PropertyName:="Parity", NullValueHandling:=NullValueHandling.Ignore)>
        Public Parity As Object
        <JsonProperty(PropertyName:="Stop_Bits", NullValueHandling:=NullValueHandling.Ignore)>
        Public StopBits As Object
        ''' <summary>
        ''' RTS_Enable follows the same Boolean rule as Enable: true arrives as a Boolean, while
        ''' "true" or 1 arrive as a String or an Int64. A conversion such as CBool is needed before
        ''' testing it.
        ''' </summary>
        <JsonProperty(PropertyName:="RTS_Enable", NullValueHandling:=NullValueHandling.Ignore)>
        Public RTSEnable As Object
        ''' <summary>
        ''' The Modbus_ keys, together with Disable_Nagle, Enable_Single_Write and
        ''' Enable_Multiple_Write, are each optional on input. A message that omits them is written
        ''' back without them, so a receiver must treat absence as not supplied rather than as false
        ''' or zero.
        ''' </summary>
        <JsonProperty(PropertyName:="Modbus_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public ModbusType As Object
        ''' <summary>
        ''' The slave address is not range-checked here. "Modbus_Slave_Device_Address": 1 gives a
        ''' boxed Int64 1, and a value such as 300 or -1 is stored just as readily, so any limit
        ''' must be enforced where the value is used.
        ''' </summary>
        <JsonProperty(PropertyName:="Modbus_Slave_Device_Address", NullValueHandling:=NullValueHandling.Ignore)>
        Public ModbusSlaveDeviceAddress As Object
        <JsonProperty(PropertyName:="Modbus_Ethernet_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public ModbusEthernetType As Object
        <JsonProperty(PropertyName:="Disable_Nagle", NullValueHandling:=NullValueHandling.Ignore)>
        Public DisableNagle As Object
        <JsonProperty(PropertyName:="Enable_Single_Write", NullValueHandling:=NullValueHandling.Ignore)>
        Public EnableSingleWrite As Object
        <JsonProperty(PropertyName:="Enable_Multiple_Write", NullValueHandling:=NullValueHandling.Ignore)>
        Public EnableMultipleWrite As Object
        ''' <summary>
        ''' The key name gives no unit, and none is enforced here. The number is stored as the
        ''' sender wrote it: an Int64 for a whole number and a Double when it has a fraction or a
        ''' decimal point.
        ''' </summary>
        <JsonProperty(PropertyName:="Modbus_Delay_Between_Packets", NullValueHandling:=NullValueHandling.Ignore)>
        Public ModbusDelayBetweenPackets As Object
        ''' <summary>
        ''' This general Timeout is one of several timeout keys, alongside Transaction_Timeout,
        ''' Connection_Timeout, DB_Timeout, SNMP_Timeout and the OPCUA_ timeouts. Each field binds
        ''' only its own key, so a payload's "Timeout" never fills any of the others.
        ''' </summary>
        <JsonProperty(PropertyName:="Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public Timeout As Object
        ''' <summary>
        ''' Worked example: "Number_Of_Retries": 3 arrives as an Int64 3, but 3.0 arrives as a
        ''' Double 3. DirectCast(NumberOfRetries, Long) would throw for the second form, while CLng
        ''' converts either one.
        ''' </summary>
        <JsonProperty(PropertyName:="Number_Of_Retries", NullValueHandling:=NullValueHandling.Ignore)>
        Public NumberOfRetries As Object
        <JsonProperty(PropertyName:="Number_Of_Bad_Messages_To_Offline", NullValueHandling:=NullValueHandling.Ignore)>
        Public NumberOfBadMessagesToOffline As Object
        <JsonProperty(PropertyName:="Offline_On_Error", NullValueHandling:=NullValueHandling.Ignore)>
        Public OfflineOnError As Object
        ''' <summary>
        ''' Like the other numeric settings, this rate can be zero or negative after
        ''' deserialization, because nothing between the JSON and the field checks it.
        ''' </summary>
        <JsonProperty(PropertyName:="Check_To_Return_To_Online_Rate", NullValueHandling:=NullValueHandling.Ignore)>
        Public CheckToReturnToOnlineRate As Object
        <JsonProperty(PropertyName:="Simulate", NullValueHandling:=NullValueHandling.Ignore)>
        Public Simulate As Object
        ''' <summary>
        ''' AB_Logix_Processor_Type and AB_Classic_Processor_Type are two distinct keys. Both can be
        ''' present at once, and each keeps its own token type, so a consumer choosing between them
        ''' must decide which one applies.
        ''' </summary>
        <JsonProperty(PropertyName:="AB_Logix_Processor_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public ABLogixProcessorType As Object
        <JsonProperty(PropertyName:="AB_Classic_Processor_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public ABClassicProcessorType As Object
        ''' <summary>
        ''' Backplane, Slot and Gateway are generic key names with no prefix. Any payload that uses
        ''' these keys binds here, whatever connection kind the rest of the message describes.
        ''' </summary>
        <JsonProperty(PropertyName:="Backplane", NullValueHandling:=NullValueHandling.Ignore)>
        Public Backplane As Object
        <JsonProperty(PropertyName:="Slot", NullValueHandling:=NullValueHandling.Ignore)>
        Public Slot As Object
        <JsonProperty(PropertyName:="Gateway", NullValueHandling:=NullValueHandling.Ignore)>
        Public Gateway As Object
        ''' <summary>
        ''' The field is named ABDriver, but its key is AB_Classic_Driver. Only the PropertyName
        ''' travels in JSON, so renaming the field changes nothing on the wire. Editing the
        ''' PropertyName breaks every existing payload that uses the old key.
        ''' </summary>
        <JsonProperty(PropertyName:="AB_Classic_Driver", NullValueHandling:=NullValueHandling.Ignore)>
        Public ABDriver As Object
        ''' <summary>
        ''' Transaction_Timeout and Connection_Timeout are separate from the plain Timeout key
        ''' above. A message may carry all three, each with its own value and token type.
        ''' </summary>
        <JsonProperty(PropertyName:="Transaction_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public TransactionTimeout As Object
        <JsonProperty(PropertyName:="Connection_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public ConnectionTimeout As Object
        ''' <summary>
        ''' These two port keys sit alongside TCP_Port_Number and its failover counterparts. A port
        ''' sent under one key never appears in another field, so code reading a port must pick the
        ''' key that matches the connection in use.
        ''' </summary>
        <JsonProperty(PropertyName:="AB_CSP_TCP_Port_Number", NullValueHandling:=NullValueHandling.Ignore)>
        Public AB_CSP_TCPPortNumber As Object
        <JsonProperty(PropertyName:="AB_EIP_TCP_Port_Number", NullValueHandling:=NullValueHandling.Ignore)>
        Public AB_EIP_TCPPortNumber As Object
        ''' <summary>
        ''' The Siemens_ keys bind as received. Rack and slot arrive as boxed Int64 values when sent
        ''' as whole numbers, and no check ties them to the processor or link type.
        ''' </summary>
        <JsonProperty(PropertyName:="Siemens_Processor_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public SiemensProcessorType As Object
        <JsonProperty(PropertyName:="Siemens_Link_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public SiemensLinkType As Object
        <JsonProperty(PropertyName:="Siemens_Rack", NullValueHandling:=NullValueHandling.Ignore)>
        Public SiemensRack As Object
        <JsonProperty(PropertyName:="Siemens_Slot", NullValueHandling:=NullValueHandling.Ignore)>
        Public SiemensSlot As Object
        ''' <summary>
        ''' MQTT_Port, AWS_Broker_Port and TCP_Port_Number are three separate keys. A payload that
        ''' sets only one leaves the other two as Nothing, and they are omitted again on output.
        ''' </summary>
        <JsonProperty(PropertyName:="MQTT_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public MQTTPort As Object
        ''' <summary>
        ''' SSL and TLS_Version are independent. One can be present without the other, and a
        ''' TLS_Version sent as 1.2 arrives as a Double while "1.2" stays a String.
        ''' </summary>
        <JsonProperty(PropertyName:="SSL", NullValueHandling:=NullValueHandling.Ignore)>
        Public SSL As Object
        <JsonProperty(PropertyName:="TLS_Version", NullValueHandling:=NullValueHandling.Ignore)>
        Public TLSVersion As Object
        ''' <summary>
        ''' UserName and Password bind only to their exact keys, matched case-insensitively. The
        ''' similarly named OPCUA_Username, DB_User_Name and Failover_UserName keys fill their own
        ''' fields instead.
        ''' </summary>
        <JsonProperty(PropertyName:="UserName", NullValueHandling:=NullValueHandling.Ignore)>
        Public UserName As Object
        ''' <summary>
        ''' NullValueHandling.Ignore drops only Nothing, so this field is written out whenever it
        ''' holds any value. To leave it out of serialized output, assign Nothing before
        ''' serializing.
        ''' </summary>
        <JsonProperty(PropertyName:="Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Password As Object
        ''' <summary>
        ''' Keep_Alive_Time, Session_Expiry_Interval and Reconnect_Time carry no unit or bounds
        ''' here. Each is stored as the numeric or text token received and must be converted by its
        ''' consumer.
        ''' </summary>
        <JsonProperty(PropertyName:="Keep_Alive_Time", NullValueHandling:=NullValueHandling.Ignore)>
        Public KeepAliveTime As Object
        <JsonProperty(PropertyName:="Session_Expiry_Interval", NullValueHandling:=NullValueHandling.Ignore)>
        Public SessionExpiryInterval As Object
        <JsonProperty(PropertyName:="Reconnect_Time", NullValueHandling:=NullValueHandling.Ignore)>
        Public ReconnectTime As Object
        ''' <summary>
        ''' MQTT_Buffer_Timeout and MQTT_Max_Buffer_Messages are independent settings. A zero or
        ''' negative value passes through deserialization unchanged.
        ''' </summary>
        <JsonProperty(PropertyName:="MQTT_Buffer_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public MQTTBufferTimeout As Object
        <JsonProperty(PropertyName:="MQTT_Max_Buffer_Messages", NullValueHandling:=NullValueHandling.Ignore)>
        Public MQTTMaxBufferMessages As Object
        ''' <summary>
        ''' Retain_Messages follows the Boolean rule shown for Enable: the token type of the sent
        ''' value, whether Boolean, String or Int64, is what the field holds.
        ''' </summary>
        <JsonProperty(PropertyName:="Retain_Messages", NullValueHandling:=NullValueHandling.Ignore)>
        Public RetainMessages As Object
        ''' <summary>
        ''' These field names keep the underscores of their keys, unlike most neighbouring fields.
        ''' The wire key comes from PropertyName either way, so the naming style of the field has no
        ''' effect on serialization.
        ''' </summary>
        <JsonProperty(PropertyName:="Azure_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Azure_Type As Object
        <JsonProperty(PropertyName:="Schema_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Schema_Type As Object
        <JsonProperty(PropertyName:="Azure_Event_Hub_Host", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureEventHubHost As Object
        <JsonProperty(PropertyName:="Azure_IoT_Device_ID", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureIoTDeviceID As Object
        ''' <summary>
        ''' When JsonSerializer.Populate or JsonConvert.PopulateObject applies a payload to an
        ''' existing instance, a null for this key does not clear a value already held, because
        ''' Ignore skips nulls on input. Only a non-null value replaces it. The same holds for every
        ''' other field here.
        ''' </summary>
        <JsonProperty(PropertyName:="Azure_IoT_Connection_String", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureIoTConnectionString As Object
        <JsonProperty(PropertyName:="Azure_IoT_Hub_URL", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureIoTHubURL As Object
        <JsonProperty(PropertyName:="Azure_Partition_Key", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzurePartitionKey As Object
        <JsonProperty(PropertyName:="Azure_IoT_Transport", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureIoTTransport As Object
        ''' <summary>
        ''' Azure_Tenant_Id, Azure_Client_Id and Azure_Client_Secret bind independently. A payload
        ''' may supply any subset, and each missing one stays Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Azure_Tenant_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureTenantId As Object
        <JsonProperty(PropertyName:="Azure_Client_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureClientId As Object
        ''' <summary>
        ''' Like Password, this field is serialized whenever it is not Nothing. Clearing it before
        ''' writing the object out means assigning Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Azure_Client_Secret", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureClientSecret As Object
        ''' <summary>
        ''' Azure_Schema_Group and Azure_Schema_GUID are stored as sent. A GUID arrives as a String,
        ''' not a System.Guid, because the field is typed Object and the JSON token is text.
        ''' </summary>
        <JsonProperty(PropertyName:="Azure_Schema_Group", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureSchemaGroup As Object
        <JsonProperty(PropertyName:="Azure_Schema_GUID", NullValueHandling:=NullValueHandling.Ignore)>
        Public AzureSchemaGUID As Object
        ''' <summary>
        ''' Create_Certificate sits beside several file path keys. The paths are stored as strings,
        ''' and nothing here checks that the files exist or that the paths agree with the
        ''' Create_Certificate value.
        ''' </summary>
        <JsonProperty(PropertyName:="Create_Certificate", NullValueHandling:=NullValueHandling.Ignore)>
        Public CreateCertificate As Object
        <JsonProperty(PropertyName:="Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public CertificateFilePath As Object
        <JsonProperty(PropertyName:="Private_Key_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public PrivateKeyFilePath As Object
        ''' <summary>
        ''' PFX_Certificate_File_Path and PFX_Certificate_Password are separate keys. A path without
        ''' a password, or a password without a path, deserializes without error.
        ''' </summary>
        <JsonProperty(PropertyName:="PFX_Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public PFXCertificateFilePath As Object
        <JsonProperty(PropertyName:="PFX_Certificate_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public PFXCertificatePassword As Object
        ''' <summary>
        ''' The Server_ certificate keys mirror the client certificate keys above under different
        ''' names. Each binds only to its own key.
        ''' </summary>
        <JsonProperty(PropertyName:="Server_Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public ServerCertificateFilePath As Object
        <JsonProperty(PropertyName:="Server_PFX_Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public ServerPFXCertificateFilePath As Object
        <JsonProperty(PropertyName:="Server_PFX_Certificate_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public ServerPFXCertificatePassword As Object
        ''' <summary>
        ''' IoT_End_Point is a separate key from Host, IP_Address and Url, so an endpoint sent here
        ''' is not visible through those fields.
        ''' </summary>
        <JsonProperty(PropertyName:="IoT_End_Point", NullValueHandling:=NullValueHandling.Ignore)>
        Public IoTEndPoint As Object
        ''' <summary>
        ''' The key is matched as spelled here, letter for letter apart from case. A payload must
        ''' use this exact spelling for the value to bind, because a key that matches no field is
        ''' skipped silently under Newtonsoft's default MissingMemberHandling.Ignore.
        ''' </summary>
        <JsonProperty(PropertyName:="MQTT_Protcol_Version", NullValueHandling:=NullValueHandling.Ignore)>
        Public MQTTProtcolVersion As Object
        ''' <summary>
        ''' Client_ID and Kafka_Client_Id are distinct keys. A value sent under one does not fill
        ''' the other.
        ''' </summary>
        <JsonProperty(PropertyName:="Client_ID", NullValueHandling:=NullValueHandling.Ignore)>
        Public ClientID As Object
        <JsonProperty(PropertyName:="AWS_Broker_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public AWSBrokerPort As Object
        ''' <summary>
        ''' These three Publish_SpB_ filters are typed Object, so a single string and an array both
        ''' bind. An array arrives as a JArray. The SpB_Filter_ keys below are typed String() and
        ''' accept only arrays.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_SpB_Group_ID_Filter", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_SpB_Group_ID_Filter As Object
        <JsonProperty(PropertyName:="Publish_SpB_Edge_Node_ID_Filter", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_SpB_Edge_Node_ID_Filter As Object
        <JsonProperty(PropertyName:="Publish_SpB_Device_ID_Filter", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_SpB_Device_ID_Filter As Object
        ''' <summary>
        ''' Publish_Selected_Tags and Tags_To_Publish are independent. Either may be present without
        ''' the other, and nothing here requires the list to be non-empty when the first is true.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Selected_Tags", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Selected_Tags As Object
        ''' <summary>
        ''' Typed List(Of TagAndId), so each array element is deserialized into a TagAndId instead
        ''' of being kept as raw JSON. The field has no initializer, so a JSON array always yields a
        ''' new list. An empty array gives a list with zero items, while an absent key or a null
        ''' leaves Nothing. Callers must therefore tell Nothing apart from an empty list.
        ''' </summary>
        <JsonProperty(PropertyName:="Tags_To_Publish", NullValueHandling:=NullValueHandling.Ignore)>
        Public Tags_To_Publish As List(Of TagAndId)
        ''' <summary>
        ''' The Publish_Payload_ and Publish_Include_ keys that follow are flat siblings, not a
        ''' nested object. Each include flag and its matching name or id key are separate fields,
        ''' and neither is required when the other is present.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Payload_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Payload_Name As Object
        <JsonProperty(PropertyName:="Publish_Include_Payload_Timestamp", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Include_Payload_Timestamp As Object
        <JsonProperty(PropertyName:="Publish_Include_Payload_Timestamp_In_Each_Value", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Include_Payload_Timestamp_In_Each_Value As Object
        ''' <summary>
        ''' Publish_Payload_Timestamp_Id, _Type and _Format describe one timestamp, but they bind
        ''' separately. Any of them may be Nothing while the others are set.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Payload_Timestamp_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Payload_Timestamp_Id As Object
        <JsonProperty(PropertyName:="Publish_Payload_Timestamp_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Payload_Timestamp_Type As Object
        <JsonProperty(PropertyName:="Publish_Payload_Timestamp_Format", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Payload_Timestamp_Format As Object
        <JsonProperty(PropertyName:="Publish_Include_Payload_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Include_Payload_Id As Object
        <JsonProperty(PropertyName:="Publish_Payload_Id_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Payload_Id_Name As Object
        ''' <summary>
        ''' Publish_Payload_Id, Publish_Values_Id, Publish_Tag_Id and Publish_Value_Id are four
        ''' distinct keys. Each is held as sent, usually a String, and is written back only if it is
        ''' not Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Payload_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Payload_Id As Object
        <JsonProperty(PropertyName:="Publish_Values_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Values_Id As Object
        <JsonProperty(PropertyName:="Publish_Tag_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Tag_Id As Object
        <JsonProperty(PropertyName:="Publish_Value_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Value_Id As Object
        ''' <summary>
        ''' Publish_Include_Quality and Publish_Quality_Id are independent fields. A quality id
        ''' supplied while the include flag is absent or false is still stored and still serialized.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Include_Quality", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Include_Quality As Object
        <JsonProperty(PropertyName:="Publish_Quality_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Quality_Id As Object
        <JsonProperty(PropertyName:="Publish_Include_Timestamp", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Include_Timestamp As Object
        <JsonProperty(PropertyName:="Publish_Timestamp_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Timestamp_Id As Object
        ''' <summary>
        ''' Publish_Timestamp_Type and Publish_Timestamp_Format apply alongside
        ''' Publish_Include_Timestamp. All three keep the token type the sender used, so a format
        ''' given as text stays a String.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Timestamp_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Timestamp_Type As Object
        <JsonProperty(PropertyName:="Publish_Timestamp_Format", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Timestamp_Format As Object
        ''' <summary>
        ''' Publish_Type selects nothing in this class. It is stored as received, and the trigger
        ''' keys below are filled whether or not they match it.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Type As Object
        ''' <summary>
        ''' Publish_Interval has no unit or minimum enforced here. For example, 0 arrives as an
        ''' Int64 0 and 0.5 as a Double 0.5, and each is kept unchanged.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Interval", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Interval As Object
        <JsonProperty(PropertyName:="Publish_On_Startup", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_On_Startup As Object
        ''' <summary>
        ''' Publish_Trigger_Tag and Publish_Digital_Trigger_Type are two separate keys. Either can
        ''' be present or absent regardless of the other.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Trigger_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Trigger_Tag As Object
        <JsonProperty(PropertyName:="Publish_Digital_Trigger_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Digital_Trigger_Type As Object
        ''' <summary>
        ''' Under Newtonsoft's default DateParseHandling.DateTime, a string that looks like an ISO
        ''' 8601 date is turned into a boxed DateTime when the target is Object. This field may
        ''' therefore hold a DateTime rather than the original String, and writing it back can
        ''' change its text form.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Time_of_Day", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Time_of_Day As Object
        <JsonProperty(PropertyName:="Publish_Latest_Value_Only", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Latest_Value_Only As Object
        <JsonProperty(PropertyName:="Publish_Boolean_As_Number", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Boolean_As_Number As Object
        ''' <summary>
        ''' Override_Value_When_Bad_Type, Override_Value_Hold_Time and Value_When_Bad are filled
        ''' independently. A hold time or replacement value is kept even when the override type is
        ''' absent.
        ''' </summary>
        <JsonProperty(PropertyName:="Override_Value_When_Bad_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Override_Value_When_Bad_Type As Object
        <JsonProperty(PropertyName:="Override_Value_Hold_Time", NullValueHandling:=NullValueHandling.Ignore)>
        Public Override_Value_Hold_Time As Object
        ''' <summary>
        ''' Worked example: Value_When_Bad keeps the token type of the replacement value that was
        ''' sent. The values 0, 0.0, false and "0" arrive as a boxed Int64, Double, Boolean and
        ''' String respectively, so comparing or writing it needs a conversion suited to the target
        ''' tag.
        ''' </summary>
        <JsonProperty(PropertyName:="Value_When_Bad", NullValueHandling:=NullValueHandling.Ignore)>
        Public Value_When_Bad As Object
        <JsonProperty(PropertyName:="Publish_All_Tags_As_One_Topic", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_All_Tags_As_One_Topic As Object
        ''' <summary>
        ''' No positivity check runs here. For example, "Max_Tags_Per_Publish": 0 or -1 is stored as
        ''' an Int64 and only matters to whatever code reads it.
        ''' </summary>
        <JsonProperty(PropertyName:="Max_Tags_Per_Publish", NullValueHandling:=NullValueHandling.Ignore)>
        Public MaxTagsPerPublish As Object
        ''' <summary>
        ''' Publish_Topic_ID and Publish_Include_Topic_Id are separate keys. Their names differ in
        ''' case after "Id", which does not matter on input, because the case-insensitive fallback
        ''' would bind either spelling of each key.
        ''' </summary>
        <JsonProperty(PropertyName:="Publish_Topic_ID", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Topic_ID As Object
        <JsonProperty(PropertyName:="Publish_Include_Topic_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Publish_Include_Topic_Id As Object
        ''' <summary>
        ''' Include_All_Tags_Each_Publish, Include_Tags_For_Period and Include_Tags_Time bind
        ''' independently. A time value is stored even when the period flag is absent.
        ''' </summary>
        <JsonProperty(PropertyName:="Include_All_Tags_Each_Publish", NullValueHandling:=NullValueHandling.Ignore)>
        Public Include_All_Tags_Each_Publish As Object
        <JsonProperty(PropertyName:="Include_Tags_For_Period", NullValueHandling:=NullValueHandling.Ignore)>
        Public Include_Tags_For_Period As Object
        <JsonProperty(PropertyName:="Include_Tags_Time", NullValueHandling:=NullValueHandling.Ignore)>
        Public Include_Tags_Time As Object
        ''' <summary>
        ''' The OPCUA_ keys that follow keep their own token types. Timeouts and counts arrive as
        ''' Int64 or Double, flags as Boolean, and names and paths as String.
        ''' </summary>
        <JsonProperty(PropertyName:="OPCUA_Server", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAServer As Object
        <JsonProperty(PropertyName:="OPCUA_EndPoint", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAEndPoint As Object
        <JsonProperty(PropertyName:="OPCUA_DomainName_Security_Override", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUADomainNameSecurityOverride As Object
        ''' <summary>
        ''' The field is named AllowInvalidCertificate, but its key is
        ''' OPCUA_Allow_Invalid_Certificate. Payloads must use the key, and renaming the field
        ''' leaves the wire format unchanged.
        ''' </summary>
        <JsonProperty(PropertyName:="OPCUA_Allow_Invalid_Certificate", NullValueHandling:=NullValueHandling.Ignore)>
        Public AllowInvalidCertificate As Object
        <JsonProperty(PropertyName:="OPCUA_Use_Security", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAUseSecurity As Object
        <JsonProperty(PropertyName:="OPCUA_Disable_Endpoint_Validation", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUADisableEndpointValidation As Object
        ''' <summary>
        ''' OPCUA_Authentication_Type does not gate the credential keys below. Username, password
        ''' and PFX values are stored whenever they are sent, whatever the authentication type says.
        ''' </summary>
        <JsonProperty(PropertyName:="OPCUA_Authentication_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAAuthenticationType As Object
        <JsonProperty(PropertyName:="OPCUA_Username", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAUsername As Object
        ''' <summary>
        ''' Like the other secret-bearing keys, OPCUA_Password and the OPCUA PFX password are
        ''' written out whenever they are not Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="OPCUA_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAPassword As Object
        <JsonProperty(PropertyName:="OPCUA_PFX_Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAPFXCertificateFilePath As Object
        <JsonProperty(PropertyName:="OPCUA_PFX_Certificate_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAPFXCertificatePassword As Object
        ''' <summary>
        ''' The OPCUA_ timeout and lifetime keys from here down have no unit or relation enforced
        ''' between them. A session timeout shorter than a watchdog timeout deserializes without
        ''' complaint.
        ''' </summary>
        <JsonProperty(PropertyName:="OPCUA_Watchdog_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAWatchdogTimeout As Object
        <JsonProperty(PropertyName:="OPCUA_Session_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUASessionTimeout As Object
        <JsonProperty(PropertyName:="OPCUA_Operation_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAOperationTimeout As Object
        <JsonProperty(PropertyName:="OPCUA_Publish_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAPublishTimeout As Object
        <JsonProperty(PropertyName:="OPCUA_Secure_Channel_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUASecureChannelTimeout As Object
        <JsonProperty(PropertyName:="OPCUA_Max_Keep_Alive_Time", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAMaxKeepAliveTime As Object
        <JsonProperty(PropertyName:="OPCUA_Lifetime", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUALifetime As Object
        ''' <summary>
        ''' OPCUA_Max_Notifications_Per_Publish and OPCUA_Priority are stored as received. A zero, a
        ''' negative number or a text value passes through unchanged.
        ''' </summary>
        <JsonProperty(PropertyName:="OPCUA_Max_Notifications_Per_Publish", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAMaxNotificationsPerPublish As Object
        <JsonProperty(PropertyName:="OPCUA_Priority", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAPriority As Object
        <JsonProperty(PropertyName:="OPCUA_Watchdog_Cycle_Time", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAWatchdogCycleTime As Object
        <JsonProperty(PropertyName:="OPCUA_Reconnect_Delay", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAReconnectDelay As Object
        <JsonProperty(PropertyName:="OPCUA_Reconnect_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUAReconnectTimeout As Object
        ''' <summary>
        ''' OPCUA_Default_Namespace_Index is not range-checked. For example, 2 arrives as an Int64
        ''' 2, and a string "2" stays a String.
        ''' </summary>
        <JsonProperty(PropertyName:="OPCUA_Default_Namespace_Index", NullValueHandling:=NullValueHandling.Ignore)>
        Public OPCUADefaultNamespaceIndex As Object
        ''' <summary>
        ''' The SpB_ scalar keys are typed Object and bind like the rest. The four SpB_Filter_ and
        ''' SpB_Exclude_ keys further down are typed String() instead.
        ''' </summary>
        <JsonProperty(PropertyName:="SpB_Mode", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBMode As Object
        <JsonProperty(PropertyName:="SpB_SCADA_Host_Mode", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBSCADAHostMode As Object
        <JsonProperty(PropertyName:="SpB_SCADA_Host_ID", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBSCADAHostID As Object
        <JsonProperty(PropertyName:="SpB_Subscribe", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBSubscribe As Object
        <JsonProperty(PropertyName:="SpB_Version", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBVersion As Object
        <JsonProperty(PropertyName:="SpB_Reorder_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBReorderTimeout As Object
        ''' <summary>
        ''' Add_Tags_Automatically is a distinct key from MTConnect_Add_Tags_Automatically. Each
        ''' flag fills only its own field.
        ''' </summary>
        <JsonProperty(PropertyName:="Add_Tags_Automatically", NullValueHandling:=NullValueHandling.Ignore)>
        Public AddTagsAutomatically As Object
        ''' <summary>
        ''' Typed as a string array, so a JSON array of strings binds element by element, and an
        ''' empty array gives a zero-length array. An absent key or a null leaves Nothing, so
        ''' Nothing and a zero-length array are different inputs here. A bare string that is not
        ''' wrapped in an array cannot convert to String() and makes deserialization throw.
        ''' </summary>
        <JsonProperty(PropertyName:="SpB_Filter_Groups", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBFilterGroups As String()
        <JsonProperty(PropertyName:="SpB_Filter_Edge_Nodes", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBFilterEdgeNodes As String()
        ''' <summary>
        ''' SpB_Filter_Devices follows the same array rules as SpB_Filter_Groups. On output, a
        ''' zero-length array is written as an empty JSON array rather than omitted, because only
        ''' Nothing is dropped.
        ''' </summary>
        <JsonProperty(PropertyName:="SpB_Filter_Devices", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBFilterDevices As String()
        ''' <summary>
        ''' SpB_Exclude_Metrics uses the same String() shape as the filters. A null element inside
        ''' the array becomes a Nothing entry, so code that iterates the array should allow for it.
        ''' </summary>
        <JsonProperty(PropertyName:="SpB_Exclude_Metrics", NullValueHandling:=NullValueHandling.Ignore)>
        Public SpBExcludeMetrics As String()
        ''' <summary>
        ''' The MTConnect_ keys bind independently of each other. MTConnect_Live_Data_Url is held as
        ''' a String and is not parsed into a Uri here.
        ''' </summary>
        <JsonProperty(PropertyName:="MTConnect_Enable", NullValueHandling:=NullValueHandling.Ignore)>
        Public MTConnect_Enable As Object
        <JsonProperty(PropertyName:="MTConnect_Add_Tags_Automatically", NullValueHandling:=NullValueHandling.Ignore)>
        Public MTConnect_AddTagsAutomatically As Object
        <JsonProperty(PropertyName:="MTConnect_Live_Data_Url", NullValueHandling:=NullValueHandling.Ignore)>
        Public MTConnect_LiveDataUrl As Object
        ''' <summary>
        ''' The BACnet_ keys are stored as received. Local_Port arrives as an Int64 when sent as a
        ''' number, and the BBMD address and time to live are kept even when BACnet_Use_BBMD is
        ''' false or absent.
        ''' </summary>
        <JsonProperty(PropertyName:="BACnet_Local_Address", NullValueHandling:=NullValueHandling.Ignore)>
        Public BACnet_LocalAddress As Object
        <JsonProperty(PropertyName:="BACnet_Local_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public BACnet_LocalPort As Object
        <JsonProperty(PropertyName:="BACnet_Use_BBMD", NullValueHandling:=NullValueHandling.Ignore)>
        Public BACnet_UseBBMD As Object
        <JsonProperty(PropertyName:="BACnet_BBMD_Address", NullValueHandling:=NullValueHandling.Ignore)>
        Public BACnet_BBMDAddress As Object
        <JsonProperty(PropertyName:="BACnet_BBMD_Time_To_Live", NullValueHandling:=NullValueHandling.Ignore)>
        Public BACnet_BBMDTimeToLive As Object
        <JsonProperty(PropertyName:="BACnet_Discovery_Cache_Lifetime", NullValueHandling:=NullValueHandling.Ignore)>
        Public BACnet_DiscoveryCacheLifetime As Object
        ''' <summary>
        ''' BACnet_Enable_COV and BACnet_COV_Lifetime are separate keys. A lifetime value is
        ''' serialized whenever it is set, whether or not COV is enabled.
        ''' </summary>
        <JsonProperty(PropertyName:="BACnet_Enable_COV", NullValueHandling:=NullValueHandling.Ignore)>
        Public BACnet_EnableCOV As Object
        <JsonProperty(PropertyName:="BACnet_COV_Lifetime", NullValueHandling:=NullValueHandling.Ignore)>
        Public BACnet_COVLifetime As Object
        ''' <summary>
        ''' BACnet_Max_Objects_Per_Read has no lower bound here. A 0 is stored as an Int64 0.
        ''' </summary>
        <JsonProperty(PropertyName:="BACnet_Max_Objects_Per_Read", NullValueHandling:=NullValueHandling.Ignore)>
        Public BACnet_MaxObjectsPerRead As Object
        ''' <summary>
        ''' Interval is a generic key separate from Publish_Interval. A payload's "Interval" fills
        ''' only this field.
        ''' </summary>
        <JsonProperty(PropertyName:="Interval", NullValueHandling:=NullValueHandling.Ignore)>
        Public Interval As Object
        ''' <summary>
        ''' The DB_ keys and the per-database port keys below are all optional. A payload for one
        ''' database kind normally sets only the port key it needs, and the other port fields remain
        ''' Nothing and are omitted on output.
        ''' </summary>
        <JsonProperty(PropertyName:="DB_Provider", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBProvider As Object
        <JsonProperty(PropertyName:="DB_Server_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBServerName As Object
        ''' <summary>
        ''' Use_Tag_Value_For_DB_Server_Name and Tag_For_DB_Server_Name bind independently of
        ''' DB_Server_Name. All three can be present together, and this type does not decide which
        ''' one wins.
        ''' </summary>
        <JsonProperty(PropertyName:="Use_Tag_Value_For_DB_Server_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForDBServerName As Object
        <JsonProperty(PropertyName:="Tag_For_DB_Server_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForDBServerName As Object
        ''' <summary>
        ''' DB_Enable_SSL, DB_SSL_Certificate and DB_SSL_Key are separate. Certificate and key
        ''' values are stored even when the enable flag is false or missing.
        ''' </summary>
        <JsonProperty(PropertyName:="DB_Enable_SSL", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBEnableSSL As Object
        <JsonProperty(PropertyName:="DB_SSL_Certificate", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBSSLCertificate As Object
        <JsonProperty(PropertyName:="DB_SSL_Key", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBSSLKey As Object
        <JsonProperty(PropertyName:="MySQL_SSL_Mode", NullValueHandling:=NullValueHandling.Ignore)>
        Public MySQLSSLMode As Object

        ''' <summary>
        ''' Each database kind has its own port key. A port sent under Cassandra_Port never appears
        ''' in SQLServerPort or any other port field.
        ''' </summary>
        <JsonProperty(PropertyName:="Cassandra_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public CassandraPort As Object
        <JsonProperty(PropertyName:="PostgreSQL_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public PostgreSQLPort As Object
        <JsonProperty(PropertyName:="SQL_Server_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public SQLServerPort As Object
        <JsonProperty(PropertyName:="Oracle_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public OraclePort As Object
        ''' <summary>
        ''' The key starts with a lowercase "m", unlike its neighbours. The case-insensitive
        ''' fallback on input also binds "MySQL_Port" here, but output always writes "mySQL_Port".
        ''' </summary>
        <JsonProperty(PropertyName:="mySQL_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public mySQLPort As Object
        <JsonProperty(PropertyName:="MariaDB_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public MariaDBPort As Object
        <JsonProperty(PropertyName:="MongoDB_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public MongoDBPort As Object
        <JsonProperty(PropertyName:="InfluxDB_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBPort As Object
        ''' <summary>
        ''' The InfluxDB_ keys bind independently. InfluxDB_Version may arrive as a number or a
        ''' String depending on the sender, and InfluxDB_Token is serialized whenever it is not
        ''' Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="InfluxDB_Version", NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBVersion As Object
        <JsonProperty(PropertyName:="InfluxDB_Url", NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBUrl As Object
        <JsonProperty(PropertyName:="InfluxDB_Bucket", NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBBucket As Object
        <JsonProperty(PropertyName:="InfluxDB_Org", NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBOrg As Object
        <JsonProperty(PropertyName:="InfluxDB_Token", NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBToken As Object
        ''' <summary>
        ''' Url, Secret_Key, Amazon_Region, Cluster, Access_Key and Redshift_Port are unprefixed or
        ''' generic keys. Any payload using these names fills these fields regardless of the
        ''' database kind named in DB_Provider.
        ''' </summary>
        <JsonProperty(PropertyName:="Url", NullValueHandling:=NullValueHandling.Ignore)>
        Public Url As Object
        <JsonProperty(PropertyName:="Secret_Key", NullValueHandling:=NullValueHandling.Ignore)>
        Public SecretKey As Object
        <JsonProperty(PropertyName:="Amazon_Region", NullValueHandling:=NullValueHandling.Ignore)>
        Public AmazonRegion As Object
        <JsonProperty(PropertyName:="Cluster", NullValueHandling:=NullValueHandling.Ignore)>
        Public Cluster As Object
        <JsonProperty(PropertyName:="Access_Key", NullValueHandling:=NullValueHandling.Ignore)>
        Public AccessKey As Object
        <JsonProperty(PropertyName:="Redshift_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public RedshiftPort As Object
        ''' <summary>
        ''' Oracle_Use_TNS_Names_File and Oracle_TNS_Names_Folder are separate fields. A folder path
        ''' is kept as a String even when the flag is false or absent.
        ''' </summary>
        <JsonProperty(PropertyName:="Oracle_Use_TNS_Names_File", NullValueHandling:=NullValueHandling.Ignore)>
        Public OracleUseTNSNamesFile As Object
        <JsonProperty(PropertyName:="Oracle_TNS_Names_Folder", NullValueHandling:=NullValueHandling.Ignore)>
        Public OracleTNSNamesFolder As Object
        ''' <summary>
        ''' Database_Name, Use_Tag_Value_For_Database_Name and Tag_For_Database_Name follow the same
        ''' three-key pattern as the server name keys above, each bound on its own.
        ''' </summary>
        <JsonProperty(PropertyName:="Database_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public DatabaseName As Object
        <JsonProperty(PropertyName:="Use_Tag_Value_For_Database_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForDatabaseName As Object
        <JsonProperty(PropertyName:="Tag_For_Database_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForDatabaseName As Object
        ''' <summary>
        ''' Use_WinNT_Authentication does not clear DB_User_Name or DB_Password. Credentials sent
        ''' alongside it are stored and written back as usual.
        ''' </summary>
        <JsonProperty(PropertyName:="Use_WinNT_Authentication", NullValueHandling:=NullValueHandling.Ignore)>
        Public UseWinNTAuthentication As Object
        <JsonProperty(PropertyName:="DB_User_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBUserName As Object
        <JsonProperty(PropertyName:="DB_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBPassword As Object
        <JsonProperty(PropertyName:="Trust_Server_Certificate", NullValueHandling:=NullValueHandling.Ignore)>
        Public TrustServerCertificate As Object
        ''' <summary>
        ''' DB_Connect_Timeout, DB_Reconnect_Time and DB_Timeout are three distinct keys with no
        ''' unit or ordering enforced here.
        ''' </summary>
        <JsonProperty(PropertyName:="DB_Connect_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBConnectTimeout As Object
        <JsonProperty(PropertyName:="DB_Reconnect_Time", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBReconnectTime As Object
        <JsonProperty(PropertyName:="DB_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public DBTimeout As Object
        ''' <summary>
        ''' The write-behaviour keys from Allow_Writes to Read_After_Write are independent flags.
        ''' Each keeps its Boolean, String or Int64 token type and must be converted before testing.
        ''' </summary>
        <JsonProperty(PropertyName:="Allow_Writes", NullValueHandling:=NullValueHandling.Ignore)>
        Public AllowWrites As Object
        <JsonProperty(PropertyName:="Disable_Writing_Null_Values", NullValueHandling:=NullValueHandling.Ignore)>
        Public DisableWritingNullValues As Object
        <JsonProperty(PropertyName:="Write_Latest_Value_Only", NullValueHandling:=NullValueHandling.Ignore)>
        Public WriteLatestValueOnly As Object
        <JsonProperty(PropertyName:="Single_Write", NullValueHandling:=NullValueHandling.Ignore)>
        Public SingleWrite As Object
        <JsonProperty(PropertyName:="Read_After_Write", NullValueHandling:=NullValueHandling.Ignore)>
        Public ReadAfterWrite As Object
        ''' <summary>
        ''' Enable_Store_and_Forward and Last_In_First_Out are separate. The ordering flag is stored
        ''' even when store and forward is off or absent.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Store_and_Forward", NullValueHandling:=NullValueHandling.Ignore)>
        Public EnableStoreAndForward As Object
        <JsonProperty(PropertyName:="Last_In_First_Out", NullValueHandling:=NullValueHandling.Ignore)>
        Public LastInFirstOut As Object
        ''' <summary>
        ''' The Kafka_ keys from here down are flat siblings. Security, SSL and producer tuning
        ''' values bind separately, and none of them is required by another.
        ''' </summary>
        <JsonProperty(PropertyName:="Kafka_Bootstrap_Servers", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_BootstrapServers As Object
        <JsonProperty(PropertyName:="Kafka_Security_Protocol", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SecurityProtocol As Object
        <JsonProperty(PropertyName:="Kafka_SASL_Mechanism", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SaslMechanism As Object
        <JsonProperty(PropertyName:="Kafka_SASL_Username", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SaslUsername As Object
        <JsonProperty(PropertyName:="Kafka_SASL_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SaslPassword As Object
        <JsonProperty(PropertyName:="Kafka_SSL_CA_Location", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SslCaLocation As Object
        ''' <summary>
        ''' Each SSL item can arrive both as a _Location path and as a _Pem text value under
        ''' different keys. Both fields are kept when both are sent, and this type does not prefer
        ''' either.
        ''' </summary>
        <JsonProperty(PropertyName:="Kafka_SSL_CA_Pem", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SslCaPem As Object
        <JsonProperty(PropertyName:="Kafka_SSL_Certificate_Location", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SslCertificateLocation As Object
        <JsonProperty(PropertyName:="Kafka_SSL_Certificate_Pem", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SslCertificatePem As Object
        <JsonProperty(PropertyName:="Kafka_SSL_Key_Location", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SslKeyLocation As Object
        <JsonProperty(PropertyName:="Kafka_SSL_Key_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SslKeyPassword As Object
        <JsonProperty(PropertyName:="Kafka_SSL_Key_Pem", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SslKeyPem As Object
        <JsonProperty(PropertyName:="Kafka_SSL_Keystore_Location", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SslKeystoreLocation As Object
        <JsonProperty(PropertyName:="Kafka_SSL_Keystore_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SslKeystorePassword As Object
        ''' <summary>
        ''' Kafka_Acks keeps the token type of whatever was sent: a word such as "all" stays a
        ''' String, and a number such as -1 becomes an Int64. Code that reads it must handle both.
        ''' </summary>
        <JsonProperty(PropertyName:="Kafka_Acks", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Acks As Object
        <JsonProperty(PropertyName:="Kafka_Batch_Num_Messages", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_BatchNumMessages As Object
        <JsonProperty(PropertyName:="Kafka_Batch_Size", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_BatchSize As Object
        <JsonProperty(PropertyName:="Kafka_Client_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_ClientId As Object
        <JsonProperty(PropertyName:="Kafka_Compression_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_CompressionType As Object
        <JsonProperty(PropertyName:="Kafka_Linger_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_LingerMs As Object
        <JsonProperty(PropertyName:="Kafka_Max_In_Flight", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_MaxInFlight As Object
        ''' <summary>
        ''' An integer beyond the Int64 range is read by Newtonsoft as a System.Numerics.BigInteger,
        ''' so size and timeout keys such as this one can hold that type. A conversion to Long
        ''' cannot succeed for it. Ordinary values arrive as Int64.
        ''' </summary>
        <JsonProperty(PropertyName:="Kafka_Message_Max_Bytes", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_MessageMaxBytes As Object
        <JsonProperty(PropertyName:="Kafka_Message_Timeout_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_MessageTimeoutMs As Object
        <JsonProperty(PropertyName:="Kafka_Queue_Buffering_Max_Kbytes", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_QueueBufferingMaxKbytes As Object
        <JsonProperty(PropertyName:="Kafka_Queue_Buffering_Max_Messages", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_QueueBufferingMaxMessages As Object
        <JsonProperty(PropertyName:="Kafka_Request_Timeout_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_RequestTimeoutMs As Object
        <JsonProperty(PropertyName:="Kafka_Socket_Connection_Setup_Timeout_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SocketConnectionSetupTimeoutMs As Object
        <JsonProperty(PropertyName:="Kafka_Socket_Keepalive_Enable", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SocketKeepaliveEnable As Object
        <JsonProperty(PropertyName:="Kafka_Socket_Timeout_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SocketTimeoutMs As Object
        <JsonProperty(PropertyName:="Kafka_Transaction_Timeout_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_TransactionTimeoutMs As Object
        ''' <summary>
        ''' Kafka_Automatically_CreateTopics, Kafka_Replication_Factor and Kafka_Number_Partitions
        ''' bind independently. A replication factor or partition count is stored even when
        ''' automatic creation is off.
        ''' </summary>
        <JsonProperty(PropertyName:="Kafka_Automatically_CreateTopics", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_AutomaticallyCreateTopics As Object
        <JsonProperty(PropertyName:="Kafka_Replication_Factor", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_ReplicationFactor As Object
        <JsonProperty(PropertyName:="Kafka_Number_Partitions", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_NumberPartitions As Object
        ''' <summary>
        ''' The schema registry keys, including the Kafka_Failover_Schema_Registry_ ones, are stored
        ''' as given. The API key fields are serialized whenever they are not Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Kafka_Enable_Schema_Registry", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_EnableSchemaRegistry As Object
        <JsonProperty(PropertyName:="Kafka_Schema_Registry_Url", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SchemaRegistryUrl As Object
        <JsonProperty(PropertyName:="Kafka_Schema_Registry_Username", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SchemaRegistryUsername As Object
        <JsonProperty(PropertyName:="Kafka_Schema_Registry_Api_Key", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SchemaRegistryApiKey As Object
        <JsonProperty(PropertyName:="Kafka_Failover_Schema_Registry_Url", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SchemaRegistryUrl As Object
        <JsonProperty(PropertyName:="Kafka_Failover_Schema_Registry_Username", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SchemaRegistryUsername As Object
        <JsonProperty(PropertyName:="Kafka_Failover_Schema_Registry_Api_Key", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SchemaRegistryApiKey As Object
        <JsonProperty(PropertyName:="Kafka_Schema_Subject_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_SchemaSubjectName As Object
        ''' <summary>
        ''' Output_Format, Avro_Schema, Avro_Schema_Map and Batched_Messages are separate keys from
        ''' their Kafka_ prefixed counterparts below. A payload may set either family or both, and
        ''' each family fills only its own fields.
        ''' </summary>
        <JsonProperty(PropertyName:="Output_Format", NullValueHandling:=NullValueHandling.Ignore)>
        Public OutputFormat As Object
        <JsonProperty(PropertyName:="Avro_Schema", NullValueHandling:=NullValueHandling.Ignore)>
        Public AvroSchema As Object
        ''' <summary>
        ''' A schema map sent as a JSON object arrives as a JObject, and one sent as text arrives as
        ''' a String. Either form is written back in the same shape it arrived in.
        ''' </summary>
        <JsonProperty(PropertyName:="Avro_Schema_Map", NullValueHandling:=NullValueHandling.Ignore)>
        Public AvroSchemaMap As Object
        <JsonProperty(PropertyName:="Batched_Messages", NullValueHandling:=NullValueHandling.Ignore)>
        Public BatchedMessages As Object
        <JsonProperty(PropertyName:="Kafka_Output_Format", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_OutputFormat As Object
        <JsonProperty(PropertyName:="Kafka_Avro_Schema", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_AvroSchema As Object
        <JsonProperty(PropertyName:="Kafka_Avro_Schema_Map", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_AvroSchemaMap As Object
        <JsonProperty(PropertyName:="Kafka_Batched_Messages", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_BatchedMessages As Object
        ''' <summary>
        ''' Kafka_Force_Avro_Binary is an independent flag. It is stored even if Kafka_Output_Format
        ''' is absent.
        ''' </summary>
        <JsonProperty(PropertyName:="Kafka_Force_Avro_Binary", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_ForceAvroBinary As Object
        ''' <summary>
        ''' The SNMP_ keys bind independently. SNMP_Version may be a number or a String depending on
        ''' the sender, and SNMP_Port and SNMP_TrapPort are two distinct port fields.
        ''' </summary>
        <JsonProperty(PropertyName:="SNMP_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_Port As Object
        <JsonProperty(PropertyName:="SNMP_Version", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_Version As Object
        <JsonProperty(PropertyName:="SNMP_ReadCommunity", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_ReadCommunity As Object
        <JsonProperty(PropertyName:="SNMP_WriteCommunity", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_WriteCommunity As Object
        ''' <summary>
        ''' The SNMP_V3 credentials are stored even when SNMP_Version indicates another version. The
        ''' two V3 password fields are serialized whenever they are not Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="SNMP_V3User", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_V3User As Object
        <JsonProperty(PropertyName:="SNMP_V3AuthProtocol", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_V3AuthProtocol As Object
        <JsonProperty(PropertyName:="SNMP_V3AuthPassword", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_V3AuthPassword As Object
        <JsonProperty(PropertyName:="SNMP_V3PrivProtocol", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_V3PrivProtocol As Object
        <JsonProperty(PropertyName:="SNMP_V3PrivPassword", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_V3PrivPassword As Object
        <JsonProperty(PropertyName:="SNMP_V3ContextName", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_V3ContextName As Object
        ''' <summary>
        ''' SNMP_MaxOidsPerRequest and SNMP_MaxRepetitions have no bounds enforced here. A 0 or
        ''' negative value is kept as an Int64.
        ''' </summary>
        <JsonProperty(PropertyName:="SNMP_MaxOidsPerRequest", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_MaxOidsPerRequest As Object
        <JsonProperty(PropertyName:="SNMP_MaxRepetitions", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_MaxRepetitions As Object
        <JsonProperty(PropertyName:="SNMP_Timeout", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_Timeout As Object
        ''' <summary>
        ''' SNMP_ReceiveTraps and SNMP_TrapPort are separate. A trap port is stored even when
        ''' receiving traps is off or absent.
        ''' </summary>
        <JsonProperty(PropertyName:="SNMP_ReceiveTraps", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_ReceiveTraps As Object
        <JsonProperty(PropertyName:="SNMP_TrapPort", NullValueHandling:=NullValueHandling.Ignore)>
        Public SNMP_TrapPort As Object

        ''' <summary>
        ''' The Snowflake_ keys that follow are flat and optional. Transport, account,
        ''' authentication, target and tuning values each bind to their own field.
        ''' </summary>
        <JsonProperty(PropertyName:="Snowflake_Transport_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_TransportType As Object
        <JsonProperty(PropertyName:="Snowflake_Account_Identifier", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_AccountIdentifier As Object
        <JsonProperty(PropertyName:="Snowflake_Account_Host_Override", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_AccountHostOverride As Object
        <JsonProperty(PropertyName:="Snowflake_User", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_User As Object
        <JsonProperty(PropertyName:="Snowflake_Auth_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_AuthType As Object
        ''' <summary>
        ''' Private key material can arrive as a _Pem text value, as a _Path, or both. Each goes to
        ''' its own field, and the passphrase and access token are serialized whenever they are not
        ''' Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Snowflake_Private_Key_Pem", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_PrivateKeyPem As Object
        <JsonProperty(PropertyName:="Snowflake_Private_Key_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_PrivateKeyPath As Object
        <JsonProperty(PropertyName:="Snowflake_Private_Key_Passphrase", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_PrivateKeyPassphrase As Object
        <JsonProperty(PropertyName:="Snowflake_Programmatic_Access_Token", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_ProgrammaticAccessToken As Object
        <JsonProperty(PropertyName:="Snowflake_Ingest_Host_Override", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_IngestHostOverride As Object
        <JsonProperty(PropertyName:="Snowflake_Database", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Database As Object
        <JsonProperty(PropertyName:="Snowflake_Schema_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_SchemaName As Object
        <JsonProperty(PropertyName:="Snowflake_Table", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Table As Object
        <JsonProperty(PropertyName:="Snowflake_Pipe", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Pipe As Object
        <JsonProperty(PropertyName:="Snowflake_Channel_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_ChannelName As Object
        ''' <summary>
        ''' Snowflake_Create_Table_If_Missing and Snowflake_Fail_On_Uncommitted_Rows are independent
        ''' flags with the usual Object token rules.
        ''' </summary>
        <JsonProperty(PropertyName:="Snowflake_Create_Table_If_Missing", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_CreateTableIfMissing As Object
        <JsonProperty(PropertyName:="Snowflake_Fail_On_Uncommitted_Rows", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_FailOnUncommittedRows As Object
        ''' <summary>
        ''' Snowflake_Column_Map sent as a JSON object arrives as a JObject, and sent as text it
        ''' arrives as a String. Consumers must handle whichever shape the sender uses.
        ''' </summary>
        <JsonProperty(PropertyName:="Snowflake_Column_Map", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_ColumnMap As Object
        ''' <summary>
        ''' The Snowflake_ size, latency, timeout, retry and backoff keys carry no bounds here. For
        ''' example, "Snowflake_Max_Retries": 0 is stored as an Int64 0.
        ''' </summary>
        <JsonProperty(PropertyName:="Snowflake_Max_Request_Bytes", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_MaxRequestBytes As Object
        <JsonProperty(PropertyName:="Snowflake_Max_Latency_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_MaxLatencyMs As Object
        <JsonProperty(PropertyName:="Snowflake_Compression", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Compression As Object
        <JsonProperty(PropertyName:="Snowflake_Request_Timeout_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_RequestTimeoutMs As Object
        <JsonProperty(PropertyName:="Snowflake_Max_Retries", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_MaxRetries As Object
        <JsonProperty(PropertyName:="Snowflake_Retry_Backoff_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_RetryBackoffMs As Object
        ''' <summary>
        ''' Snowflake_Enable_Validation, Snowflake_Validation_Interval and
        ''' Snowflake_Validation_Error_Action bind on their own. An interval or action is kept even
        ''' when validation is not enabled.
        ''' </summary>
        <JsonProperty(PropertyName:="Snowflake_Enable_Validation", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_EnableValidation As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Interval", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_ValidationInterval As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Error_Action", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_ValidationErrorAction As Object
        ''' <summary>
        ''' From here the Snowflake_Validation_ keys come in pairs, a value key X and a key X_Tag.
        ''' The two fields of each pair are unrelated as far as this type goes, and either can be
        ''' present alone.
        ''' </summary>
        <JsonProperty(PropertyName:="Snowflake_Validation_Rows_Inserted", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_RowsInserted As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Rows_Inserted_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_RowsInsertedTag As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Rows_Error_Count", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_RowsErrorCount As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Rows_Error_Count_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_RowsErrorCountTag As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Last_Error_Message", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_LastErrorMessage As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Last_Error_Message_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_LastErrorMessageTag As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Latency_Ms", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_LatencyMs As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Latency_Ms_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_LatencyMsTag As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Last_Committed_Offset", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_LastCommittedOffset As Object
        <JsonProperty(PropertyName:="Snowflake_Validation_Last_Committed_Offset_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Validation_LastCommittedOffsetTag As Object

        ''' <summary>
        ''' The Snowflake_Failover_ keys mirror a subset of the primary Snowflake_ keys. Nothing
        ''' here copies a primary value into a missing failover field, so each absent one stays
        ''' Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Snowflake_Failover_Account_Identifier", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_AccountIdentifier As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_Account_Host_Override", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_AccountHostOverride As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_User", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_User As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_Private_Key_Pem", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_PrivateKeyPem As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_Private_Key_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_PrivateKeyPath As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_Private_Key_Passphrase", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_PrivateKeyPassphrase As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_Programmatic_Access_Token", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_ProgrammaticAccessToken As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_Database", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_Database As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_Schema_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_SchemaName As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_Table", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_Table As Object
        <JsonProperty(PropertyName:="Snowflake_Failover_Pipe", NullValueHandling:=NullValueHandling.Ignore)>
        Public Snowflake_Failover_Pipe As Object
        ''' <summary>
        ''' Enable_Failover does not control whether the Failover_ fields bind. They are filled
        ''' whenever their keys are present, and they are written back whenever they are not
        ''' Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Enable_Failover", NullValueHandling:=NullValueHandling.Ignore)>
        Public EnableFailover As Object
        ''' <summary>
        ''' The Failover_ keys from here down mirror primary keys under a "Failover_" prefix. Each
        ''' failover field is independent of its primary counterpart, so a failover connection that
        ''' reuses the primary port must still send its own Failover_TCP_Port_Number.
        ''' </summary>
        <JsonProperty(PropertyName:="Failover_IP_Address", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_IPAddress As Object
        <JsonProperty(PropertyName:="Failover_Host", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_Host As Object
        <JsonProperty(PropertyName:="Failover_TCP_Port_Number", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_TCPPortNumber As Object
        <JsonProperty(PropertyName:="Failover_Serial_Port_Number", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_SerialPortNumber As Object
        <JsonProperty(PropertyName:="Failover_Serial_Port_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_SerialPortName As Object
        <JsonProperty(PropertyName:="Failover_Baud_Rate", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_BaudRate As Object
        <JsonProperty(PropertyName:="Failover_Parity", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_Parity As Object
        <JsonProperty(PropertyName:="Failover_Data_Bits", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_DataBits As Object
        <JsonProperty(PropertyName:="Failover_Stop_Bits", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_StopBits As Object
        <JsonProperty(PropertyName:="Failover_RTS_Enable", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_RTSEnable As Object
        <JsonProperty(PropertyName:="Failover_Backplane", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_Backplane As Object
        <JsonProperty(PropertyName:="Failover_Slot", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_Slot As Object
        <JsonProperty(PropertyName:="Failover_AB_CSP_TCP_Port_Number", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AB_CSP_TCPPortNumber As Object
        <JsonProperty(PropertyName:="Failover_AB_EIP_TCP_Port_Number", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AB_EIP_TCPPortNumber As Object
        <JsonProperty(PropertyName:="Failover_Siemens_Rack", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_SiemensRack As Object
        <JsonProperty(PropertyName:="Failover_Siemens_Slot", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_SiemensSlot As Object
        ''' <summary>
        ''' Failover_MQTT_Port, Failover_UserName and Failover_Password pair with the primary
        ''' MQTT_Port, UserName and Password. Failover_Password is serialized whenever it is not
        ''' Nothing.
        ''' </summary>
        <JsonProperty(PropertyName:="Failover_MQTT_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_MQTTPort As Object
        <JsonProperty(PropertyName:="Failover_UserName", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_UserName As Object
        <JsonProperty(PropertyName:="Failover_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_Password As Object
        ''' <summary>
        ''' The Failover_Azure_ keys follow the primary Azure_ ones one for one. A failover secret
        ''' or connection string is written out whenever it is set.
        ''' </summary>
        <JsonProperty(PropertyName:="Failover_Azure_Event_Hub_Host", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureEventHubHost As Object
        <JsonProperty(PropertyName:="Failover_Azure_IoT_Device_ID", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureIoTDeviceID As Object
        <JsonProperty(PropertyName:="Failover_Azure_IoT_Connection_String", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureIoTConnectionString As Object
        <JsonProperty(PropertyName:="Failover_Azure_IoT_Hub_URL", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureIoTHubURL As Object
        <JsonProperty(PropertyName:="Failover_Azure_Partition_Key", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzurePartitionKey As Object
        <JsonProperty(PropertyName:="Failover_Azure_IoT_Transport", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureIoTTransport As Object
        <JsonProperty(PropertyName:="Failover_Azure_Tenant_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureTenantId As Object
        <JsonProperty(PropertyName:="Failover_Azure_Client_Id", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureClientId As Object
        <JsonProperty(PropertyName:="Failover_Azure_Client_Secret", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureClientSecret As Object
        <JsonProperty(PropertyName:="Failover_Azure_Schema_Group", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureSchemaGroup As Object
        <JsonProperty(PropertyName:="Failover_Azure_Schema_GUID", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AzureSchemaGUID As Object
        ''' <summary>
        ''' The Failover_ certificate keys mirror the primary certificate paths and passwords, with
        ''' the same rule that only Nothing is left out of serialized output.
        ''' </summary>
        <JsonProperty(PropertyName:="Failover_Create_Certificate", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_CreateCertificate As Object
        <JsonProperty(PropertyName:="Failover_Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_CertificateFilePath As Object
        <JsonProperty(PropertyName:="Failover_Private_Key_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_PrivateKeyFilePath As Object
        <JsonProperty(PropertyName:="Failover_PFX_Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_PFXCertificateFilePath As Object
        <JsonProperty(PropertyName:="Failover_PFX_Certificate_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_PFXCertificatePassword As Object
        <JsonProperty(PropertyName:="Failover_Server_Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_ServerCertificateFilePath As Object
        <JsonProperty(PropertyName:="Failover_Server_PFX_Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_ServerPFXCertificateFilePath As Object
        <JsonProperty(PropertyName:="Failover_Server_PFX_Certificate_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_ServerPFXCertificatePassword As Object
        <JsonProperty(PropertyName:="Failover_IoT_End_Point", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_IoTEndPoint As Object
        ''' <summary>
        ''' Failover_AWS_Broker_Port is separate from Failover_MQTT_Port and
        ''' Failover_TCP_Port_Number. Each failover port key fills only its own field.
        ''' </summary>
        <JsonProperty(PropertyName:="Failover_AWS_Broker_Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_AWSBrokerPort As Object
        ''' <summary>
        ''' The Failover_OPCUA_ keys cover only the server, endpoint, security and credential
        ''' settings. Primary OPCUA_ timeouts have no failover counterpart here, so a reader should
        ''' fall back to the primary values where needed.
        ''' </summary>
        <JsonProperty(PropertyName:="Failover_OPCUA_Server", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_OPCUAServer As Object
        <JsonProperty(PropertyName:="Failover_OPCUA_EndPoint", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_OPCUAEndPoint As Object
        <JsonProperty(PropertyName:="Failover_OPCUA_Use_Security", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_OPCUAUseSecurity As Object
        <JsonProperty(PropertyName:="Failover_OPCUA_Authentication_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_OPCUAAuthenticationType As Object
        <JsonProperty(PropertyName:="Failover_OPCUA_Username", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_OPCUAUsername As Object
        <JsonProperty(PropertyName:="Failover_OPCUA_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_OPCUAPassword As Object
        <JsonProperty(PropertyName:="Failover_OPCUA_PFX_Certificate_File_Path", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_OPCUAPFXCertificateFilePath As Object
        <JsonProperty(PropertyName:="Failover_OPCUA_PFX_Certificate_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_OPCUAPFXCertificatePassword As Object
        ''' <summary>
        ''' Failover_MTConnect_Live_Data_Url is held as a String, like the primary
        ''' MTConnect_Live_Data_Url. No URL parsing happens here.
        ''' </summary>
        <JsonProperty(PropertyName:="Failover_MTConnect_Live_Data_Url", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_MTConnect_LiveDataUrl As Object
        ''' <summary>
        ''' Kafka failover keys use the prefix "Kafka_Failover_" rather than "Failover_Kafka_". Code
        ''' that locates failover settings by key prefix must therefore check both forms.
        ''' </summary>
        <JsonProperty(PropertyName:="Kafka_Failover_Bootstrap_Servers", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_BootstrapServers As Object
        <JsonProperty(PropertyName:="Kafka_Failover_Security_Protocol", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SecurityProtocol As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SASL_Mechanism", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SaslMechanism As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SASL_Username", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SaslUsername As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SASL_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SaslPassword As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SSL_CA_Location", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SslCaLocation As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SSL_CA_Pem", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SslCaPem As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SSL_Certificate_Location", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SslCertificateLocation As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SSL_Certificate_Pem", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SslCertificatePem As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SSL_Key_Location", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SslKeyLocation As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SSL_Key_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SslKeyPassword As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SSL_Key_Pem", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SslKeyPem As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SSL_Keystore_Location", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SslKeystoreLocation As Object
        <JsonProperty(PropertyName:="Kafka_Failover_SSL_Keystore_Password", NullValueHandling:=NullValueHandling.Ignore)>
        Public Kafka_Failover_SslKeystorePassword As Object
        ''' <summary>
        ''' UDIProperties takes whatever JSON shape is sent. An object arrives as a JObject and an
        ''' array as a JArray, and either is written back with the same structure.
        ''' </summary>
        <JsonProperty(PropertyName:="UDIProperties", NullValueHandling:=NullValueHandling.Ignore)>
        Public UDIProperties As Object
        ''' <summary>
        ''' Machine_Name is a distinct key from the lowercase "name" key bound to Name. A payload
        ''' can carry both with different values.
        ''' </summary>
        <JsonProperty(PropertyName:="Machine_Name", NullValueHandling:=NullValueHandling.Ignore)>
        Public MachineName As Object
        ''' <summary>
        ''' The Comm_ keys come in pairs, a value key X and a key X_Tag, for bad, good, buffering,
        ''' the count and time variants, and reset. The two fields of a pair bind independently, and
        ''' either one can be Nothing while the other is set.
        ''' </summary>
        <JsonProperty(PropertyName:="Comm_Bad", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_Bad As Object
        <JsonProperty(PropertyName:="Comm_Bad_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BadTag As Object
        <JsonProperty(PropertyName:="Comm_Good", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_Good As Object
        <JsonProperty(PropertyName:="Comm_Good_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_GoodTag As Object
        <JsonProperty(PropertyName:="Comm_Buffering", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_Buffering As Object
        <JsonProperty(PropertyName:="Comm_Buffering_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BufferingTag As Object
        ''' <summary>
        ''' The Comm_ count keys keep the token type sent. A count arrives as an Int64 when it is a
        ''' whole number, or as a BigInteger past the Int64 range, so conversions should not assume
        ''' a plain Integer box.
        ''' </summary>
        <JsonProperty(PropertyName:="Comm_Bad_Count", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BadCount As Object
        <JsonProperty(PropertyName:="Comm_Bad_Count_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BadCountTag As Object
        <JsonProperty(PropertyName:="Comm_Bad_Read_Count", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BadReadCount As Object
        <JsonProperty(PropertyName:="Comm_Bad_Read_Count_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BadReadCountTag As Object
        ''' <summary>
        ''' Comm_Bad_Time and Comm_Good_Time are typed Object. A time sent as an ISO 8601 style
        ''' string may be turned into a boxed DateTime by Newtonsoft's default date parsing, while a
        ''' number stays numeric.
        ''' </summary>
        <JsonProperty(PropertyName:="Comm_Bad_Time", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BadTime As Object
        <JsonProperty(PropertyName:="Comm_Bad_Time_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BadTimeTag As Object
        <JsonProperty(PropertyName:="Comm_Bad_Write_Count", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BadWriteCount As Object
        <JsonProperty(PropertyName:="Comm_Bad_Write_Count_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_BadWriteCountTag As Object
        <JsonProperty(PropertyName:="Comm_Good_Count", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_GoodCount As Object
        <JsonProperty(PropertyName:="Comm_Good_Count_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_GoodCountTag As Object
        <JsonProperty(PropertyName:="Comm_Good_Read_Count", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_GoodReadCount As Object
        <JsonProperty(PropertyName:="Comm_Good_Read_Count_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_GoodReadCountTag As Object
        <JsonProperty(PropertyName:="Comm_Good_Time", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_GoodTime As Object
        <JsonProperty(PropertyName:="Comm_Good_Time_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_GoodTimeTag As Object
        <JsonProperty(PropertyName:="Comm_Good_Write_Count", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_GoodWriteCount As Object
        <JsonProperty(PropertyName:="Comm_Good_Write_Count_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_GoodWriteCountTag As Object
        ''' <summary>
        ''' Comm_Count_Reset and Comm_Count_Reset_Tag are a pair like the others. A reset value is
        ''' stored without affecting any of the count fields in this object.
        ''' </summary>
        <JsonProperty(PropertyName:="Comm_Count_Reset", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_CountReset As Object
        <JsonProperty(PropertyName:="Comm_Count_Reset_Tag", NullValueHandling:=NullValueHandling.Ignore)>
        Public Comm_CountResetTag As Object
        ''' <summary>
        ''' The oBIX_ keys are optional and flat. Failover_oBIX_Lobby_Url sits among them rather
        ''' than with the other failover keys, which makes no difference on input, because binding
        ''' goes by key name and not by position.
        ''' </summary>
        <JsonProperty(PropertyName:="oBIX_Lobby_Url", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_LobbyUrl As Object
        <JsonProperty(PropertyName:="Failover_oBIX_Lobby_Url", NullValueHandling:=NullValueHandling.Ignore)>
        Public Failover_oBIX_LobbyUrl As Object
        ''' <summary>
        ''' oBIX_Version, oBIX_Binding, oBIX_Encoding and oBIX_Read_Mode keep whatever token type
        ''' was sent. A version sent as 1.0 arrives as a Double, while "1.0" stays a String.
        ''' </summary>
        <JsonProperty(PropertyName:="oBIX_Version", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_Version As Object
        <JsonProperty(PropertyName:="oBIX_Binding", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_Binding As Object
        <JsonProperty(PropertyName:="oBIX_Encoding", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_Encoding As Object
        <JsonProperty(PropertyName:="oBIX_Read_Mode", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_ReadMode As Object
        ''' <summary>
        ''' oBIX_Watch_Lease and oBIX_Max_Items_Per_Request have no unit or bounds enforced here. A
        ''' 0 is stored as an Int64 0.
        ''' </summary>
        <JsonProperty(PropertyName:="oBIX_Watch_Lease", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_WatchLease As Object
        <JsonProperty(PropertyName:="oBIX_Max_Items_Per_Request", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_MaxItemsPerRequest As Object
        ''' <summary>
        ''' oBIX_Import_Alarms does not gate the alarm keys below. Subject, type, group, priority
        ''' and acknowledgement settings are stored and serialized whenever they are present.
        ''' </summary>
        <JsonProperty(PropertyName:="oBIX_Import_Alarms", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_ImportAlarms As Object
        <JsonProperty(PropertyName:="oBIX_Alarm_Subject_Href", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_AlarmSubjectHref As Object
        <JsonProperty(PropertyName:="oBIX_Alarm_Type", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_AlarmType As Object
        ''' <summary>
        ''' oBIX_Alarm_Group_Source, oBIX_Alarm_Group and oBIX_Alarm_Group_Child are three separate
        ''' keys. Any of them may be absent while the others are set.
        ''' </summary>
        <JsonProperty(PropertyName:="oBIX_Alarm_Group_Source", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_AlarmGroupSource As Object
        <JsonProperty(PropertyName:="oBIX_Alarm_Group", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_AlarmGroup As Object
        <JsonProperty(PropertyName:="oBIX_Alarm_Group_Child", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_AlarmGroupChild As Object
        <JsonProperty(PropertyName:="oBIX_Alarm_Priority_Child", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_AlarmPriorityChild As Object
        ''' <summary>
        ''' oBIX_Alarm_Default_Priority may arrive as an Int64 or a String depending on the sender.
        ''' oBIX_Alarm_Ack_Remote below follows the same Boolean token rules as the other flags.
        ''' </summary>
        <JsonProperty(PropertyName:="oBIX_Alarm_Default_Priority", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_AlarmDefaultPriority As Object
        <JsonProperty(PropertyName:="oBIX_Alarm_Ack_Remote", NullValueHandling:=NullValueHandling.Ignore)>
        Public oBIX_AlarmAckRemote As Object
    End Class
End Namespace
