' Builds the parallel key and value arrays used to create or modify a driver object from whichever
' of the Driver class's optional settings hold a value. GetNamesAndValues reads the instance's
' properties in one fixed sequence of blocks. For each property that is not Nothing, it appends a
' key literal to one list and the value to a matching list, then returns both lists as a
' two-element Object array. Tags_To_Publish is flattened into a String array of tag and id pairs.
' Four shared keys prefer an unprefixed property and use its Kafka_ counterpart only as a
' fallback. The method writes no property, so repeated calls on an unchanged instance give the
' same pairs in the same order.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports ZalreZo.OASPROTO

Namespace CalraRen.Messages
    Partial Public Class Driver
        ''' <summary>
        ''' Returns a Name/Value Pair of the driver object minus the tags. For use in creating or modifying the driver object.
        ''' </summary>
        ''' <returns>A Name/Value Pair Arrays.</returns>
        ''' <remarks>Tags must be added for a complete driver object.</remarks>
        Friend Function GetNamesAndValues() As Object()
            ' The two lists are kept in lockstep. Every block below adds exactly one name and
            ' exactly one value, so index i in the names always pairs with index i in the values.
            ' A block that added to only one list would shift every later value onto the wrong
            ' name.
            Dim ListOfNames As New List(Of String)
            ' Values of many types share this one List(Of Object), so each value type is boxed
            ' when it is added. If a property is a Nullable value type that holds a value, the
            ' runtime boxes the inner value rather than the Nullable wrapper. A port held as a
            ' Nullable Integer of 502 therefore lands in the values array as a boxed Integer 502,
            ' and a reader can test it as an Integer directly.
            Dim ListOfValues As New List(Of Object)
            ' Only Nothing means "not supplied". An empty string, a zero or a False is a supplied
            ' value and is sent. That lets a partial request set a setting to empty or off, as
            ' well as leave it out. IsNot Nothing compiles only for reference types and Nullable
            ' types, so every property tested here must be one of those.
            If Name IsNot Nothing Then
                ' The keys are string literals, not taken from the property names. Renaming a
                ' property leaves its key unchanged, and changing a key means editing the literal.
                ' The literal is what appears in the names array, character for character,
                ' including casing.
                ListOfNames.Add("Name")
                ' No key is required. A request that sets nothing yields two empty arrays and no
                ' error.
                ListOfValues.Add(Name)
            End If
            ' The driver type is sent under the name "Driver".
            If Me.Driver IsNot Nothing Then
                ' Me. reads this instance's member named Driver and makes plain that the enclosing
                ' class, which has the same name, is not meant here. The key literal "Driver"
                ' names the member's value, not the class.
                ListOfNames.Add("Driver")
                ListOfValues.Add(Me.Driver)
            End If
            ' Apart from the four shared-key settings near the end, no block looks at any other
            ' property. EnableTag is sent even when EnableByTag is absent or False, and the same
            ' holds for every flag and its dependent settings below.
            If Enable IsNot Nothing Then
                ' A property that is left unset leaves no placeholder, neither a name nor a
                ' Nothing value, so the output stays dense. For example, with Name set to "D1",
                ' Driver unset and Enable set to True, the names are "Name", "Enable" and the
                ' values are "D1", True. Index 1 pairs Enable with True, and no entry exists for
                ' Driver.
                ListOfNames.Add("Enable")
                ListOfValues.Add(Enable)
            End If
            ' With EnableByTag set to True and EnableTag left Nothing, only the EnableByTag pair
            ' goes out. The request then carries the flag without the tag it refers to, because no
            ' block checks one against the other.
            If EnableByTag IsNot Nothing Then
                ListOfNames.Add("EnableByTag")
                ListOfValues.Add(EnableByTag)
            End If
            If EnableTag IsNot Nothing Then
                ListOfNames.Add("EnableTag")
                ListOfValues.Add(EnableTag)
            End If

            ' GoodQualityWhenDisabled is sent on its own. It goes out even when Enable is unset,
            ' and its value is passed without being compared to Enable.
            If GoodQualityWhenDisabled IsNot Nothing Then
                ListOfNames.Add("GoodQualityWhenDisabled")
                ListOfValues.Add(GoodQualityWhenDisabled)
            End If

            ' Each Comm_ setting comes as a value property and a matching Tag property. The two
            ' halves are sent independently, so a request may carry only one of them.
            If Comm_Bad IsNot Nothing Then
                ' For example, if only Comm_BadTag is set, the output holds the single pair
                ' "Comm_BadTag" with its value, and no "Comm_Bad" entry appears at all. The
                ' reverse case works the same way.
                ListOfNames.Add("Comm_Bad")
                ListOfValues.Add(Comm_Bad)
            End If
            If Comm_BadTag IsNot Nothing Then
                ListOfNames.Add("Comm_BadTag")
                ListOfValues.Add(Comm_BadTag)
            End If
            If Comm_Good IsNot Nothing Then
                ListOfNames.Add("Comm_Good")
                ListOfValues.Add(Comm_Good)
            End If
            If Comm_GoodTag IsNot Nothing Then
                ListOfNames.Add("Comm_GoodTag")
                ListOfValues.Add(Comm_GoodTag)
            End If

            ' Comm_Buffering and Comm_BufferingTag form the third value and Tag pair, after the
            ' Bad and Good pairs. When both halves are set they sit next to each other in the
            ' output, value first.
            If Comm_Buffering IsNot Nothing Then
                ListOfNames.Add("Comm_Buffering")
                ListOfValues.Add(Comm_Buffering)
            End If
            If Comm_BufferingTag IsNot Nothing Then
                ListOfNames.Add("Comm_BufferingTag")
                ListOfValues.Add(Comm_BufferingTag)
            End If

            ' The Bad counters come in four value and Tag pairs: Count, ReadCount, Time and
            ' WriteCount. When every half is set, the eight keys alternate value, tag, value, tag
            ' in that order. Leaving one half out shifts only the later positions, not the pairing
            ' of names to values.
            If Comm_BadCount IsNot Nothing Then
                ListOfNames.Add("Comm_BadCount")
                ListOfValues.Add(Comm_BadCount)
            End If
            If Comm_BadCountTag IsNot Nothing Then
                ListOfNames.Add("Comm_BadCountTag")
                ListOfValues.Add(Comm_BadCountTag)
            End If
            If Comm_BadReadCount IsNot Nothing Then
                ListOfNames.Add("Comm_BadReadCount")
                ListOfValues.Add(Comm_BadReadCount)
            End If
            If Comm_BadReadCountTag IsNot Nothing Then
                ListOfNames.Add("Comm_BadReadCountTag")
                ListOfValues.Add(Comm_BadReadCountTag)
            End If
            If Comm_BadTime IsNot Nothing Then
                ListOfNames.Add("Comm_BadTime")
                ListOfValues.Add(Comm_BadTime)
            End If
            If Comm_BadTimeTag IsNot Nothing Then
                ListOfNames.Add("Comm_BadTimeTag")
                ListOfValues.Add(Comm_BadTimeTag)
            End If
            If Comm_BadWriteCount IsNot Nothing Then
                ListOfNames.Add("Comm_BadWriteCount")
                ListOfValues.Add(Comm_BadWriteCount)
            End If
            If Comm_BadWriteCountTag IsNot Nothing Then
                ListOfNames.Add("Comm_BadWriteCountTag")
                ListOfValues.Add(Comm_BadWriteCountTag)
            End If

            ' The Good counters mirror the Bad counters key for key, with the same four suffixes
            ' and the same Tag twins. Adding a new counter to one side needs its own pair of
            ' blocks here; nothing builds the other side's key from it.
            If Comm_GoodCount IsNot Nothing Then
                ListOfNames.Add("Comm_GoodCount")
                ListOfValues.Add(Comm_GoodCount)
            End If
            If Comm_GoodCountTag IsNot Nothing Then
                ListOfNames.Add("Comm_GoodCountTag")
                ListOfValues.Add(Comm_GoodCountTag)
            End If
            If Comm_GoodReadCount IsNot Nothing Then
                ListOfNames.Add("Comm_GoodReadCount")
                ListOfValues.Add(Comm_GoodReadCount)
            End If
            If Comm_GoodReadCountTag IsNot Nothing Then
                ListOfNames.Add("Comm_GoodReadCountTag")
                ListOfValues.Add(Comm_GoodReadCountTag)
            End If
            If Comm_GoodTime IsNot Nothing Then
                ListOfNames.Add("Comm_GoodTime")
                ListOfValues.Add(Comm_GoodTime)
            End If
            If Comm_GoodTimeTag IsNot Nothing Then
                ListOfNames.Add("Comm_GoodTimeTag")
                ListOfValues.Add(Comm_GoodTimeTag)
            End If
            If Comm_GoodWriteCount IsNot Nothing Then
                ListOfNames.Add("Comm_GoodWriteCount")
                ListOfValues.Add(Comm_GoodWriteCount)
            End If
            If Comm_GoodWriteCountTag IsNot Nothing Then
                ListOfNames.Add("Comm_GoodWriteCountTag")
                ListOfValues.Add(Comm_GoodWriteCountTag)
            End If
            ' Comm_CountReset and Comm_CountResetTag follow the same rule: each is sent on its own
            ' when supplied.
            If Comm_CountReset IsNot Nothing Then
                ListOfNames.Add("Comm_CountReset")
                ListOfValues.Add(Comm_CountReset)
            End If
            If Comm_CountResetTag IsNot Nothing Then
                ListOfNames.Add("Comm_CountResetTag")
                ListOfValues.Add(Comm_CountResetTag)
            End If


            ' Nothing from here down is filtered by Connection or Simulation. Settings for several
            ' connection kinds can be present in the same result.
            If Connection IsNot Nothing Then
                ListOfNames.Add("Connection")
                ListOfValues.Add(Connection)
            End If
            ' "Simulation" here and "Simulate" further down are two separate keys fed by two
            ' separate properties. Both can appear in one result, and neither value affects
            ' whether the other is sent.
            If Simulation IsNot Nothing Then
                ListOfNames.Add("Simulation")
                ListOfValues.Add(Simulation)
            End If
            ' No address format or port range is checked here. Whatever value was supplied is
            ' passed on as it is.
            If IPAddress IsNot Nothing Then
                ' IPAddress has a separate failover key, Failover_IPAddress, further down. The two
                ' are not linked here. Setting one never sends or copies the other.
                ListOfNames.Add("IPAddress")
                ListOfValues.Add(IPAddress)
            End If
            ' Because only Nothing is skipped, a TCPPortNumber of 0 is still sent as the pair
            ' "TCPPortNumber", 0. To leave the port out, the property has to be Nothing, not zero.
            If TCPPortNumber IsNot Nothing Then
                ListOfNames.Add("TCPPortNumber")
                ListOfValues.Add(TCPPortNumber)
            End If
            ' SerialPortNumber and the later SerialPortName are separate keys, and both are sent
            ' if both are supplied.
            If SerialPortNumber IsNot Nothing Then
                ' The number form of the serial port is sent here, and the name form much further
                ' down, so in the output the two can be far apart. The failover group sends both
                ' forms again as Failover_SerialPortNumber and Failover_SerialPortName.
                ListOfNames.Add("SerialPortNumber")
                ListOfValues.Add(SerialPortNumber)
            End If
            ' SerialType is passed as supplied. No block here varies the serial keys that follow
            ' according to its value.
            If SerialType IsNot Nothing Then
                ListOfNames.Add("SerialType")
                ListOfValues.Add(SerialType)
            End If
            ' BaudRate, DataBits, Parity and StopBits are passed as supplied. No combination of
            ' them is checked here.
            If BaudRate IsNot Nothing Then
                ' The failover versions of these serial settings appear later in the order
                ' BaudRate, Parity, DataBits, StopBits. That differs from the order here, where
                ' DataBits comes before Parity, but only the positions in the output differ, not
                ' the keys.
                ListOfNames.Add("BaudRate")
                ListOfValues.Add(BaudRate)
            End If

            If DataBits IsNot Nothing Then
                ListOfNames.Add("DataBits")
                ListOfValues.Add(DataBits)
            End If
            If Parity IsNot Nothing Then
                ListOfNames.Add("Parity")
                ListOfValues.Add(Parity)
            End If
            If StopBits IsNot Nothing Then
                ListOfNames.Add("StopBits")
                ListOfValues.Add(StopBits)
            End If
            ' NumberOfRetries goes out on its own. Its value is not compared with
            ' NumberOfBadMessagesToOffline or any timeout.
            If NumberOfRetries IsNot Nothing Then
                ListOfNames.Add("NumberOfRetries")
                ListOfValues.Add(NumberOfRetries)
            End If
            ' A count is sent even when OfflineOnError is False or unset. For example,
            ' OfflineOnError False with NumberOfBadMessagesToOffline 3 yields both pairs.
            If NumberOfBadMessagesToOffline IsNot Nothing Then
                ListOfNames.Add("NumberOfBadMessagesToOffline")
                ListOfValues.Add(NumberOfBadMessagesToOffline)
            End If
            If OfflineOnError IsNot Nothing Then
                ListOfNames.Add("OfflineOnError")
                ListOfValues.Add(OfflineOnError)
            End If
            ' CheckToReturnToOnlineRate is sent without regard to OfflineOnError. The rate value
            ' passes through in whatever type the property holds.
            If CheckToReturnToOnlineRate IsNot Nothing Then
                ListOfNames.Add("CheckToReturnToOnlineRate")
                ListOfValues.Add(CheckToReturnToOnlineRate)
            End If
            ' ABLogixProcessorType and ABClassicProcessorType are separate keys. This method does
            ' not pick one; both go out if both are set.
            If ABLogixProcessorType IsNot Nothing Then
                ListOfNames.Add("ABLogixProcessorType")
                ListOfValues.Add(ABLogixProcessorType)
            End If
            If ABClassicProcessorType IsNot Nothing Then
                ListOfNames.Add("ABClassicProcessorType")
                ListOfValues.Add(ABClassicProcessorType)
            End If
            ' Backplane and Slot each have a failover key later, Failover_Backplane and
            ' Failover_Slot, sent on their own.
            If Backplane IsNot Nothing Then
                ListOfNames.Add("Backplane")
                ListOfValues.Add(Backplane)
            End If
            ' "Slot" is a different key from "SiemensSlot" below. Each comes from its own
            ' property, so both can be sent in one result with different values.
            If Slot IsNot Nothing Then
                ListOfNames.Add("Slot")
                ListOfValues.Add(Slot)
            End If
            ' Simulate is a separate key from Simulation above, and the two may carry different
            ' values in the same result.
            If Simulate IsNot Nothing Then
                ListOfNames.Add("Simulate")
                ListOfValues.Add(Simulate)
            End If
            ' Gateway and ABDriver are sent as plain pairs, with no lookup or check against
            ' ABLogixProcessorType or ABClassicProcessorType.
            If Gateway IsNot Nothing Then
                ListOfNames.Add("Gateway")
                ListOfValues.Add(Gateway)
            End If
            If ABDriver IsNot Nothing Then
                ListOfNames.Add("ABDriver")
                ListOfValues.Add(ABDriver)
            End If
            ' TransactionTimeout and ConnectionTimeout are two of several distinct timeout keys in
            ' this method, alongside Timeout, DBTimeout, SNMP_Timeout and the OPC UA timeouts.
            ' None of them falls back to another when unset.
            If TransactionTimeout IsNot Nothing Then
                ListOfNames.Add("TransactionTimeout")
                ListOfValues.Add(TransactionTimeout)
            End If
            If ConnectionTimeout IsNot Nothing Then
                ListOfNames.Add("ConnectionTimeout")
                ListOfValues.Add(ConnectionTimeout)
            End If
            ' AB_CSP_TCPPortNumber and AB_EIP_TCPPortNumber are separate from TCPPortNumber, and
            ' all three can appear together.
            If AB_CSP_TCPPortNumber IsNot Nothing Then
                ListOfNames.Add("AB_CSP_TCPPortNumber")
                ListOfValues.Add(AB_CSP_TCPPortNumber)
            End If
            If AB_EIP_TCPPortNumber IsNot Nothing Then
                ListOfNames.Add("AB_EIP_TCPPortNumber")
                ListOfValues.Add(AB_EIP_TCPPortNumber)
            End If

            ' ModbusEthernetType sits among the AB and Siemens settings rather than next to
            ' ModbusType. That placement only decides where its pair lands in the arrays.
            If ModbusEthernetType IsNot Nothing Then
                ListOfNames.Add("ModbusEthernetType")
                ListOfValues.Add(ModbusEthernetType)
            End If

            ' SiemensProcessorType, SiemensRack and SiemensSlot are sent here, while
            ' SiemensLinkType is sent much later. Failover keys exist only for the rack and the
            ' slot, as Failover_SiemensRack and Failover_SiemensSlot.
            If SiemensProcessorType IsNot Nothing Then
                ListOfNames.Add("SiemensProcessorType")
                ListOfValues.Add(SiemensProcessorType)
            End If
            If SiemensRack IsNot Nothing Then
                ListOfNames.Add("SiemensRack")
                ListOfValues.Add(SiemensRack)
            End If
            If SiemensSlot IsNot Nothing Then
                ListOfNames.Add("SiemensSlot")
                ListOfValues.Add(SiemensSlot)
            End If
            ' SSL and TLSVersion are independent keys. TLSVersion is sent even when SSL is absent
            ' or False.
            If SSL IsNot Nothing Then
                ListOfNames.Add("SSL")
                ListOfValues.Add(SSL)
            End If
            If TLSVersion IsNot Nothing Then
                ListOfNames.Add("TLSVersion")
                ListOfValues.Add(TLSVersion)
            End If
            ' The casing of the key text matters: this key is "UserName" with a capital N, while
            ' the OPC UA key is "OPCUAUsername" with a lower-case n. Copying one spelling onto the
            ' other changes which key is emitted.
            If UserName IsNot Nothing Then
                ListOfNames.Add("UserName")
                ListOfValues.Add(UserName)
            End If
            ' Password is one of several distinct password keys, alongside DBPassword,
            ' OPCUAPassword, Kafka_SaslPassword and the failover variants. Setting one never fills
            ' in another.
            If Password IsNot Nothing Then
                ListOfNames.Add("Password")
                ListOfValues.Add(Password)
            End If
            ' KeepAliveTime is separate from OPCUAMaxKeepAliveTime and from
            ' Kafka_SocketKeepaliveEnable. Each is sent only from its own property.
            If KeepAliveTime IsNot Nothing Then
                ListOfNames.Add("KeepAliveTime")
                ListOfValues.Add(KeepAliveTime)
            End If
            ' SessionExpiryInterval and ReconnectTime are sent independently of each other.
            ' ReconnectTime is also separate from DBReconnectTime and OPCUAReconnectDelay.
            If SessionExpiryInterval IsNot Nothing Then
                ListOfNames.Add("SessionExpiryInterval")
                ListOfValues.Add(SessionExpiryInterval)
            End If
            If ReconnectTime IsNot Nothing Then
                ListOfNames.Add("ReconnectTime")
                ListOfValues.Add(ReconnectTime)
            End If
            ' Every Azure setting is sent whenever it is supplied, whatever Azure_Type holds.
            If Azure_Type IsNot Nothing Then
                ListOfNames.Add("Azure_Type")
                ListOfValues.Add(Azure_Type)
            End If
            ' Schema_Type keeps its underscore, as Azure_Type does, while the other Azure keys
            ' below run together, as in AzureSchemaGroup. Each literal must match the exact text a
            ' reader expects.
            If Schema_Type IsNot Nothing Then
                ListOfNames.Add("Schema_Type")
                ListOfValues.Add(Schema_Type)
            End If
            If AzureEventHubHost IsNot Nothing Then
                ListOfNames.Add("AzureEventHubHost")
                ListOfValues.Add(AzureEventHubHost)
            End If
            If AzureIoTDeviceID IsNot Nothing Then
                ListOfNames.Add("AzureIoTDeviceID")
                ListOfValues.Add(AzureIoTDeviceID)
            End If
            ' Eleven of these Azure keys have a matching Failover_ key later, from
            ' AzureEventHubHost through AzureSchemaGUID. Azure_Type and Schema_Type have no
            ' failover key in this method.
            If AzureIoTConnectionString IsNot Nothing Then
                ListOfNames.Add("AzureIoTConnectionString")
                ListOfValues.Add(AzureIoTConnectionString)
            End If
            If AzureIoTHubURL IsNot Nothing Then
                ListOfNames.Add("AzureIoTHubURL")
                ListOfValues.Add(AzureIoTHubURL)
            End If
            If AzurePartitionKey IsNot Nothing Then
                ListOfNames.Add("AzurePartitionKey")
                ListOfValues.Add(AzurePartitionKey)
            End If
            If AzureIoTTransport IsNot Nothing Then
                ListOfNames.Add("AzureIoTTransport")
                ListOfValues.Add(AzureIoTTransport)
            End If
            If AzureTenantId IsNot Nothing Then
                ListOfNames.Add("AzureTenantId")
                ListOfValues.Add(AzureTenantId)
            End If
            If AzureClientId IsNot Nothing Then
                ListOfNames.Add("AzureClientId")
                ListOfValues.Add(AzureClientId)
            End If
            If AzureClientSecret IsNot Nothing Then
                ListOfNames.Add("AzureClientSecret")
                ListOfValues.Add(AzureClientSecret)
            End If
            If AzureSchemaGroup IsNot Nothing Then
                ListOfNames.Add("AzureSchemaGroup")
                ListOfValues.Add(AzureSchemaGroup)
            End If
            If AzureSchemaGUID IsNot Nothing Then
                ListOfNames.Add("AzureSchemaGUID")
                ListOfValues.Add(AzureSchemaGUID)
            End If
            ' CreateCertificate is sent alongside the certificate file paths. No block here
            ' chooses between creating a certificate and using the paths.
            If CreateCertificate IsNot Nothing Then
                ' All eight certificate keys in this group, from CreateCertificate to
                ' ServerPFXCertificatePassword, have a Failover_ twin later, and each twin is sent
                ' independently of its primary.
                ListOfNames.Add("CreateCertificate")
                ListOfValues.Add(CreateCertificate)
            End If
            If CertificateFilePath IsNot Nothing Then
                ListOfNames.Add("CertificateFilePath")
                ListOfValues.Add(CertificateFilePath)
            End If
            If PrivateKeyFilePath IsNot Nothing Then
                ListOfNames.Add("PrivateKeyFilePath")
                ListOfValues.Add(PrivateKeyFilePath)
            End If
            If PFXCertificateFilePath IsNot Nothing Then
                ListOfNames.Add("PFXCertificateFilePath")
                ListOfValues.Add(PFXCertificateFilePath)
            End If
            If PFXCertificatePassword IsNot Nothing Then
                ListOfNames.Add("PFXCertificatePassword")
                ListOfValues.Add(PFXCertificatePassword)
            End If
            If ServerCertificateFilePath IsNot Nothing Then
                ListOfNames.Add("ServerCertificateFilePath")
                ListOfValues.Add(ServerCertificateFilePath)
            End If
            If ServerPFXCertificateFilePath IsNot Nothing Then
                ListOfNames.Add("ServerPFXCertificateFilePath")
                ListOfValues.Add(ServerPFXCertificateFilePath)
            End If
            If ServerPFXCertificatePassword IsNot Nothing Then
                ListOfNames.Add("ServerPFXCertificatePassword")
                ListOfValues.Add(ServerPFXCertificatePassword)
            End If
            ' IoTEndPoint and AWSBrokerPort each have a failover key later. AWSBrokerPort is also
            ' separate from MQTTPort and TCPPortNumber.
            If IoTEndPoint IsNot Nothing Then
                ListOfNames.Add("IoTEndPoint")
                ListOfValues.Add(IoTEndPoint)
            End If
            If AWSBrokerPort IsNot Nothing Then
                ListOfNames.Add("AWSBrokerPort")
                ListOfValues.Add(AWSBrokerPort)
            End If
            ' RTSEnable is sent independently of the serial settings above, and its failover twin
            ' Failover_RTSEnable is sent on its own.
            If RTSEnable IsNot Nothing Then
                ListOfNames.Add("RTSEnable")
                ListOfValues.Add(RTSEnable)
            End If
            ' Timeout is a general key with no failover twin here. It is distinct from
            ' TransactionTimeout, ConnectionTimeout, DBTimeout and SNMP_Timeout.
            If Timeout IsNot Nothing Then
                ListOfNames.Add("Timeout")
                ListOfValues.Add(Timeout)
            End If

            ' The OPC UA settings are spread through this method. OPCUAEndPoint and the OPC UA
            ' timeouts are added further down. Their position only changes the order of the output
            ' pairs, not which pairs are sent.
            If OPCUAServer IsNot Nothing Then
                ListOfNames.Add("OPCUAServer")
                ListOfValues.Add(OPCUAServer)
            End If
            ' OPCUADomainNameSecurityOverride and OPCUADisableEndpointValidation have no failover
            ' keys in this method, unlike OPCUAServer, OPCUAUseSecurity and the OPC UA credential
            ' settings.
            If OPCUADomainNameSecurityOverride IsNot Nothing Then
                ListOfNames.Add("OPCUADomainNameSecurityOverride")
                ListOfValues.Add(OPCUADomainNameSecurityOverride)
            End If
            If OPCUAUseSecurity IsNot Nothing Then
                ListOfNames.Add("OPCUAUseSecurity")
                ListOfValues.Add(OPCUAUseSecurity)
            End If
            If OPCUADisableEndpointValidation IsNot Nothing Then
                ListOfNames.Add("OPCUADisableEndpointValidation")
                ListOfValues.Add(OPCUADisableEndpointValidation)
            End If
            If OPCUAAuthenticationType IsNot Nothing Then
                ListOfNames.Add("OPCUAAuthenticationType")
                ListOfValues.Add(OPCUAAuthenticationType)
            End If
            ' OPCUAUsername and OPCUAPassword are sent even when OPCUAAuthenticationType is unset
            ' or holds any other value. No block here selects credentials by authentication type.
            If OPCUAUsername IsNot Nothing Then
                ListOfNames.Add("OPCUAUsername")
                ListOfValues.Add(OPCUAUsername)
            End If
            If OPCUAPassword IsNot Nothing Then
                ListOfNames.Add("OPCUAPassword")
                ListOfValues.Add(OPCUAPassword)
            End If

            ' The OPC UA PFX keys are separate from PFXCertificateFilePath and
            ' PFXCertificatePassword above. Both sets can be sent together with different paths.
            If OPCUAPFXCertificateFilePath IsNot Nothing Then
                ListOfNames.Add("OPCUAPFXCertificateFilePath")
                ListOfValues.Add(OPCUAPFXCertificateFilePath)
            End If
            If OPCUAPFXCertificatePassword IsNot Nothing Then
                ListOfNames.Add("OPCUAPFXCertificatePassword")
                ListOfValues.Add(OPCUAPFXCertificatePassword)
            End If


            ' ModbusType and the earlier ModbusEthernetType are distinct keys. Both are sent if
            ' both are supplied.
            If ModbusType IsNot Nothing Then
                ListOfNames.Add("ModbusType")
                ListOfValues.Add(ModbusType)
            End If

            ' ModbusSlaveDeviceAddress is passed as supplied. An address of 0 is still sent,
            ' because only Nothing is skipped.
            If ModbusSlaveDeviceAddress IsNot Nothing Then
                ListOfNames.Add("ModbusSlaveDeviceAddress")
                ListOfValues.Add(ModbusSlaveDeviceAddress)
            End If

            ' SiemensLinkType sits apart from the other Siemens settings. Its position changes
            ' only the order of the output, and it has no failover key here.
            If SiemensLinkType IsNot Nothing Then
                ListOfNames.Add("SiemensLinkType")
                ListOfValues.Add(SiemensLinkType)
            End If

            ' UDIProperties is added as a single value, exactly as the property holds it, and is
            ' not flattened the way Tags_To_Publish is.
            If UDIProperties IsNot Nothing Then
                ListOfNames.Add("UDIProperties")
                ListOfValues.Add(UDIProperties)
            End If

            ' MachineName is sent on its own. It is separate from Host, DBServerName and
            ' IPAddress, and nothing here derives it from them.
            If MachineName IsNot Nothing Then
                ListOfNames.Add("MachineName")
                ListOfValues.Add(MachineName)
            End If

            ' MQTTBufferTimeout and MQTTMaxBufferMessages are independent of each other and of any
            ' other setting.
            If MQTTBufferTimeout IsNot Nothing Then
                ListOfNames.Add("MQTTBufferTimeout")
                ListOfValues.Add(MQTTBufferTimeout)
            End If

            If MQTTMaxBufferMessages IsNot Nothing Then
                ListOfNames.Add("MQTTMaxBufferMessages")
                ListOfValues.Add(MQTTMaxBufferMessages)
            End If

            ' RetainMessages is sent independently of the MQTT buffer settings and of MQTTPort.
            If RetainMessages IsNot Nothing Then
                ListOfNames.Add("RetainMessages")
                ListOfValues.Add(RetainMessages)
            End If

            ' ModbusDelayBetweenPackets is passed as supplied, regardless of ModbusType or
            ' ModbusEthernetType.
            If ModbusDelayBetweenPackets IsNot Nothing Then
                ListOfNames.Add("ModbusDelayBetweenPackets")
                ListOfValues.Add(ModbusDelayBetweenPackets)
            End If

            ' OPCUAEndPoint is sent here, well away from OPCUAServer, and its failover twin
            ' Failover_OPCUAEndPoint comes in the failover group.
            If OPCUAEndPoint IsNot Nothing Then
                ListOfNames.Add("OPCUAEndPoint")
                ListOfValues.Add(OPCUAEndPoint)
            End If

            ' AllowInvalidCertificate is sent independently of SSL, OPCUAUseSecurity and the
            ' certificate paths. It has no failover key in this method.
            If AllowInvalidCertificate IsNot Nothing Then
                ListOfNames.Add("AllowInvalidCertificate")
                ListOfValues.Add(AllowInvalidCertificate)
            End If

            ' MTConnect_AddTagsAutomatically and MTConnect_LiveDataUrl are sent even when
            ' MTConnect_Enable is absent or False.
            If MTConnect_Enable IsNot Nothing Then
                ListOfNames.Add("MTConnect_Enable")
                ListOfValues.Add(MTConnect_Enable)
            End If
            If MTConnect_AddTagsAutomatically IsNot Nothing Then
                ListOfNames.Add("MTConnect_AddTagsAutomatically")
                ListOfValues.Add(MTConnect_AddTagsAutomatically)
            End If
            If MTConnect_LiveDataUrl IsNot Nothing Then
                ListOfNames.Add("MTConnect_LiveDataUrl")
                ListOfValues.Add(MTConnect_LiveDataUrl)
            End If

            ' The BBMD settings below are sent even when BACnet_UseBBMD is absent or False. The
            ' COV lifetime is likewise sent without regard to BACnet_EnableCOV.
            If BACnet_LocalAddress IsNot Nothing Then
                ' BACnet_LocalAddress and BACnet_LocalPort are separate keys from IPAddress and
                ' TCPPortNumber. Setting the general address does not supply the BACnet one.
                ListOfNames.Add("BACnet_LocalAddress")
                ListOfValues.Add(BACnet_LocalAddress)
            End If
            If BACnet_LocalPort IsNot Nothing Then
                ListOfNames.Add("BACnet_LocalPort")
                ListOfValues.Add(BACnet_LocalPort)
            End If
            If BACnet_UseBBMD IsNot Nothing Then
                ListOfNames.Add("BACnet_UseBBMD")
                ListOfValues.Add(BACnet_UseBBMD)
            End If
            If BACnet_BBMDAddress IsNot Nothing Then
                ListOfNames.Add("BACnet_BBMDAddress")
                ListOfValues.Add(BACnet_BBMDAddress)
            End If
            If BACnet_BBMDTimeToLive IsNot Nothing Then
                ListOfNames.Add("BACnet_BBMDTimeToLive")
                ListOfValues.Add(BACnet_BBMDTimeToLive)
            End If
            ' BACnet_DiscoveryCacheLifetime and BACnet_MaxObjectsPerRead pass through unchecked. A
            ' value of 0 is still sent.
            If BACnet_DiscoveryCacheLifetime IsNot Nothing Then
                ListOfNames.Add("BACnet_DiscoveryCacheLifetime")
                ListOfValues.Add(BACnet_DiscoveryCacheLifetime)
            End If
            If BACnet_EnableCOV IsNot Nothing Then
                ListOfNames.Add("BACnet_EnableCOV")
                ListOfValues.Add(BACnet_EnableCOV)
            End If
            If BACnet_COVLifetime IsNot Nothing Then
                ListOfNames.Add("BACnet_COVLifetime")
                ListOfValues.Add(BACnet_COVLifetime)
            End If
            If BACnet_MaxObjectsPerRead IsNot Nothing Then
                ListOfNames.Add("BACnet_MaxObjectsPerRead")
                ListOfValues.Add(BACnet_MaxObjectsPerRead)
            End If

            ' DBProvider does not limit which database keys are sent. All of the per-database port
            ' keys can appear together, along with InfluxDBPort and RedshiftPort.
            If Interval IsNot Nothing Then
                ' Interval is a different key from Publish_Interval further down, and the two can
                ' both appear with different values.
                ListOfNames.Add("Interval")
                ListOfValues.Add(Interval)
            End If
            If DBProvider IsNot Nothing Then
                ListOfNames.Add("DBProvider")
                ListOfValues.Add(DBProvider)
            End If
            If DBServerName IsNot Nothing Then
                ListOfNames.Add("DBServerName")
                ListOfValues.Add(DBServerName)
            End If
            ' UseTagValueForDBServerName and TagForDBServerName are sent independently of each
            ' other and of DBServerName.
            If UseTagValueForDBServerName IsNot Nothing Then
                ListOfNames.Add("UseTagValueForDBServerName")
                ListOfValues.Add(UseTagValueForDBServerName)
            End If
            If TagForDBServerName IsNot Nothing Then
                ListOfNames.Add("TagForDBServerName")
                ListOfValues.Add(TagForDBServerName)
            End If
            ' DBEnableSSL, DBSSLCertificate, DBSSLKey and MySQLSSLMode are four independent keys.
            ' The certificate and key paths go out even when DBEnableSSL is False.
            If DBEnableSSL IsNot Nothing Then
                ListOfNames.Add("DBEnableSSL")
                ListOfValues.Add(DBEnableSSL)
            End If
            If DBSSLCertificate IsNot Nothing Then
                ListOfNames.Add("DBSSLCertificate")
                ListOfValues.Add(DBSSLCertificate)
            End If
            If DBSSLKey IsNot Nothing Then
                ListOfNames.Add("DBSSLKey")
                ListOfValues.Add(DBSSLKey)
            End If
            If MySQLSSLMode IsNot Nothing Then
                ListOfNames.Add("MySQLSSLMode")
                ListOfValues.Add(MySQLSSLMode)
            End If

            ' Each database port has its own key, so setting CassandraPort does not fill
            ' PostgreSQLPort or any other. A request for one provider may still carry another
            ' provider's port.
            If CassandraPort IsNot Nothing Then
                ListOfNames.Add("CassandraPort")
                ListOfValues.Add(CassandraPort)
            End If

            If PostgreSQLPort IsNot Nothing Then
                ListOfNames.Add("PostgreSQLPort")
                ListOfValues.Add(PostgreSQLPort)
            End If

            If SQLServerPort IsNot Nothing Then
                ListOfNames.Add("SQLServerPort")
                ListOfValues.Add(SQLServerPort)
            End If

            If OraclePort IsNot Nothing Then
                ListOfNames.Add("OraclePort")
                ListOfValues.Add(OraclePort)
            End If
            ' This key starts with a lower-case "m", matching its property, unlike the other port
            ' keys. Keep the literal exactly as written.
            If mySQLPort IsNot Nothing Then
                ListOfNames.Add("mySQLPort")
                ListOfValues.Add(mySQLPort)
            End If
            If MariaDBPort IsNot Nothing Then
                ListOfNames.Add("MariaDBPort")
                ListOfValues.Add(MariaDBPort)
            End If
            If MongoDBPort IsNot Nothing Then
                ListOfNames.Add("MongoDBPort")
                ListOfValues.Add(MongoDBPort)
            End If

            ' The InfluxDB keys are sent independently of InfluxDBVersion. The URL, bucket, org
            ' and token are all passed whatever version value is present.
            If InfluxDBPort IsNot Nothing Then
                ListOfNames.Add("InfluxDBPort")
                ListOfValues.Add(InfluxDBPort)
            End If

            If InfluxDBVersion IsNot Nothing Then
                ListOfNames.Add("InfluxDBVersion")
                ListOfValues.Add(InfluxDBVersion)
            End If

            If InfluxDBUrl IsNot Nothing Then
                ListOfNames.Add("InfluxDBUrl")
                ListOfValues.Add(InfluxDBUrl)
            End If

            If InfluxDBBucket IsNot Nothing Then
                ListOfNames.Add("InfluxDBBucket")
                ListOfValues.Add(InfluxDBBucket)
            End If

            If InfluxDBOrg IsNot Nothing Then
                ListOfNames.Add("InfluxDBOrg")
                ListOfValues.Add(InfluxDBOrg)
            End If

            If InfluxDBToken IsNot Nothing Then
                ListOfNames.Add("InfluxDBToken")
                ListOfValues.Add(InfluxDBToken)
            End If

            ' Url, SecretKey, AmazonRegion, Cluster and AccessKey use short unprefixed keys. Their
            ' literals must stay as written, since no prefix ties them to a provider.
            If Url IsNot Nothing Then
                ListOfNames.Add("Url")
                ListOfValues.Add(Url)
            End If

            If SecretKey IsNot Nothing Then
                ListOfNames.Add("SecretKey")
                ListOfValues.Add(SecretKey)
            End If

            If AmazonRegion IsNot Nothing Then
                ListOfNames.Add("AmazonRegion")
                ListOfValues.Add(AmazonRegion)
            End If

            If Cluster IsNot Nothing Then
                ListOfNames.Add("Cluster")
                ListOfValues.Add(Cluster)
            End If

            If AccessKey IsNot Nothing Then
                ListOfNames.Add("AccessKey")
                ListOfValues.Add(AccessKey)
            End If

            ' RedshiftPort joins the other per-database port keys. It is sent when supplied,
            ' whatever DBProvider holds.
            If RedshiftPort IsNot Nothing Then
                ListOfNames.Add("RedshiftPort")
                ListOfValues.Add(RedshiftPort)
            End If

            ' OracleTNSNamesFolder is sent even when OracleUseTNSNamesFile is False or unset.
            If OracleUseTNSNamesFile IsNot Nothing Then
                ListOfNames.Add("OracleUseTNSNamesFile")
                ListOfValues.Add(OracleUseTNSNamesFile)
            End If
            If OracleTNSNamesFolder IsNot Nothing Then
                ListOfNames.Add("OracleTNSNamesFolder")
                ListOfValues.Add(OracleTNSNamesFolder)
            End If

            ' DatabaseName, UseTagValueForDatabaseName and TagForDatabaseName follow the same
            ' independent rule as the DB server name trio.
            If DatabaseName IsNot Nothing Then
                ListOfNames.Add("DatabaseName")
                ListOfValues.Add(DatabaseName)
            End If
            If UseTagValueForDatabaseName IsNot Nothing Then
                ListOfNames.Add("UseTagValueForDatabaseName")
                ListOfValues.Add(UseTagValueForDatabaseName)
            End If
            If TagForDatabaseName IsNot Nothing Then
                ListOfNames.Add("TagForDatabaseName")
                ListOfValues.Add(TagForDatabaseName)
            End If
            ' UseWinNTAuthentication does not suppress DBUserName or DBPassword. Both are still
            ' sent if they are supplied.
            If UseWinNTAuthentication IsNot Nothing Then
                ListOfNames.Add("UseWinNTAuthentication")
                ListOfValues.Add(UseWinNTAuthentication)
            End If
            If DBUserName IsNot Nothing Then
                ListOfNames.Add("DBUserName")
                ListOfValues.Add(DBUserName)
            End If
            If DBPassword IsNot Nothing Then
                ListOfNames.Add("DBPassword")
                ListOfValues.Add(DBPassword)
            End If
            ' TrustServerCertificate is a database-side key, separate from AllowInvalidCertificate
            ' above. The two are sent independently.
            If TrustServerCertificate IsNot Nothing Then
                ListOfNames.Add("TrustServerCertificate")
                ListOfValues.Add(TrustServerCertificate)
            End If
            ' DBConnectTimeout, DBReconnectTime and DBTimeout are three distinct keys. No relation
            ' between their values is checked here.
            If DBConnectTimeout IsNot Nothing Then
                ListOfNames.Add("DBConnectTimeout")
                ListOfValues.Add(DBConnectTimeout)
            End If
            If DBReconnectTime IsNot Nothing Then
                ListOfNames.Add("DBReconnectTime")
                ListOfValues.Add(DBReconnectTime)
            End If
            If DBTimeout IsNot Nothing Then
                ListOfNames.Add("DBTimeout")
                ListOfValues.Add(DBTimeout)
            End If
            ' AllowWrites and DisableWritingNullValues are independent flags. Either can be sent
            ' without the other.
            If AllowWrites IsNot Nothing Then
                ListOfNames.Add("AllowWrites")
                ListOfValues.Add(AllowWrites)
            End If

            If DisableWritingNullValues IsNot Nothing Then
                ListOfNames.Add("DisableWritingNullValues")
                ListOfValues.Add(DisableWritingNullValues)
            End If

            ' MQTTPort is separate from TCPPortNumber and AWSBrokerPort, and all three can appear
            ' together.
            If MQTTPort IsNot Nothing Then
                ' MQTTPort has its own failover key, Failover_MQTTPort, sent on its own further
                ' down.
                ListOfNames.Add("MQTTPort")
                ListOfValues.Add(MQTTPort)
            End If

            ' No ordering between the OPC UA timeout values is checked here. For example, a
            ' session timeout shorter than the operation timeout passes through unchanged.
            If OPCUAWatchdogTimeout IsNot Nothing Then
                ListOfNames.Add("OPCUAWatchdogTimeout")
                ListOfValues.Add(OPCUAWatchdogTimeout)
            End If

            If OPCUASessionTimeout IsNot Nothing Then
                ListOfNames.Add("OPCUASessionTimeout")
                ListOfValues.Add(OPCUASessionTimeout)
            End If

            If OPCUAOperationTimeout IsNot Nothing Then
                ListOfNames.Add("OPCUAOperationTimeout")
                ListOfValues.Add(OPCUAOperationTimeout)
            End If

            If OPCUAPublishTimeout IsNot Nothing Then
                ListOfNames.Add("OPCUAPublishTimeout")
                ListOfValues.Add(OPCUAPublishTimeout)
            End If

            If OPCUASecureChannelTimeout IsNot Nothing Then
                ListOfNames.Add("OPCUASecureChannelTimeout")
                ListOfValues.Add(OPCUASecureChannelTimeout)
            End If

            If OPCUAMaxKeepAliveTime IsNot Nothing Then
                ListOfNames.Add("OPCUAMaxKeepAliveTime")
                ListOfValues.Add(OPCUAMaxKeepAliveTime)
            End If

            If OPCUALifetime IsNot Nothing Then
                ListOfNames.Add("OPCUALifetime")
                ListOfValues.Add(OPCUALifetime)
            End If

            If OPCUAMaxNotificationsPerPublish IsNot Nothing Then
                ListOfNames.Add("OPCUAMaxNotificationsPerPublish")
                ListOfValues.Add(OPCUAMaxNotificationsPerPublish)
            End If

            ' OPCUAPriority is sent even when it is 0, since only Nothing is skipped.
            If OPCUAPriority IsNot Nothing Then
                ListOfNames.Add("OPCUAPriority")
                ListOfValues.Add(OPCUAPriority)
            End If

            If OPCUAWatchdogCycleTime IsNot Nothing Then
                ListOfNames.Add("OPCUAWatchdogCycleTime")
                ListOfValues.Add(OPCUAWatchdogCycleTime)
            End If

            If OPCUAReconnectDelay IsNot Nothing Then
                ListOfNames.Add("OPCUAReconnectDelay")
                ListOfValues.Add(OPCUAReconnectDelay)
            End If

            If OPCUAReconnectTimeout IsNot Nothing Then
                ListOfNames.Add("OPCUAReconnectTimeout")
                ListOfValues.Add(OPCUAReconnectTimeout)
            End If

            ' For example, an OPCUADefaultNamespaceIndex of 0 produces the pair
            ' "OPCUADefaultNamespaceIndex", 0. The only way to omit it is to leave the property
            ' Nothing.
            If OPCUADefaultNamespaceIndex IsNot Nothing Then
                ListOfNames.Add("OPCUADefaultNamespaceIndex")
                ListOfValues.Add(OPCUADefaultNamespaceIndex)
            End If

            ' DisableNagle is sent on its own, with no link to any connection type.
            If DisableNagle IsNot Nothing Then
                ListOfNames.Add("DisableNagle")
                ListOfValues.Add(DisableNagle)
            End If
            ' EnableSingleWrite and EnableMultipleWrite are separate keys. Both may be True in the
            ' same result, since neither block looks at the other.
            If EnableSingleWrite IsNot Nothing Then
                ListOfNames.Add("EnableSingleWrite")
                ListOfValues.Add(EnableSingleWrite)
            End If
            If EnableMultipleWrite IsNot Nothing Then
                ListOfNames.Add("EnableMultipleWrite")
                ListOfValues.Add(EnableMultipleWrite)
            End If
            ' SerialPortName is sent here, long after SerialPortNumber. The distance only affects
            ' output order.
            If SerialPortName IsNot Nothing Then
                ListOfNames.Add("SerialPortName")
                ListOfValues.Add(SerialPortName)
            End If
            ' WriteLatestValueOnly is a different key from Publish_Latest_Value_Only further down,
            ' and both can be sent.
            If WriteLatestValueOnly IsNot Nothing Then
                ListOfNames.Add("WriteLatestValueOnly")
                ListOfValues.Add(WriteLatestValueOnly)
            End If
            ' SingleWrite is a different key from EnableSingleWrite above, and both can be sent.
            If SingleWrite IsNot Nothing Then
                ListOfNames.Add("SingleWrite")
                ListOfValues.Add(SingleWrite)
            End If
            ' ReadAfterWrite is sent independently of AllowWrites and of the write-mode flags
            ' above.
            If ReadAfterWrite IsNot Nothing Then
                ListOfNames.Add("ReadAfterWrite")
                ListOfValues.Add(ReadAfterWrite)
            End If
            ' The three Sparkplug B publish filters are independent; any subset of them may be
            ' sent.
            If Publish_SpB_Group_ID_Filter IsNot Nothing Then
                ListOfNames.Add("Publish_SpB_Group_ID_Filter")
                ListOfValues.Add(Publish_SpB_Group_ID_Filter)
            End If
            If Publish_SpB_Edge_Node_ID_Filter IsNot Nothing Then
                ListOfNames.Add("Publish_SpB_Edge_Node_ID_Filter")
                ListOfValues.Add(Publish_SpB_Edge_Node_ID_Filter)
            End If
            If Publish_SpB_Device_ID_Filter IsNot Nothing Then
                ListOfNames.Add("Publish_SpB_Device_ID_Filter")
                ListOfValues.Add(Publish_SpB_Device_ID_Filter)
            End If
            ' The Publish_Selected_Tags flag and the Tags_To_Publish list are sent independently.
            ' The list goes out even when the flag is absent or False.
            If Publish_Selected_Tags IsNot Nothing Then
                ListOfNames.Add("Publish_Selected_Tags")
                ListOfValues.Add(Publish_Selected_Tags)
            End If
            ' This is the only setting whose value is reshaped before it is added. Every other
            ' value goes in exactly as the property holds it.
            If Tags_To_Publish IsNot Nothing Then
                ListOfNames.Add("Tags_To_Publish")
                ' The list is read once into a local. The loop below then indexes the local, with
                ' positions 0 to Count - 1.
                Dim TagList As List(Of TagAndId) = Tags_To_Publish
                ' Count is taken once here. Both the array size and the loop's upper bound come
                ' from this single value, so the two agree.
                Dim arrayLength As Integer = TagList.Count
                ' VB declares an array by its upper bound, so a bound of (n * 2) - 1 gives exactly
                ' n * 2 slots. With 3 tags the bound is 5 and the array holds 6 strings. An empty
                ' list gives a bound of -1, which is a zero-length array. So an empty
                ' Tags_To_Publish is still sent, as an empty array, rather than being skipped.
                Dim tagArray(((arrayLength * 2) - 1)) As String
                ' Tag i goes to index 2i and its id to index 2i + 1. For tags T1 with id 7 and T2
                ' with id 9, the array is T1, "7", T2, "9". Pairs are carried only by position, so
                ' any reader must step through the array two at a time.
                For tagIndex As Integer = 0 To arrayLength - 1
                    ' Every slot from 0 to 2n - 1 is written exactly once: index 2i by this line
                    ' and 2i + 1 by the id line. With 2 tags, the loop writes slots 0 and 1, then
                    ' 2 and 3, and leaves none at their default.
                    tagArray((tagIndex * 2)) = TagList(tagIndex).Tag
                    ' CStr turns the id into text so the whole array can be one String type. The
                    ' id leaves here as its CStr text, not in its own type.
                    tagArray((tagIndex * 2) + 1) = CStr(TagList(tagIndex).Id)
                Next
                ' The flattened array is added, not the list. Its single name entry was added at
                ' the top of this block, so the two lists stay aligned.
                ListOfValues.Add(tagArray)
            End If

            ' Every Publish_ payload setting is sent on its own. The Id and Name settings are
            ' included even when their matching Include flag is absent or False.
            If Publish_Payload_Name IsNot Nothing Then
                ' Publish_Payload_Name is sent on its own, whatever the include flags hold.
                ListOfNames.Add("Publish_Payload_Name")
                ListOfValues.Add(Publish_Payload_Name)
            End If

            If Publish_Include_Payload_Timestamp IsNot Nothing Then
                ListOfNames.Add("Publish_Include_Payload_Timestamp")
                ListOfValues.Add(Publish_Include_Payload_Timestamp)
            End If

            If Publish_Include_Payload_Timestamp_In_Each_Value IsNot Nothing Then
                ListOfNames.Add("Publish_Include_Payload_Timestamp_In_Each_Value")
                ListOfValues.Add(Publish_Include_Payload_Timestamp_In_Each_Value)
            End If

            ' The payload timestamp keys (Publish_Payload_Timestamp_Id, _Type and _Format) are
            ' distinct from Publish_Timestamp_Id, _Type and _Format further down. Both sets can
            ' appear in one result.
            If Publish_Payload_Timestamp_Id IsNot Nothing Then
                ListOfNames.Add("Publish_Payload_Timestamp_Id")
                ListOfValues.Add(Publish_Payload_Timestamp_Id)
            End If

            If Publish_Payload_Timestamp_Type IsNot Nothing Then
                ListOfNames.Add("Publish_Payload_Timestamp_Type")
                ListOfValues.Add(Publish_Payload_Timestamp_Type)
            End If

            If Publish_Payload_Timestamp_Format IsNot Nothing Then
                ListOfNames.Add("Publish_Payload_Timestamp_Format")
                ListOfValues.Add(Publish_Payload_Timestamp_Format)
            End If

            If Publish_Include_Payload_Id IsNot Nothing Then
                ListOfNames.Add("Publish_Include_Payload_Id")
                ListOfValues.Add(Publish_Include_Payload_Id)
            End If

            If Publish_Payload_Id_Name IsNot Nothing Then
                ListOfNames.Add("Publish_Payload_Id_Name")
                ListOfValues.Add(Publish_Payload_Id_Name)
            End If

            If Publish_Payload_Id IsNot Nothing Then
                ListOfNames.Add("Publish_Payload_Id")
                ListOfValues.Add(Publish_Payload_Id)
            End If

            ' Publish_Values_Id, Publish_Tag_Id and Publish_Value_Id are three different keys.
            ' Note the plural in the first and the singular in the last.
            If Publish_Values_Id IsNot Nothing Then
                ListOfNames.Add("Publish_Values_Id")
                ListOfValues.Add(Publish_Values_Id)
            End If

            If Publish_Tag_Id IsNot Nothing Then
                ListOfNames.Add("Publish_Tag_Id")
                ListOfValues.Add(Publish_Tag_Id)
            End If
            If Publish_Value_Id IsNot Nothing Then
                ListOfNames.Add("Publish_Value_Id")
                ListOfValues.Add(Publish_Value_Id)
            End If

            ' Publish_Quality_Id is sent even when Publish_Include_Quality is False or unset.
            If Publish_Include_Quality IsNot Nothing Then
                ListOfNames.Add("Publish_Include_Quality")
                ListOfValues.Add(Publish_Include_Quality)
            End If

            If Publish_Quality_Id IsNot Nothing Then
                ListOfNames.Add("Publish_Quality_Id")
                ListOfValues.Add(Publish_Quality_Id)
            End If

            ' Publish_Timestamp_Id, _Type and _Format are sent whatever Publish_Include_Timestamp
            ' holds.
            If Publish_Include_Timestamp IsNot Nothing Then
                ListOfNames.Add("Publish_Include_Timestamp")
                ListOfValues.Add(Publish_Include_Timestamp)
            End If

            If Publish_Timestamp_Id IsNot Nothing Then
                ListOfNames.Add("Publish_Timestamp_Id")
                ListOfValues.Add(Publish_Timestamp_Id)
            End If

            If Publish_Timestamp_Type IsNot Nothing Then
                ListOfNames.Add("Publish_Timestamp_Type")
                ListOfValues.Add(Publish_Timestamp_Type)
            End If

            If Publish_Timestamp_Format IsNot Nothing Then
                ListOfNames.Add("Publish_Timestamp_Format")
                ListOfValues.Add(Publish_Timestamp_Format)
            End If

            ' Publish_Interval is passed as supplied. Its value is not compared with
            ' Include_Tags_Time or any other period here.
            If Publish_Interval IsNot Nothing Then
                ListOfNames.Add("Publish_Interval")
                ListOfValues.Add(Publish_Interval)
            End If
            ' Publish_On_Startup and Publish_Latest_Value_Only are independent flags, each sent
            ' when supplied.
            If Publish_On_Startup IsNot Nothing Then
                ListOfNames.Add("Publish_On_Startup")
                ListOfValues.Add(Publish_On_Startup)
            End If
            If Publish_Latest_Value_Only IsNot Nothing Then
                ListOfNames.Add("Publish_Latest_Value_Only")
                ListOfValues.Add(Publish_Latest_Value_Only)
            End If
            ' Publish_Boolean_As_Number is passed as the flag itself. No value in this method is
            ' converted according to it.
            If Publish_Boolean_As_Number IsNot Nothing Then
                ListOfNames.Add("Publish_Boolean_As_Number")
                ListOfValues.Add(Publish_Boolean_As_Number)
            End If

            ' Override_Value_Hold_Time and Value_When_Bad are sent whatever
            ' Override_Value_When_Bad_Type holds.
            If Override_Value_When_Bad_Type IsNot Nothing Then
                ListOfNames.Add("Override_Value_When_Bad_Type")
                ListOfValues.Add(Override_Value_When_Bad_Type)
            End If
            If Override_Value_Hold_Time IsNot Nothing Then
                ListOfNames.Add("Override_Value_Hold_Time")
                ListOfValues.Add(Override_Value_Hold_Time)
            End If
            If Value_When_Bad IsNot Nothing Then
                ListOfNames.Add("Value_When_Bad")
                ListOfValues.Add(Value_When_Bad)
            End If
            ' The casing differs between these two keys: "Publish_Topic_ID" ends in upper-case ID,
            ' while "Publish_Include_Topic_Id" ends in Id. Each literal must keep its own casing.
            If Publish_All_Tags_As_One_Topic IsNot Nothing Then
                ListOfNames.Add("Publish_All_Tags_As_One_Topic")
                ListOfValues.Add(Publish_All_Tags_As_One_Topic)
            End If
            If Publish_Topic_ID IsNot Nothing Then
                ListOfNames.Add("Publish_Topic_ID")
                ListOfValues.Add(Publish_Topic_ID)
            End If

            If Publish_Include_Topic_Id IsNot Nothing Then
                ListOfNames.Add("Publish_Include_Topic_Id")
                ListOfValues.Add(Publish_Include_Topic_Id)
            End If

            ' These two keys begin with "Include_", not "Publish_". Include_Tags_For_Period and
            ' Include_Tags_Time are sent even when Include_All_Tags_Each_Publish is unset.
            If Include_All_Tags_Each_Publish IsNot Nothing Then
                ListOfNames.Add("Include_All_Tags_Each_Publish")
                ListOfValues.Add(Include_All_Tags_Each_Publish)
            End If
            If Include_Tags_For_Period IsNot Nothing Then
                ListOfNames.Add("Include_Tags_For_Period")
                ListOfValues.Add(Include_Tags_For_Period)
            End If
            If Include_Tags_Time IsNot Nothing Then
                ListOfNames.Add("Include_Tags_Time")
                ListOfValues.Add(Include_Tags_Time)
            End If
            ' Publish_Trigger_Tag, Publish_Digital_Trigger_Type and Publish_Time_of_Day are sent
            ' regardless of Publish_Type. Settings for several publish types can appear together.
            If Publish_Type IsNot Nothing Then
                ListOfNames.Add("Publish_Type")
                ListOfValues.Add(Publish_Type)
            End If
            If Publish_Trigger_Tag IsNot Nothing Then
                ListOfNames.Add("Publish_Trigger_Tag")
                ListOfValues.Add(Publish_Trigger_Tag)
            End If
            If Publish_Digital_Trigger_Type IsNot Nothing Then
                ListOfNames.Add("Publish_Digital_Trigger_Type")
                ListOfValues.Add(Publish_Digital_Trigger_Type)
            End If
            If Publish_Time_of_Day IsNot Nothing Then
                ListOfNames.Add("Publish_Time_of_Day")
                ListOfValues.Add(Publish_Time_of_Day)
            End If
            ' LastInFirstOut is sent even when EnableStoreAndForward is absent or False.
            If EnableStoreAndForward IsNot Nothing Then
                ' EnableStoreAndForward has no failover key in this method.
                ListOfNames.Add("EnableStoreAndForward")
                ListOfValues.Add(EnableStoreAndForward)
            End If
            If LastInFirstOut IsNot Nothing Then
                ListOfNames.Add("LastInFirstOut")
                ListOfValues.Add(LastInFirstOut)
            End If
            ' EnableFailover does not gate the Failover_ entries that follow. Each of them is sent
            ' whenever it is supplied, even if EnableFailover is absent or False.
            If EnableFailover IsNot Nothing Then
                ListOfNames.Add("EnableFailover")
                ListOfValues.Add(EnableFailover)
            End If
            ' Failover keys here are the primary key with "Failover_" in front; for example,
            ' BaudRate becomes Failover_BaudRate. The Snowflake and Kafka failover keys further
            ' down put their own prefix first instead, as in Snowflake_Failover_User and
            ' Kafka_Failover_SaslUsername.
            If Failover_SerialPortNumber IsNot Nothing Then
                ' The serial failover keys are sent in the order SerialPortNumber, SerialPortName,
                ' BaudRate, Parity, DataBits, StopBits, RTSEnable. Each one is independent of the
                ' others and of its primary.
                ListOfNames.Add("Failover_SerialPortNumber")
                ListOfValues.Add(Failover_SerialPortNumber)
            End If
            If Failover_SerialPortName IsNot Nothing Then
                ListOfNames.Add("Failover_SerialPortName")
                ListOfValues.Add(Failover_SerialPortName)
            End If
            If Failover_BaudRate IsNot Nothing Then
                ListOfNames.Add("Failover_BaudRate")
                ListOfValues.Add(Failover_BaudRate)
            End If
            If Failover_Parity IsNot Nothing Then
                ListOfNames.Add("Failover_Parity")
                ListOfValues.Add(Failover_Parity)
            End If
            If Failover_DataBits IsNot Nothing Then
                ListOfNames.Add("Failover_DataBits")
                ListOfValues.Add(Failover_DataBits)
            End If
            If Failover_StopBits IsNot Nothing Then
                ListOfNames.Add("Failover_StopBits")
                ListOfValues.Add(Failover_StopBits)
            End If
            If Failover_RTSEnable IsNot Nothing Then
                ListOfNames.Add("Failover_RTSEnable")
                ListOfValues.Add(Failover_RTSEnable)
            End If

            ' Failover_IPAddress, Failover_AWSBrokerPort and Failover_TCPPortNumber are sent even
            ' when their primary keys are unset.
            If Failover_IPAddress IsNot Nothing Then
                ListOfNames.Add("Failover_IPAddress")
                ListOfValues.Add(Failover_IPAddress)
            End If
            If Failover_AWSBrokerPort IsNot Nothing Then
                ListOfNames.Add("Failover_AWSBrokerPort")
                ListOfValues.Add(Failover_AWSBrokerPort)
            End If
            If Failover_TCPPortNumber IsNot Nothing Then
                ListOfNames.Add("Failover_TCPPortNumber")
                ListOfValues.Add(Failover_TCPPortNumber)
            End If

            ' Failover_MQTTPort is passed as supplied. A value of 0 is still sent.
            If Failover_MQTTPort IsNot Nothing Then
                ListOfNames.Add("Failover_MQTTPort")
                ListOfValues.Add(Failover_MQTTPort)
            End If

            ' The two AB failover port keys are followed by Failover_Backplane and Failover_Slot.
            ' None of them is checked against the primary AB settings.
            If Failover_AB_CSP_TCPPortNumber IsNot Nothing Then
                ListOfNames.Add("Failover_AB_CSP_TCPPortNumber")
                ListOfValues.Add(Failover_AB_CSP_TCPPortNumber)
            End If
            If Failover_AB_EIP_TCPPortNumber IsNot Nothing Then
                ListOfNames.Add("Failover_AB_EIP_TCPPortNumber")
                ListOfValues.Add(Failover_AB_EIP_TCPPortNumber)
            End If
            If Failover_Backplane IsNot Nothing Then
                ListOfNames.Add("Failover_Backplane")
                ListOfValues.Add(Failover_Backplane)
            End If
            If Failover_Slot IsNot Nothing Then
                ListOfNames.Add("Failover_Slot")
                ListOfValues.Add(Failover_Slot)
            End If
            ' Only rack and slot have Siemens failover keys here. There is no failover key for
            ' SiemensProcessorType or SiemensLinkType.
            If Failover_SiemensRack IsNot Nothing Then
                ListOfNames.Add("Failover_SiemensRack")
                ListOfValues.Add(Failover_SiemensRack)
            End If
            If Failover_SiemensSlot IsNot Nothing Then
                ListOfNames.Add("Failover_SiemensSlot")
                ListOfValues.Add(Failover_SiemensSlot)
            End If
            ' The Azure failover keys follow the primary Azure group's order, from EventHubHost to
            ' SchemaGUID.
            If Failover_AzureEventHubHost IsNot Nothing Then
                ListOfNames.Add("Failover_AzureEventHubHost")
                ListOfValues.Add(Failover_AzureEventHubHost)
            End If
            If Failover_AzureIoTDeviceID IsNot Nothing Then
                ListOfNames.Add("Failover_AzureIoTDeviceID")
                ListOfValues.Add(Failover_AzureIoTDeviceID)
            End If
            If Failover_AzureIoTConnectionString IsNot Nothing Then
                ListOfNames.Add("Failover_AzureIoTConnectionString")
                ListOfValues.Add(Failover_AzureIoTConnectionString)
            End If
            If Failover_AzureIoTHubURL IsNot Nothing Then
                ListOfNames.Add("Failover_AzureIoTHubURL")
                ListOfValues.Add(Failover_AzureIoTHubURL)
            End If
            If Failover_AzurePartitionKey IsNot Nothing Then
                ListOfNames.Add("Failover_AzurePartitionKey")
                ListOfValues.Add(Failover_AzurePartitionKey)
            End If
            If Failover_AzureIoTTransport IsNot Nothing Then
                ListOfNames.Add("Failover_AzureIoTTransport")
                ListOfValues.Add(Failover_AzureIoTTransport)
            End If
            If Failover_AzureTenantId IsNot Nothing Then
                ListOfNames.Add("Failover_AzureTenantId")
                ListOfValues.Add(Failover_AzureTenantId)
            End If
            If Failover_AzureClientId IsNot Nothing Then
                ListOfNames.Add("Failover_AzureClientId")
                ListOfValues.Add(Failover_AzureClientId)
            End If
            If Failover_AzureClientSecret IsNot Nothing Then
                ListOfNames.Add("Failover_AzureClientSecret")
                ListOfValues.Add(Failover_AzureClientSecret)
            End If
            If Failover_AzureSchemaGroup IsNot Nothing Then
                ListOfNames.Add("Failover_AzureSchemaGroup")
                ListOfValues.Add(Failover_AzureSchemaGroup)
            End If
            If Failover_AzureSchemaGUID IsNot Nothing Then
                ListOfNames.Add("Failover_AzureSchemaGUID")
                ListOfValues.Add(Failover_AzureSchemaGUID)
            End If
            ' Failover_IoTEndPoint is the only failover key here for the IoT endpoint setting, and
            ' it is sent on its own.
            If Failover_IoTEndPoint IsNot Nothing Then
                ListOfNames.Add("Failover_IoTEndPoint")
                ListOfValues.Add(Failover_IoTEndPoint)
            End If
            ' OPC UA failover keys exist for Server, EndPoint, AuthenticationType, Username,
            ' Password, the two PFX settings and UseSecurity. Keep the lower-case n in
            ' Failover_OPCUAUsername.
            If Failover_OPCUAServer IsNot Nothing Then
                ListOfNames.Add("Failover_OPCUAServer")
                ListOfValues.Add(Failover_OPCUAServer)
            End If

            If Failover_OPCUAEndPoint IsNot Nothing Then
                ListOfNames.Add("Failover_OPCUAEndPoint")
                ListOfValues.Add(Failover_OPCUAEndPoint)
            End If

            If Failover_OPCUAAuthenticationType IsNot Nothing Then
                ListOfNames.Add("Failover_OPCUAAuthenticationType")
                ListOfValues.Add(Failover_OPCUAAuthenticationType)
            End If

            If Failover_OPCUAUsername IsNot Nothing Then
                ListOfNames.Add("Failover_OPCUAUsername")
                ListOfValues.Add(Failover_OPCUAUsername)
            End If

            If Failover_OPCUAPassword IsNot Nothing Then
                ListOfNames.Add("Failover_OPCUAPassword")
                ListOfValues.Add(Failover_OPCUAPassword)
            End If
            If Failover_OPCUAPFXCertificateFilePath IsNot Nothing Then
                ListOfNames.Add("Failover_OPCUAPFXCertificateFilePath")
                ListOfValues.Add(Failover_OPCUAPFXCertificateFilePath)
            End If
            If Failover_OPCUAPFXCertificatePassword IsNot Nothing Then
                ListOfNames.Add("Failover_OPCUAPFXCertificatePassword")
                ListOfValues.Add(Failover_OPCUAPFXCertificatePassword)
            End If
            If Failover_OPCUAUseSecurity IsNot Nothing Then
                ListOfNames.Add("Failover_OPCUAUseSecurity")
                ListOfValues.Add(Failover_OPCUAUseSecurity)
            End If

            ' Failover_MTConnect_LiveDataUrl is the only MTConnect failover key. MTConnect_Enable
            ' and MTConnect_AddTagsAutomatically have none.
            If Failover_MTConnect_LiveDataUrl IsNot Nothing Then
                ListOfNames.Add("Failover_MTConnect_LiveDataUrl")
                ListOfValues.Add(Failover_MTConnect_LiveDataUrl)
            End If

            ' Failover_UserName keeps the capital N of UserName, matching its primary key.
            If Failover_UserName IsNot Nothing Then
                ListOfNames.Add("Failover_UserName")
                ListOfValues.Add(Failover_UserName)
            End If
            If Failover_Password IsNot Nothing Then
                ListOfNames.Add("Failover_Password")
                ListOfValues.Add(Failover_Password)
            End If
            ' The certificate failover keys mirror the primary certificate group in the same
            ' order, each sent independently.
            If Failover_CreateCertificate IsNot Nothing Then
                ListOfNames.Add("Failover_CreateCertificate")
                ListOfValues.Add(Failover_CreateCertificate)
            End If
            If Failover_CertificateFilePath IsNot Nothing Then
                ListOfNames.Add("Failover_CertificateFilePath")
                ListOfValues.Add(Failover_CertificateFilePath)
            End If
            If Failover_PrivateKeyFilePath IsNot Nothing Then
                ListOfNames.Add("Failover_PrivateKeyFilePath")
                ListOfValues.Add(Failover_PrivateKeyFilePath)
            End If

            If Failover_PFXCertificateFilePath IsNot Nothing Then
                ListOfNames.Add("Failover_PFXCertificateFilePath")
                ListOfValues.Add(Failover_PFXCertificateFilePath)
            End If
            If Failover_PFXCertificatePassword IsNot Nothing Then
                ListOfNames.Add("Failover_PFXCertificatePassword")
                ListOfValues.Add(Failover_PFXCertificatePassword)
            End If
            If Failover_ServerCertificateFilePath IsNot Nothing Then
                ListOfNames.Add("Failover_ServerCertificateFilePath")
                ListOfValues.Add(Failover_ServerCertificateFilePath)
            End If
            If Failover_ServerPFXCertificateFilePath IsNot Nothing Then
                ListOfNames.Add("Failover_ServerPFXCertificateFilePath")
                ListOfValues.Add(Failover_ServerPFXCertificateFilePath)
            End If
            If Failover_ServerPFXCertificatePassword IsNot Nothing Then
                ListOfNames.Add("Failover_ServerPFXCertificatePassword")
                ListOfValues.Add(Failover_ServerPFXCertificatePassword)
            End If

            ' Kafka_BootstrapServers sits apart from the other Kafka settings. That changes only
            ' where it lands in the output order, not whether it is sent.
            If Kafka_BootstrapServers IsNot Nothing Then
                ListOfNames.Add("Kafka_BootstrapServers")
                ListOfValues.Add(Kafka_BootstrapServers)
            End If

            ' Every Snowflake setting is sent when supplied, whatever Snowflake_TransportType or
            ' Snowflake_AuthType hold.
            If Snowflake_TransportType IsNot Nothing Then
                ' The Snowflake keys use the "Snowflake_" prefix throughout, and each literal
                ' matches its property name.
                ListOfNames.Add("Snowflake_TransportType")
                ListOfValues.Add(Snowflake_TransportType)
            End If
            If Snowflake_AccountIdentifier IsNot Nothing Then
                ListOfNames.Add("Snowflake_AccountIdentifier")
                ListOfValues.Add(Snowflake_AccountIdentifier)
            End If
            If Snowflake_AccountHostOverride IsNot Nothing Then
                ListOfNames.Add("Snowflake_AccountHostOverride")
                ListOfValues.Add(Snowflake_AccountHostOverride)
            End If
            If Snowflake_User IsNot Nothing Then
                ListOfNames.Add("Snowflake_User")
                ListOfValues.Add(Snowflake_User)
            End If
            If Snowflake_AuthType IsNot Nothing Then
                ListOfNames.Add("Snowflake_AuthType")
                ListOfValues.Add(Snowflake_AuthType)
            End If
            ' Snowflake_PrivateKeyPem and Snowflake_PrivateKeyPath are both sent if both are
            ' supplied. No choice between them is made here.
            If Snowflake_PrivateKeyPem IsNot Nothing Then
                ListOfNames.Add("Snowflake_PrivateKeyPem")
                ListOfValues.Add(Snowflake_PrivateKeyPem)
            End If
            If Snowflake_PrivateKeyPath IsNot Nothing Then
                ListOfNames.Add("Snowflake_PrivateKeyPath")
                ListOfValues.Add(Snowflake_PrivateKeyPath)
            End If
            If Snowflake_PrivateKeyPassphrase IsNot Nothing Then
                ListOfNames.Add("Snowflake_PrivateKeyPassphrase")
                ListOfValues.Add(Snowflake_PrivateKeyPassphrase)
            End If
            ' Snowflake_ProgrammaticAccessToken is sent alongside the private key settings
            ' whatever Snowflake_AuthType holds.
            If Snowflake_ProgrammaticAccessToken IsNot Nothing Then
                ListOfNames.Add("Snowflake_ProgrammaticAccessToken")
                ListOfValues.Add(Snowflake_ProgrammaticAccessToken)
            End If
            If Snowflake_IngestHostOverride IsNot Nothing Then
                ListOfNames.Add("Snowflake_IngestHostOverride")
                ListOfValues.Add(Snowflake_IngestHostOverride)
            End If
            If Snowflake_Database IsNot Nothing Then
                ListOfNames.Add("Snowflake_Database")
                ListOfValues.Add(Snowflake_Database)
            End If
            If Snowflake_SchemaName IsNot Nothing Then
                ListOfNames.Add("Snowflake_SchemaName")
                ListOfValues.Add(Snowflake_SchemaName)
            End If
            If Snowflake_Table IsNot Nothing Then
                ListOfNames.Add("Snowflake_Table")
                ListOfValues.Add(Snowflake_Table)
            End If
            If Snowflake_Pipe IsNot Nothing Then
                ListOfNames.Add("Snowflake_Pipe")
                ListOfValues.Add(Snowflake_Pipe)
            End If
            If Snowflake_ChannelName IsNot Nothing Then
                ListOfNames.Add("Snowflake_ChannelName")
                ListOfValues.Add(Snowflake_ChannelName)
            End If
            If Snowflake_CreateTableIfMissing IsNot Nothing Then
                ListOfNames.Add("Snowflake_CreateTableIfMissing")
                ListOfValues.Add(Snowflake_CreateTableIfMissing)
            End If
            If Snowflake_FailOnUncommittedRows IsNot Nothing Then
                ListOfNames.Add("Snowflake_FailOnUncommittedRows")
                ListOfValues.Add(Snowflake_FailOnUncommittedRows)
            End If
            If Snowflake_ColumnMap IsNot Nothing Then
                ListOfNames.Add("Snowflake_ColumnMap")
                ListOfValues.Add(Snowflake_ColumnMap)
            End If
            ' The unit suffixes, such as Bytes and Ms, are part of the key text. The values are
            ' passed as supplied, with no unit conversion here.
            If Snowflake_MaxRequestBytes IsNot Nothing Then
                ListOfNames.Add("Snowflake_MaxRequestBytes")
                ListOfValues.Add(Snowflake_MaxRequestBytes)
            End If
            If Snowflake_MaxLatencyMs IsNot Nothing Then
                ListOfNames.Add("Snowflake_MaxLatencyMs")
                ListOfValues.Add(Snowflake_MaxLatencyMs)
            End If
            If Snowflake_Compression IsNot Nothing Then
                ListOfNames.Add("Snowflake_Compression")
                ListOfValues.Add(Snowflake_Compression)
            End If
            If Snowflake_RequestTimeoutMs IsNot Nothing Then
                ListOfNames.Add("Snowflake_RequestTimeoutMs")
                ListOfValues.Add(Snowflake_RequestTimeoutMs)
            End If
            If Snowflake_MaxRetries IsNot Nothing Then
                ListOfNames.Add("Snowflake_MaxRetries")
                ListOfValues.Add(Snowflake_MaxRetries)
            End If
            If Snowflake_RetryBackoffMs IsNot Nothing Then
                ListOfNames.Add("Snowflake_RetryBackoffMs")
                ListOfValues.Add(Snowflake_RetryBackoffMs)
            End If
            ' Snowflake_ValidationInterval and Snowflake_ValidationErrorAction are sent even when
            ' Snowflake_EnableValidation is False or unset.
            If Snowflake_EnableValidation IsNot Nothing Then
                ListOfNames.Add("Snowflake_EnableValidation")
                ListOfValues.Add(Snowflake_EnableValidation)
            End If
            If Snowflake_ValidationInterval IsNot Nothing Then
                ListOfNames.Add("Snowflake_ValidationInterval")
                ListOfValues.Add(Snowflake_ValidationInterval)
            End If
            If Snowflake_ValidationErrorAction IsNot Nothing Then
                ListOfNames.Add("Snowflake_ValidationErrorAction")
                ListOfValues.Add(Snowflake_ValidationErrorAction)
            End If
            ' The validation entries are value and Tag pairs, like the Comm_ pairs, and each half
            ' is sent independently.
            If Snowflake_Validation_RowsInserted IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_RowsInserted")
                ListOfValues.Add(Snowflake_Validation_RowsInserted)
            End If
            If Snowflake_Validation_RowsInsertedTag IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_RowsInsertedTag")
                ListOfValues.Add(Snowflake_Validation_RowsInsertedTag)
            End If
            If Snowflake_Validation_RowsErrorCount IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_RowsErrorCount")
                ListOfValues.Add(Snowflake_Validation_RowsErrorCount)
            End If
            If Snowflake_Validation_RowsErrorCountTag IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_RowsErrorCountTag")
                ListOfValues.Add(Snowflake_Validation_RowsErrorCountTag)
            End If
            If Snowflake_Validation_LastErrorMessage IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_LastErrorMessage")
                ListOfValues.Add(Snowflake_Validation_LastErrorMessage)
            End If
            If Snowflake_Validation_LastErrorMessageTag IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_LastErrorMessageTag")
                ListOfValues.Add(Snowflake_Validation_LastErrorMessageTag)
            End If
            If Snowflake_Validation_LatencyMs IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_LatencyMs")
                ListOfValues.Add(Snowflake_Validation_LatencyMs)
            End If
            If Snowflake_Validation_LatencyMsTag IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_LatencyMsTag")
                ListOfValues.Add(Snowflake_Validation_LatencyMsTag)
            End If
            If Snowflake_Validation_LastCommittedOffset IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_LastCommittedOffset")
                ListOfValues.Add(Snowflake_Validation_LastCommittedOffset)
            End If
            If Snowflake_Validation_LastCommittedOffsetTag IsNot Nothing Then
                ListOfNames.Add("Snowflake_Validation_LastCommittedOffsetTag")
                ListOfValues.Add(Snowflake_Validation_LastCommittedOffsetTag)
            End If

            ' Failover keys exist here only for the settings listed in this group. A setting such
            ' as Snowflake_AuthType has no failover key in this method.
            If Snowflake_Failover_AccountIdentifier IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_AccountIdentifier")
                ListOfValues.Add(Snowflake_Failover_AccountIdentifier)
            End If
            If Snowflake_Failover_AccountHostOverride IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_AccountHostOverride")
                ListOfValues.Add(Snowflake_Failover_AccountHostOverride)
            End If
            If Snowflake_Failover_User IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_User")
                ListOfValues.Add(Snowflake_Failover_User)
            End If
            If Snowflake_Failover_PrivateKeyPem IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_PrivateKeyPem")
                ListOfValues.Add(Snowflake_Failover_PrivateKeyPem)
            End If
            If Snowflake_Failover_PrivateKeyPath IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_PrivateKeyPath")
                ListOfValues.Add(Snowflake_Failover_PrivateKeyPath)
            End If
            If Snowflake_Failover_PrivateKeyPassphrase IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_PrivateKeyPassphrase")
                ListOfValues.Add(Snowflake_Failover_PrivateKeyPassphrase)
            End If
            If Snowflake_Failover_ProgrammaticAccessToken IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_ProgrammaticAccessToken")
                ListOfValues.Add(Snowflake_Failover_ProgrammaticAccessToken)
            End If
            If Snowflake_Failover_Database IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_Database")
                ListOfValues.Add(Snowflake_Failover_Database)
            End If
            If Snowflake_Failover_SchemaName IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_SchemaName")
                ListOfValues.Add(Snowflake_Failover_SchemaName)
            End If
            If Snowflake_Failover_Table IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_Table")
                ListOfValues.Add(Snowflake_Failover_Table)
            End If
            ' Snowflake_Failover_Pipe is the last of eleven Snowflake failover keys. ChannelName,
            ' IngestHostOverride and TransportType have no failover key in this method.
            If Snowflake_Failover_Pipe IsNot Nothing Then
                ListOfNames.Add("Snowflake_Failover_Pipe")
                ListOfValues.Add(Snowflake_Failover_Pipe)
            End If

            ' Every Kafka setting is sent when supplied, whatever Kafka_SecurityProtocol or
            ' Kafka_SaslMechanism hold.
            If Kafka_SecurityProtocol IsNot Nothing Then
                ListOfNames.Add("Kafka_SecurityProtocol")
                ListOfValues.Add(Kafka_SecurityProtocol)
            End If
            If Kafka_SaslMechanism IsNot Nothing Then
                ListOfNames.Add("Kafka_SaslMechanism")
                ListOfValues.Add(Kafka_SaslMechanism)
            End If
            If Kafka_SaslUsername IsNot Nothing Then
                ListOfNames.Add("Kafka_SaslUsername")
                ListOfValues.Add(Kafka_SaslUsername)
            End If
            If Kafka_SaslPassword IsNot Nothing Then
                ListOfNames.Add("Kafka_SaslPassword")
                ListOfValues.Add(Kafka_SaslPassword)
            End If
            If Kafka_SslCaLocation IsNot Nothing Then
                ListOfNames.Add("Kafka_SslCaLocation")
                ListOfValues.Add(Kafka_SslCaLocation)
            End If
            ' Each Location and Pem pair, such as Kafka_SslCaLocation and Kafka_SslCaPem, is sent
            ' as two keys. Both go out if both are set.
            If Kafka_SslCaPem IsNot Nothing Then
                ListOfNames.Add("Kafka_SslCaPem")
                ListOfValues.Add(Kafka_SslCaPem)
            End If
            If Kafka_SslCertificateLocation IsNot Nothing Then
                ListOfNames.Add("Kafka_SslCertificateLocation")
                ListOfValues.Add(Kafka_SslCertificateLocation)
            End If
            If Kafka_SslCertificatePem IsNot Nothing Then
                ListOfNames.Add("Kafka_SslCertificatePem")
                ListOfValues.Add(Kafka_SslCertificatePem)
            End If
            If Kafka_SslKeyLocation IsNot Nothing Then
                ListOfNames.Add("Kafka_SslKeyLocation")
                ListOfValues.Add(Kafka_SslKeyLocation)
            End If
            If Kafka_SslKeyPassword IsNot Nothing Then
                ListOfNames.Add("Kafka_SslKeyPassword")
                ListOfValues.Add(Kafka_SslKeyPassword)
            End If
            If Kafka_SslKeyPem IsNot Nothing Then
                ListOfNames.Add("Kafka_SslKeyPem")
                ListOfValues.Add(Kafka_SslKeyPem)
            End If
            If Kafka_SslKeystoreLocation IsNot Nothing Then
                ListOfNames.Add("Kafka_SslKeystoreLocation")
                ListOfValues.Add(Kafka_SslKeystoreLocation)
            End If
            If Kafka_SslKeystorePassword IsNot Nothing Then
                ListOfNames.Add("Kafka_SslKeystorePassword")
                ListOfValues.Add(Kafka_SslKeystorePassword)
            End If
            ' The Kafka tuning keys from Kafka_Acks to Kafka_TransactionTimeoutMs are passed as
            ' supplied, with no range or ordering check between them.
            If Kafka_Acks IsNot Nothing Then
                ListOfNames.Add("Kafka_Acks")
                ListOfValues.Add(Kafka_Acks)
            End If
            If Kafka_BatchNumMessages IsNot Nothing Then
                ListOfNames.Add("Kafka_BatchNumMessages")
                ListOfValues.Add(Kafka_BatchNumMessages)
            End If
            If Kafka_BatchSize IsNot Nothing Then
                ListOfNames.Add("Kafka_BatchSize")
                ListOfValues.Add(Kafka_BatchSize)
            End If
            If Kafka_ClientId IsNot Nothing Then
                ListOfNames.Add("Kafka_ClientId")
                ListOfValues.Add(Kafka_ClientId)
            End If
            If Kafka_CompressionType IsNot Nothing Then
                ListOfNames.Add("Kafka_CompressionType")
                ListOfValues.Add(Kafka_CompressionType)
            End If
            If Kafka_LingerMs IsNot Nothing Then
                ListOfNames.Add("Kafka_LingerMs")
                ListOfValues.Add(Kafka_LingerMs)
            End If
            If Kafka_MaxInFlight IsNot Nothing Then
                ListOfNames.Add("Kafka_MaxInFlight")
                ListOfValues.Add(Kafka_MaxInFlight)
            End If
            If Kafka_MessageMaxBytes IsNot Nothing Then
                ListOfNames.Add("Kafka_MessageMaxBytes")
                ListOfValues.Add(Kafka_MessageMaxBytes)
            End If
            If Kafka_MessageTimeoutMs IsNot Nothing Then
                ListOfNames.Add("Kafka_MessageTimeoutMs")
                ListOfValues.Add(Kafka_MessageTimeoutMs)
            End If
            If Kafka_QueueBufferingMaxKbytes IsNot Nothing Then
                ListOfNames.Add("Kafka_QueueBufferingMaxKbytes")
                ListOfValues.Add(Kafka_QueueBufferingMaxKbytes)
            End If
            If Kafka_QueueBufferingMaxMessages IsNot Nothing Then
                ListOfNames.Add("Kafka_QueueBufferingMaxMessages")
                ListOfValues.Add(Kafka_QueueBufferingMaxMessages)
            End If
            If Kafka_RequestTimeoutMs IsNot Nothing Then
                ListOfNames.Add("Kafka_RequestTimeoutMs")
                ListOfValues.Add(Kafka_RequestTimeoutMs)
            End If
            If Kafka_SocketConnectionSetupTimeoutMs IsNot Nothing Then
                ListOfNames.Add("Kafka_SocketConnectionSetupTimeoutMs")
                ListOfValues.Add(Kafka_SocketConnectionSetupTimeoutMs)
            End If
            If Kafka_SocketKeepaliveEnable IsNot Nothing Then
                ListOfNames.Add("Kafka_SocketKeepaliveEnable")
                ListOfValues.Add(Kafka_SocketKeepaliveEnable)
            End If
            If Kafka_SocketTimeoutMs IsNot Nothing Then
                ListOfNames.Add("Kafka_SocketTimeoutMs")
                ListOfValues.Add(Kafka_SocketTimeoutMs)
            End If
            If Kafka_TransactionTimeoutMs IsNot Nothing Then
                ListOfNames.Add("Kafka_TransactionTimeoutMs")
                ListOfValues.Add(Kafka_TransactionTimeoutMs)
            End If
            ' The Kafka failover keys put "Kafka_Failover_" first, unlike the general Failover_
            ' keys above.
            If Kafka_Failover_BootstrapServers IsNot Nothing Then
                ' Fourteen Kafka failover keys follow, from BootstrapServers through
                ' SslKeystorePassword. Each is sent on its own, even when its primary key is
                ' unset.
                ListOfNames.Add("Kafka_Failover_BootstrapServers")
                ListOfValues.Add(Kafka_Failover_BootstrapServers)
            End If
            If Kafka_Failover_SecurityProtocol IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SecurityProtocol")
                ListOfValues.Add(Kafka_Failover_SecurityProtocol)
            End If
            If Kafka_Failover_SaslMechanism IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SaslMechanism")
                ListOfValues.Add(Kafka_Failover_SaslMechanism)
            End If
            If Kafka_Failover_SaslUsername IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SaslUsername")
                ListOfValues.Add(Kafka_Failover_SaslUsername)
            End If
            If Kafka_Failover_SaslPassword IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SaslPassword")
                ListOfValues.Add(Kafka_Failover_SaslPassword)
            End If
            If Kafka_Failover_SslCaLocation IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SslCaLocation")
                ListOfValues.Add(Kafka_Failover_SslCaLocation)
            End If
            If Kafka_Failover_SslCaPem IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SslCaPem")
                ListOfValues.Add(Kafka_Failover_SslCaPem)
            End If
            If Kafka_Failover_SslCertificateLocation IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SslCertificateLocation")
                ListOfValues.Add(Kafka_Failover_SslCertificateLocation)
            End If
            If Kafka_Failover_SslCertificatePem IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SslCertificatePem")
                ListOfValues.Add(Kafka_Failover_SslCertificatePem)
            End If
            If Kafka_Failover_SslKeyLocation IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SslKeyLocation")
                ListOfValues.Add(Kafka_Failover_SslKeyLocation)
            End If
            If Kafka_Failover_SslKeyPassword IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SslKeyPassword")
                ListOfValues.Add(Kafka_Failover_SslKeyPassword)
            End If
            If Kafka_Failover_SslKeyPem IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SslKeyPem")
                ListOfValues.Add(Kafka_Failover_SslKeyPem)
            End If
            If Kafka_Failover_SslKeystoreLocation IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SslKeystoreLocation")
                ListOfValues.Add(Kafka_Failover_SslKeystoreLocation)
            End If
            If Kafka_Failover_SslKeystorePassword IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SslKeystorePassword")
                ListOfValues.Add(Kafka_Failover_SslKeystorePassword)
            End If
            ' Kafka_ReplicationFactor and Kafka_NumberPartitions are sent even when
            ' Kafka_AutomaticallyCreateTopics is absent or False.
            If Kafka_AutomaticallyCreateTopics IsNot Nothing Then
                ListOfNames.Add("Kafka_AutomaticallyCreateTopics")
                ListOfValues.Add(Kafka_AutomaticallyCreateTopics)
            End If
            ' Kafka_ReplicationFactor and Kafka_NumberPartitions are independent values. A factor
            ' of 0 is still sent.
            If Kafka_ReplicationFactor IsNot Nothing Then
                ListOfNames.Add("Kafka_ReplicationFactor")
                ListOfValues.Add(Kafka_ReplicationFactor)
            End If
            If Kafka_NumberPartitions IsNot Nothing Then
                ListOfNames.Add("Kafka_NumberPartitions")
                ListOfValues.Add(Kafka_NumberPartitions)
            End If
            ' The schema registry settings are sent even when Kafka_EnableSchemaRegistry is absent
            ' or False.
            If Kafka_EnableSchemaRegistry IsNot Nothing Then
                ListOfNames.Add("Kafka_EnableSchemaRegistry")
                ListOfValues.Add(Kafka_EnableSchemaRegistry)
            End If
            If Kafka_SchemaRegistryUrl IsNot Nothing Then
                ListOfNames.Add("Kafka_SchemaRegistryUrl")
                ListOfValues.Add(Kafka_SchemaRegistryUrl)
            End If
            If Kafka_SchemaRegistryUsername IsNot Nothing Then
                ListOfNames.Add("Kafka_SchemaRegistryUsername")
                ListOfValues.Add(Kafka_SchemaRegistryUsername)
            End If
            If Kafka_SchemaRegistryApiKey IsNot Nothing Then
                ListOfNames.Add("Kafka_SchemaRegistryApiKey")
                ListOfValues.Add(Kafka_SchemaRegistryApiKey)
            End If

            ' Three schema registry settings have failover keys: Url, Username and ApiKey.
            ' Kafka_EnableSchemaRegistry has none.
            If Kafka_Failover_SchemaRegistryUrl IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SchemaRegistryUrl")
                ListOfValues.Add(Kafka_Failover_SchemaRegistryUrl)
            End If

            If Kafka_Failover_SchemaRegistryUsername IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SchemaRegistryUsername")
                ListOfValues.Add(Kafka_Failover_SchemaRegistryUsername)
            End If

            If Kafka_Failover_SchemaRegistryApiKey IsNot Nothing Then
                ListOfNames.Add("Kafka_Failover_SchemaRegistryApiKey")
                ListOfValues.Add(Kafka_Failover_SchemaRegistryApiKey)
            End If

            ' Kafka_SchemaSubjectName has neither a failover key nor an unprefixed key here, so it
            ' is sent only under its prefixed name.
            If Kafka_SchemaSubjectName IsNot Nothing Then
                ListOfNames.Add("Kafka_SchemaSubjectName")
                ListOfValues.Add(Kafka_SchemaSubjectName)
            End If

            ' OutputFormat and Kafka_OutputFormat share one key. The unprefixed property wins when
            ' both are set. The Kafka one is used only when the unprefixed one is Nothing. The
            ' ElseIf keeps the key "OutputFormat" to at most one entry; two separate Ifs could
            ' emit it twice with different values.
            If OutputFormat IsNot Nothing Then
                ListOfNames.Add("OutputFormat")
                ListOfValues.Add(OutputFormat)
            ElseIf Kafka_OutputFormat IsNot Nothing Then
                ListOfNames.Add("OutputFormat")
                ListOfValues.Add(Kafka_OutputFormat)
            End If

            ' Same precedence as OutputFormat: AvroSchema first, with Kafka_AvroSchema used only
            ' as a fallback, under the single key "AvroSchema".
            If AvroSchema IsNot Nothing Then
                ListOfNames.Add("AvroSchema")
                ListOfValues.Add(AvroSchema)
            ElseIf Kafka_AvroSchema IsNot Nothing Then
                ListOfNames.Add("AvroSchema")
                ListOfValues.Add(Kafka_AvroSchema)
            End If

            ' Same precedence again: AvroSchemaMap first, then Kafka_AvroSchemaMap, under one key.
            If AvroSchemaMap IsNot Nothing Then
                ListOfNames.Add("AvroSchemaMap")
                ListOfValues.Add(AvroSchemaMap)
            ElseIf Kafka_AvroSchemaMap IsNot Nothing Then
                ListOfNames.Add("AvroSchemaMap")
                ListOfValues.Add(Kafka_AvroSchemaMap)
            End If

            ' Same precedence for BatchedMessages over Kafka_BatchedMessages, under one key.
            If BatchedMessages IsNot Nothing Then
                ListOfNames.Add("BatchedMessages")
                ListOfValues.Add(BatchedMessages)
            ElseIf Kafka_BatchedMessages IsNot Nothing Then
                ListOfNames.Add("BatchedMessages")
                ListOfValues.Add(Kafka_BatchedMessages)
            End If

            ' Unlike the four settings above, this one has no unprefixed counterpart here, so it
            ' keeps its prefixed key.
            If Kafka_ForceAvroBinary IsNot Nothing Then
                ListOfNames.Add("Kafka_ForceAvroBinary")
                ListOfValues.Add(Kafka_ForceAvroBinary)
            End If

            ' The community strings and the V3 settings are all sent whatever SNMP_Version holds.
            If SNMP_Port IsNot Nothing Then
                ' SNMP_Port and SNMP_TrapPort are separate keys, and both are sent if both are
                ' supplied.
                ListOfNames.Add("SNMP_Port")
                ListOfValues.Add(SNMP_Port)
            End If
            If SNMP_Version IsNot Nothing Then
                ListOfNames.Add("SNMP_Version")
                ListOfValues.Add(SNMP_Version)
            End If
            If SNMP_ReadCommunity IsNot Nothing Then
                ListOfNames.Add("SNMP_ReadCommunity")
                ListOfValues.Add(SNMP_ReadCommunity)
            End If
            If SNMP_WriteCommunity IsNot Nothing Then
                ListOfNames.Add("SNMP_WriteCommunity")
                ListOfValues.Add(SNMP_WriteCommunity)
            End If
            ' The V3 user, protocols, passwords and context name are six independent keys. Each is
            ' sent whenever it is supplied.
            If SNMP_V3User IsNot Nothing Then
                ListOfNames.Add("SNMP_V3User")
                ListOfValues.Add(SNMP_V3User)
            End If
            If SNMP_V3AuthProtocol IsNot Nothing Then
                ListOfNames.Add("SNMP_V3AuthProtocol")
                ListOfValues.Add(SNMP_V3AuthProtocol)
            End If
            If SNMP_V3AuthPassword IsNot Nothing Then
                ListOfNames.Add("SNMP_V3AuthPassword")
                ListOfValues.Add(SNMP_V3AuthPassword)
            End If
            If SNMP_V3PrivProtocol IsNot Nothing Then
                ListOfNames.Add("SNMP_V3PrivProtocol")
                ListOfValues.Add(SNMP_V3PrivProtocol)
            End If
            If SNMP_V3PrivPassword IsNot Nothing Then
                ListOfNames.Add("SNMP_V3PrivPassword")
                ListOfValues.Add(SNMP_V3PrivPassword)
            End If
            If SNMP_V3ContextName IsNot Nothing Then
                ListOfNames.Add("SNMP_V3ContextName")
                ListOfValues.Add(SNMP_V3ContextName)
            End If
            ' SNMP_MaxOidsPerRequest, SNMP_MaxRepetitions and SNMP_Timeout pass through as
            ' supplied. A value of 0 still produces a pair.
            If SNMP_MaxOidsPerRequest IsNot Nothing Then
                ListOfNames.Add("SNMP_MaxOidsPerRequest")
                ListOfValues.Add(SNMP_MaxOidsPerRequest)
            End If
            If SNMP_MaxRepetitions IsNot Nothing Then
                ListOfNames.Add("SNMP_MaxRepetitions")
                ListOfValues.Add(SNMP_MaxRepetitions)
            End If
            If SNMP_Timeout IsNot Nothing Then
                ListOfNames.Add("SNMP_Timeout")
                ListOfValues.Add(SNMP_Timeout)
            End If
            ' SNMP_TrapPort is sent even when SNMP_ReceiveTraps is False or unset.
            If SNMP_ReceiveTraps IsNot Nothing Then
                ListOfNames.Add("SNMP_ReceiveTraps")
                ListOfValues.Add(SNMP_ReceiveTraps)
            End If
            If SNMP_TrapPort IsNot Nothing Then
                ListOfNames.Add("SNMP_TrapPort")
                ListOfValues.Add(SNMP_TrapPort)
            End If
            ' MaxTagsPerPublish is passed as supplied, with no range check here.
            If MaxTagsPerPublish IsNot Nothing Then
                ListOfNames.Add("MaxTagsPerPublish")
                ListOfValues.Add(MaxTagsPerPublish)
            End If
            ' The key text matches its property name letter for letter. Keep the two identical
            ' when editing either one.
            If MQTTProtcolVersion IsNot Nothing Then
                ListOfNames.Add("MQTTProtcolVersion")
                ListOfValues.Add(MQTTProtcolVersion)
            End If
            ' ClientID is a different key from Kafka_ClientId, and both can be sent.
            If ClientID IsNot Nothing Then
                ListOfNames.Add("ClientID")
                ListOfValues.Add(ClientID)
            End If

            ' Host and Failover_Host sit here rather than with the other Failover_ entries. Only
            ' the output order is affected.
            If Host IsNot Nothing Then
                ListOfNames.Add("Host")
                ListOfValues.Add(Host)
            End If
            If Failover_Host IsNot Nothing Then
                ListOfNames.Add("Failover_Host")
                ListOfValues.Add(Failover_Host)
            End If

            ' The SpB settings are sent whatever SpBMode holds. SpBSCADAHostID is sent even when
            ' SpBSCADAHostMode is absent or False.
            If SpBMode IsNot Nothing Then
                ListOfNames.Add("SpBMode")
                ListOfValues.Add(SpBMode)
            End If
            If SpBSCADAHostMode IsNot Nothing Then
                ListOfNames.Add("SpBSCADAHostMode")
                ListOfValues.Add(SpBSCADAHostMode)
            End If
            If SpBSCADAHostID IsNot Nothing Then
                ListOfNames.Add("SpBSCADAHostID")
                ListOfValues.Add(SpBSCADAHostID)
            End If
            If SpBSubscribe IsNot Nothing Then
                ListOfNames.Add("SpBSubscribe")
                ListOfValues.Add(SpBSubscribe)
            End If
            ' SpBVersion and SpBReorderTimeout are independent values, sent whatever SpBMode
            ' holds.
            If SpBVersion IsNot Nothing Then
                ListOfNames.Add("SpBVersion")
                ListOfValues.Add(SpBVersion)
            End If
            If SpBReorderTimeout IsNot Nothing Then
                ListOfNames.Add("SpBReorderTimeout")
                ListOfValues.Add(SpBReorderTimeout)
            End If
            ' AddTagsAutomatically is a different key from MTConnect_AddTagsAutomatically, and
            ' both can be sent.
            If AddTagsAutomatically IsNot Nothing Then
                ListOfNames.Add("AddTagsAutomatically")
                ListOfValues.Add(AddTagsAutomatically)
            End If
            ' The filter and exclude values are passed as supplied. No format is checked here.
            If SpBFilterGroups IsNot Nothing Then
                ListOfNames.Add("SpBFilterGroups")
                ListOfValues.Add(SpBFilterGroups)
            End If
            If SpBFilterEdgeNodes IsNot Nothing Then
                ListOfNames.Add("SpBFilterEdgeNodes")
                ListOfValues.Add(SpBFilterEdgeNodes)
            End If
            If SpBFilterDevices IsNot Nothing Then
                ListOfNames.Add("SpBFilterDevices")
                ListOfValues.Add(SpBFilterDevices)
            End If
            If SpBExcludeMetrics IsNot Nothing Then
                ListOfNames.Add("SpBExcludeMetrics")
                ListOfValues.Add(SpBExcludeMetrics)
            End If

            'oBIX Connection
            If oBIX_LobbyUrl IsNot Nothing Then
                ListOfNames.Add("oBIX_LobbyUrl")
                ListOfValues.Add(oBIX_LobbyUrl)
            End If
            ' Failover_oBIX_LobbyUrl follows the general "Failover_" prefix, even though it sits
            ' here with the oBIX settings.
            If Failover_oBIX_LobbyUrl IsNot Nothing Then
                ListOfNames.Add("Failover_oBIX_LobbyUrl")
                ListOfValues.Add(Failover_oBIX_LobbyUrl)
            End If
            ' No oBIX setting depends on another here; each is sent when supplied.
            If oBIX_Version IsNot Nothing Then
                ' oBIX_Version, oBIX_Binding and oBIX_Encoding are each sent on their own. No
                ' combination of them is checked.
                ListOfNames.Add("oBIX_Version")
                ListOfValues.Add(oBIX_Version)
            End If
            If oBIX_Binding IsNot Nothing Then
                ListOfNames.Add("oBIX_Binding")
                ListOfValues.Add(oBIX_Binding)
            End If
            If oBIX_Encoding IsNot Nothing Then
                ListOfNames.Add("oBIX_Encoding")
                ListOfValues.Add(oBIX_Encoding)
            End If
            If oBIX_ReadMode IsNot Nothing Then
                ListOfNames.Add("oBIX_ReadMode")
                ListOfValues.Add(oBIX_ReadMode)
            End If
            ' oBIX_WatchLease is sent even when oBIX_ReadMode is unset or holds any other value. A
            ' lease of 0 still produces a pair.
            If oBIX_WatchLease IsNot Nothing Then
                ListOfNames.Add("oBIX_WatchLease")
                ListOfValues.Add(oBIX_WatchLease)
            End If
            If oBIX_MaxItemsPerRequest IsNot Nothing Then
                ListOfNames.Add("oBIX_MaxItemsPerRequest")
                ListOfValues.Add(oBIX_MaxItemsPerRequest)
            End If

            'oBIX Alarm Connection 
            If oBIX_ImportAlarms IsNot Nothing Then
                ListOfNames.Add("oBIX_ImportAlarms")
                ListOfValues.Add(oBIX_ImportAlarms)
            End If
            ' The alarm settings are sent even when oBIX_ImportAlarms is absent or False.
            If oBIX_AlarmSubjectHref IsNot Nothing Then
                ListOfNames.Add("oBIX_AlarmSubjectHref")
                ListOfValues.Add(oBIX_AlarmSubjectHref)
            End If
            If oBIX_AlarmType IsNot Nothing Then
                ListOfNames.Add("oBIX_AlarmType")
                ListOfValues.Add(oBIX_AlarmType)
            End If
            If oBIX_AlarmGroupSource IsNot Nothing Then
                ListOfNames.Add("oBIX_AlarmGroupSource")
                ListOfValues.Add(oBIX_AlarmGroupSource)
            End If
            If oBIX_AlarmGroup IsNot Nothing Then
                ListOfNames.Add("oBIX_AlarmGroup")
                ListOfValues.Add(oBIX_AlarmGroup)
            End If
            If oBIX_AlarmGroupChild IsNot Nothing Then
                ListOfNames.Add("oBIX_AlarmGroupChild")
                ListOfValues.Add(oBIX_AlarmGroupChild)
            End If
            If oBIX_AlarmPriorityChild IsNot Nothing Then
                ListOfNames.Add("oBIX_AlarmPriorityChild")
                ListOfValues.Add(oBIX_AlarmPriorityChild)
            End If
            If oBIX_AlarmDefaultPriority IsNot Nothing Then
                ListOfNames.Add("oBIX_AlarmDefaultPriority")
                ListOfValues.Add(oBIX_AlarmDefaultPriority)
            End If
            ' oBIX_AlarmAckRemote is the last block, so when it is set its pair is the final entry
            ' in both arrays. A block added after this one would come after it.
            If oBIX_AlarmAckRemote IsNot Nothing Then
                ListOfNames.Add("oBIX_AlarmAckRemote")
                ListOfValues.Add(oBIX_AlarmAckRemote)
            End If

            ' The result is a two-element Object array. Element 0 is a String array of keys and
            ' element 1 an Object array of values, and both always have the same length. When no
            ' property is set, both are empty arrays, never Nothing. The order of the pairs
            ' follows the order of the blocks in this method. ToArray copies the lists, so the
            ' caller gets arrays that later list changes cannot touch.
            Return {ListOfNames.ToArray, ListOfValues.ToArray}
        End Function

    End Class
End Namespace
