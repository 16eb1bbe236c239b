' Builds a DriverPropertySet snapshot of one driver interface's settings and hands it out through
' IDriverInterface.GetPropertySet. GetPropertySet copies each m_ field into the matching property.
' Enum fields become their member names through ToString, and a few outputs get fixed values
' instead of field values. Two parts compute their results. For drivers whose name starts with
' UDI, it rebuilds a list of ClassProperty entries from the shared OASUDI SDK lists under a lock
' and fills in saved values from m_UDIProperties. It also flattens the tags-to-publish array into
' alternating name and alias strings. Any exception is logged, and the partly filled set is still
' returned.
Option Explicit On

Imports BrateRa
Imports System.Collections.Concurrent
Imports System.Net.Security
Imports BrilaRel
Imports System.Runtime.Serialization
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports NormeTra.UaClient
Imports AutomatedSolutions.ASCommStd
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports M2Mqtt
Imports MQTTnet
Imports Microsoft.Azure.Devices
Imports System.Device.Gpio
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports Newtonsoft

Partial Public Class ClassDriverInterface
    Implements System.Runtime.Serialization.ISerializable
    Implements IDriverInterface

#Region "Get_Functions"

    ''' <summary>
    ''' Fills a new DriverPropertySet from this instance's fields in a fixed order: connection,
    ''' failover, publishing, Kafka, SNMP, oBIX, Snowflake_, status tags, BACnet, SparkplugB, Azure,
    ''' database and advanced settings. Most lines copy a field unchanged. Enums go through
    ''' ToString, a few outputs are constants or derived flags, and two blocks (UDI properties and
    ''' tags to publish) build their values. Only the SDK lists are read under a lock; every other
    ''' field is read without one.
    ''' </summary>
    Friend Function GetPropertySet() As DriverPropertySet Implements IDriverInterface.GetPropertySet
        ' Created before the Try so the Return after End Try always has an object, even when an
        ' assignment throws partway through. Properties after the failing line then keep whatever
        ' defaults DriverPropertySet gives them.
        Dim PropertySet As New DriverPropertySet
        ' One Try covers every step, so the order of assignments matters. A throw in the UDI block
        ' or in the tag flattening stops all later sections from being copied, such as Kafka, SNMP
        ' and database settings.
        Try

            'General Properties
            PropertySet.Name = m_Name
            ' m_Driver also decides whether the UDI branch below runs. If it is Nothing, the
            ' StartsWith call there throws, and every property after that point is left unset.
            PropertySet.Driver = m_Driver

            'Connection Properties
            PropertySet.Connection = m_Connection.ToString
            ' ToString on these enum fields gives the member's name, not its number, so the set
            ' carries text. Renaming an enum member changes the string callers receive for that
            ' setting.
            PropertySet.Simulation = m_Simulation.ToString
            PropertySet.IPAddress = m_IPAddress
            PropertySet.TCPPortNumber = m_TCPPortNumber
            PropertySet.SerialPortNumber = m_SerialPortNumber
            PropertySet.SerialType = m_SerialType.ToString
            PropertySet.BaudRate = m_BaudRate.ToString
            PropertySet.DataBits = m_DataBits.ToString
            PropertySet.Parity = m_Parity.ToString
            PropertySet.StopBits = m_StopBits.ToString
            ' The retry, offline and return-to-online values are copied as numbers with no range
            ' check; whatever the fields hold is what callers see.
            PropertySet.NumberOfRetries = m_NumberOfRetries
            PropertySet.NumberOfBadMessagesToOffline = m_NumberOfBadMessagesToOffline
            PropertySet.CheckToReturnToOnlineRate = m_CheckToReturnToOnlineRate
            ' The processor and driver type fields are enums, so both Allen-Bradley processor
            ' types are sent as member names even when only one of them applies to the selected
            ' driver.
            PropertySet.ABLogixProcessorType = m_ABLogixProcessorType.ToString
            PropertySet.ABClassicProcessorType = m_ABClassicProcessorType.ToString
            PropertySet.Backplane = m_Backplane
            PropertySet.Slot = m_Slot
            PropertySet.Simulate = m_Simulate
            PropertySet.Gateway = m_Gateway
            PropertySet.ABDriver = m_ABDriver.ToString
            PropertySet.TransactionTimeout = m_TransactionTimeout
            PropertySet.ConnectionTimeout = m_ConnectionTimeout
            PropertySet.AB_CSP_TCPPortNumber = m_AB_CSP_TCPPortNumber
            PropertySet.AB_EIP_TCPPortNumber = m_AB_EIP_TCPPortNumber
            PropertySet.ModbusEthernetType = m_ModbusEthernetType.ToString
            PropertySet.SiemensProcessorType = m_SiemensProcessorType.ToString
            PropertySet.SiemensRack = m_SiemensRack
            PropertySet.SiemensSlot = m_SiemensSlot
            PropertySet.ChannelsPerDriverInterface = m_ChannelsPerDriverInterface
            ' SSL is copied as stored, while TLSVersion is an enum and goes out as its member
            ' name.
            PropertySet.SSL = m_SSL
            PropertySet.TLSVersion = m_TLSVersion.ToString
            PropertySet.UserName = m_UserName
            PropertySet.Password = m_Password
            PropertySet.LastWill = m_LastWill
            PropertySet.KeepAliveTime = m_KeepAliveTime
            PropertySet.ReconnectTime = m_ReconnectTime
            PropertySet.AzureIoTDeviceID = m_AzureIoTDeviceID
            PropertySet.AzureIoTConnectionString = m_AzureIoTConnectionString
            PropertySet.AzureIoTHubURL = m_AzureIoTHubURL
            PropertySet.AzureIoTTransport = m_AzureIoTTransport.ToString
            PropertySet.CertificateFilePath = m_CertificateFilePath
            PropertySet.PrivateKeyFilePath = m_PrivateKeyFilePath
            PropertySet.IoTEndPoint = m_IoTEndPoint
            PropertySet.AWSBrokerPort = m_AWSBrokerPort
            PropertySet.RTSEnable = m_RTSEnable
            PropertySet.Timeout = m_Timeout
            PropertySet.OPCUAServer = m_OPCUAServer
            PropertySet.OPCUADomainNameSecurityOverride = m_OPCUADomainNameSecurityOverride
            PropertySet.OPCUAUseSecurity = m_OPCUAUseSecurity
            PropertySet.ClientID = m_ClientID
            ' Always an empty string; no field feeds this property.
            PropertySet.AzureIoTGatewayHostName_Legacy = "" 'FENREVEL 4.9.10.48
            ' Collapses the authentication type into a Boolean that is True only when it equals
            ' Username; every other member gives False. The full type is also sent as text in
            ' OPCUAAuthenticationType further down, and both come from the same field.
            PropertySet.OPCUAUseUsername = If(m_OPCUAAuthenticationType = ClassFENREVELProperties.OPCUAAuthenticationTypes.Username, True, False)
            PropertySet.OPCUAUsername = m_OPCUAUsername
            PropertySet.OPCUAPassword = m_OPCUAPassword
            PropertySet.ModbusType = m_ModbusType.ToString
            PropertySet.ModbusSlaveDeviceAddress = m_ModbusSlaveDeviceAddress
            PropertySet.SiemensLinkType = m_SiemensLinkType.ToString


            ' Declared outside the If, but only assigned and read inside the UDI branch.
            Dim UDIDriverName As String
            ' A culture-sensitive, case-sensitive prefix test. A name that does not begin with UDI
            ' in capitals skips the whole block, and UDIProperties is left at its default.
            If m_Driver.StartsWith("UDI") Then
                'This is a UDI Driver so make sure there is a double underscore after so we can parse out the UDIDriverName
                'The GUI can pass down UDI_DRIVERNAME so the __ does not exist


                'Driver will look ike UDI_UDIDRIVERNAME__PROPERTYNAME
                '0123456789012
                'The UDIDriverName starts with the letter after UDI_
                If m_Driver.Length > 4 Then
                    ' Drops the first four characters, expected to be UDI_, whatever they actually
                    ' are. Example: UDI_Pump gives Pump.
                    UDIDriverName = m_Driver.Remove(0, 4)
                Else
                    ' Covers the names UDI and UDI_ exactly (lengths 3 and 4). For length 3,
                    ' Remove(0, 4) would throw. An empty name then matches only an empty entry in
                    ' the SDK driver list.
                    UDIDriverName = ""
                End If


                ' Starts empty, so the key lookups below find nothing when no saved values exist
                ' for this driver. Each property then keeps whatever value its constructor gave
                ' it.
                Dim UDIPropertiesSDK As New Dictionary(Of String, Object)
                'If there are users paramaters then get them
                If m_UDIProperties.ContainsKey(UDIDriverName) Then
                    ' Swaps in the saved name-to-value map for this driver. It is only read below,
                    ' never changed.
                    UDIPropertiesSDK = m_UDIProperties.Item(UDIDriverName)
                End If


                'Create  a Property.Control for each UDIDriverConfig tag that is marked as a configuration tag
                Dim PropertiesArray As New List(Of ClassProperty)
                ' The lock object is the shared driver-config collection. Holding it keeps the
                ' parallel SDK lists consistent between the Count read and the per-index reads, as
                ' long as code that edits them takes the same lock.
                SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                    'Then get all the configuration parameters and create the necessary properties and get the saved values
                    For i = 0 To OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList.Count - 1
                        ' CStr turns each stored entry into a string before the comparison, so the
                        ' list may hold any type that converts to the driver name.
                        If (UDIDriverName = CStr(OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList(i))) Then
                            ' Builds the entry from the six parallel lists at index i; the
                            ' argument order must match ClassProperty's constructor.
                            Dim Prop As New ClassProperty(OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyNamesList(i), OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyDescList(i), OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyHelpList(i), OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyTypeList(i), OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyDefaultRawValuesList(i), OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyInputTypeList(i))

                            'Now get the value of the UDI property
                            Dim PropName As String = "UDI " & UDIDriverName & "__" & CStr(OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyNamesList(i))
                            ' Spaces become _x_ and hyphens become _y_, so a lookup only hits if
                            ' the saved keys were built the same way. Example: driver My Pump and
                            ' property Set-Point give UDI My Pump__Set-Point, which becomes
                            ' UDI_x_My_x_Pump__Set_y_Point. The space after UDI is encoded too, so
                            ' every key starts with UDI_x_.
                            PropName = PropName.Replace(" ", "_x_").Replace("-", "_y_")
                            ' A property with no saved entry is still added below, keeping its
                            ' constructor value, so the list always has one entry per matching SDK
                            ' row.
                            If UDIPropertiesSDK.ContainsKey(PropName) Then
                                Dim Value As Object = UDIPropertiesSDK.Item(PropName)
                                ' The stored Object is assigned as is, with no check against the
                                ' property's declared type.
                                Prop.PropValue = Value
                            End If

                            PropertiesArray.Add(Prop)
                        End If
                    Next

                End SyncLock
                ' Set only on the UDI branch, so for other drivers UDIProperties keeps
                ' DriverPropertySet's default. When no SDK row matches the name, it is an empty
                ' list.
                PropertySet.UDIProperties = PropertiesArray
            End If

            PropertySet.UDIMachineName = m_UDIMachineName
            PropertySet.MQTTBufferTimeout = m_MQTTBufferTimeout
            PropertySet.MQTTMaxBufferMessages = m_MQTTMaxBufferMessages
            ' Always 0; no field is read for this property.
            PropertySet.NumberOfRetriesOnSocketFailure_Legacy = 0 'FENREVEL.V8 0.
            PropertySet.ModbusDelayBetweenPackets = m_ModbusDelayBetweenPackets
            PropertySet.OPCUAEndPoint = m_OPCUAEndPoint
            ' AllowInvalidCertificate is passed through as stored, so callers see the same Boolean
            ' the connection code reads.
            PropertySet.AllowInvalidCertificate = m_AllowInvalidCertificate   'FENREVEL.V8 5.7.10.20
            PropertySet.MTConnect_Enable = m_MTConnect_Enable 'FENREVEL.V8 5.8.1.0
            PropertySet.MTConnect_AddTagsAutomatically = m_MTConnect_AddTagsAutomatically
            ' Both MTConnect URL properties ending in _Legacy are fixed empty strings; only the
            ' live data URL below comes from a field.
            PropertySet.MTConnect_SchemaUrl_Legacy = "" 'FENREVEL.V8
            PropertySet.MTConnect_DeviceUrl_Legacy = "" 'FENREVEL.V8
            PropertySet.MTConnect_LiveDataUrl = m_MTConnect_LiveDataUrl
            PropertySet.MQTTPort = m_MQTTPort  'FENREVEL.V8
            ' A constant that ignores every field, so no per-interface value can reach callers
            ' through this property. Failover_OPTOPort below uses the same constant.
            PropertySet.OPTOPort = 22001  'This tag access Opto 22 load balancer - its always port 22001  'FENREVEL.V8


            'FENREVEL.V8
            PropertySet.OPCUAWatchdogTimeout = m_OPCUAWatchdogTimeout
            ' The OPC UA session, watchdog and reconnect timings are copied as raw numbers; no
            ' unit conversion happens here.
            PropertySet.OPCUASessionTimeout = m_OPCUASessionTimeout
            PropertySet.OPCUAWatchdogCycleTime = m_OPCUAWatchdogCycleTime
            PropertySet.OPCUAReconnectDelay = m_OPCUAReconnectDelay
            PropertySet.OPCUAReconnectTimeout = m_OPCUAReconnectTimeout
            PropertySet.EnableSingleWrite = m_EnableSingleWrite 'FENREVEL.V8 6.3.10.4

            'Failover Properties
            PropertySet.SerialPortName = m_SerialPortName
            ' The failover block mirrors the primary connection fields under a Failover_ prefix
            ' and applies the same conversions: enums through ToString, OPTOPort as the constant,
            ' the Azure gateway host name as empty, and UseUsername derived from the failover
            ' authentication type.
            PropertySet.EnableFailover = m_EnableFailover
            PropertySet.Failover_SerialPortNumber = m_Failover_SerialPortNumber
            PropertySet.Failover_SerialPortName = m_Failover_SerialPortName
            ' The failover serial settings are separate enum fields, so they can differ from the
            ' primary baud rate, parity, data bits and stop bits.
            PropertySet.Failover_BaudRate = m_Failover_BaudRate.ToString
            PropertySet.Failover_Parity = m_Failover_Parity.ToString
            PropertySet.Failover_DataBits = m_Failover_DataBits.ToString
            PropertySet.Failover_StopBits = m_Failover_StopBits.ToString
            PropertySet.Failover_RTSEnable = m_Failover_RTSEnable
            PropertySet.Failover_IPAddress = m_Failover_IPAddress
            PropertySet.Failover_AWSBrokerPort = m_Failover_AWSBrokerPort
            PropertySet.Failover_TCPPortNumber = m_Failover_TCPPortNumber
            PropertySet.Failover_MQTTPort = m_Failover_MQTTPort
            PropertySet.Failover_OPTOPort = 22001  'This tag access Opto 22 load balancer - its always port 22001
            PropertySet.Failover_AB_CSP_TCPPortNumber = m_Failover_AB_CSP_TCPPortNumber
            PropertySet.Failover_AB_EIP_TCPPortNumber = m_Failover_AB_EIP_TCPPortNumber
            PropertySet.Failover_Backplane = m_Failover_Backplane
            PropertySet.Failover_Slot = m_Failover_Slot
            PropertySet.Failover_SiemensRack = m_Failover_SiemensRack
            PropertySet.Failover_SiemensSlot = m_Failover_SiemensSlot
            PropertySet.Failover_AzureIoTDeviceID = m_Failover_AzureIoTDeviceID
            PropertySet.Failover_AzureIoTConnectionString = m_Failover_AzureIoTConnectionString
            PropertySet.Failover_AzureIoTHubURL = m_Failover_AzureIoTHubURL
            PropertySet.Failover_AzureIoTTransport = m_Failover_AzureIoTTransport.ToString
            ' Always an empty string, like the primary AzureIoTGatewayHostName_Legacy above.
            PropertySet.Failover_AzureIoTGatewayHostName_Legacy = "" 'FENREVEL 4.9.10.48
            PropertySet.Failover_IoTEndPoint = m_Failover_IoTEndPoint
            PropertySet.Failover_OPCUAServer = m_Failover_OPCUAServer
            PropertySet.Failover_OPCUAEndPoint = m_Failover_OPCUAEndPoint
            ' Same rule as the primary: True only for the Username authentication type of the
            ' failover connection.
            PropertySet.Failover_OPCUAUseUsername = If(m_Failover_OPCUAAuthenticationType = ClassFENREVELProperties.OPCUAAuthenticationTypes.Username, True, False)
            PropertySet.Failover_OPCUAUsername = m_Failover_OPCUAUsername
            PropertySet.Failover_OPCUAPassword = m_Failover_OPCUAPassword
            PropertySet.Failover_OPCUAUseSecurity = m_Failover_OPCUAUseSecurity
            PropertySet.Failover_MTConnect_LiveDataUrl = m_Failover_MTConnect_LiveDataUrl
            PropertySet.Failover_UserName = m_Failover_UserName
            PropertySet.Failover_Password = m_Failover_Password
            PropertySet.Failover_CertificateFilePath = m_Failover_CertificateFilePath
            PropertySet.Failover_PrivateKeyFilePath = m_Failover_PrivateKeyFilePath
            PropertySet.Interval = m_Interval 'FENREVEL.V8 
            PropertySet.OPCUADefaultNamespaceIndex = m_OPCUADefaultNamespaceIndex  'FENREVEL.V8 4.1.50.4
            PropertySet.EnableStoreAndForward = m_EnableStoreAndForward
            PropertySet.CreateCertificate = m_CreateCertificate
            PropertySet.PFXCertificateFilePath = m_PFXCertificateFilePath
            PropertySet.Failover_CreateCertificate = m_Failover_CreateCertificate
            PropertySet.Failover_PFXCertificateFilePath = m_Failover_PFXCertificateFilePath
            PropertySet.WriteLatestValueOnly = m_WriteLatestValueOnly
            PropertySet.ReadAfterWrite = m_ReadAfterWrite
            PropertySet.SingleWrite = m_SingleWrite
            PropertySet.Publish_Selected_Tags = m_Publish_Selected_Tags
            ' Starts as a zero-length array, not Nothing, so the GetLength calls below work when
            ' there are no tags.
            Dim FENREVEL_Tags() As ClassTagNamesWithAlias = Array.Empty(Of ClassTagNamesWithAlias)
            ' Guards against both Nothing and an empty source; in either case FENREVEL_Tags stays
            ' empty.
            If Not m_Tags_To_Publish Is Nothing AndAlso m_Tags_To_Publish.GetLength(0) > 0 Then
                ' Sizes the local array to the source length; ReDim without Preserve gives fresh,
                ' empty slots.
                ReDim FENREVEL_Tags(m_Tags_To_Publish.GetLength(0) - 1)
                ' Copies each element into the local array starting at index 0, so the loop below
                ' reads the local array rather than m_Tags_To_Publish.
                m_Tags_To_Publish.CopyTo(FENREVEL_Tags, 0)
            End If

            ' Two strings per tag. With 3 tags the upper bound is 3 * 2 - 1 = 5, giving six slots.
            ' With no tags it is -1, which declares an empty array, so Tags_To_Publish is never
            ' Nothing.
            Dim GridTags(FENREVEL_Tags.GetLength(0) * 2 - 1) As String
            If FENREVEL_Tags.GetLength(0) > 0 Then
                Dim ii As Integer = 0
                ' Writes the name and then the alias for each tag, so even slots hold tag names
                ' and odd slots hold their aliases. ii advances twice per pass and ends at twice
                ' the tag count. An element that is Nothing makes the member access throw, which
                ' skips every later section.
                For i = 0 To FENREVEL_Tags.GetLength(0) - 1
                    GridTags(ii) = FENREVEL_Tags(i).TagName : ii += 1
                    GridTags(ii) = FENREVEL_Tags(i).AliasName : ii += 1
                Next
            End If

            ' Callers get the flat alternating list, not ClassTagNamesWithAlias objects, and must
            ' pair entries back up two at a time.
            PropertySet.Tags_To_Publish = GridTags
            PropertySet.Publish_Tag_Id = m_Publish_Tag_Id
            PropertySet.Publish_Value_Id = m_Publish_Value_Id
            PropertySet.Publish_Include_Quality = m_Publish_Include_Quality
            PropertySet.Publish_Quality_Id = m_Publish_Quality_Id
            PropertySet.Publish_Include_Timestamp = m_Publish_Include_Timestamp
            PropertySet.Publish_Timestamp_Id = m_Publish_Timestamp_Id
            PropertySet.Publish_Timestamp_Format = m_Publish_Timestamp_Format
            PropertySet.Publish_Interval = m_Publish_Interval
            PropertySet.Publish_Latest_Value_Only = m_Publish_Latest_Value_Only
            PropertySet.Publish_All_Tags_As_One_Topic = m_Publish_All_Tags_As_One_Topic
            PropertySet.Publish_Topic_ID = m_Publish_Topic_ID
            PropertySet.Include_All_Tags_Each_Publish = m_Include_All_Tags_Each_Publish
            ' Timestamp type, publish type and digital trigger type are enums and go out as member
            ' names; the other publish settings are copied as stored.
            PropertySet.Publish_Timestamp_Type = m_Publish_Timestamp_Type.ToString
            PropertySet.Publish_Type = m_Publish_Type.ToString
            PropertySet.Publish_Boolean_As_Number = m_Publish_Boolean_As_Number
            PropertySet.Publish_Trigger_Tag = m_Publish_Trigger_Tag
            PropertySet.Publish_Digital_Trigger_Type = m_Publish_Digital_Trigger_Type.ToString
            PropertySet.Publish_Time_of_Day = m_Publish_Time_of_Day
            ' These OPC UA subscription timings and limits are copied unchanged from their fields.
            PropertySet.OPCUAOperationTimeout = m_OPCUAOperationTimeout
            PropertySet.OPCUAPublishTimeout = m_OPCUAPublishTimeout
            PropertySet.OPCUASecureChannelTimeout = m_OPCUASecureChannelTimeout
            PropertySet.OPCUAMaxKeepAliveTime = m_OPCUAMaxKeepAliveTime
            PropertySet.OPCUALifetime = m_OPCUALifetime
            PropertySet.OPCUAMaxNotificationsPerPublish = m_OPCUAMaxNotificationsPerPublish
            PropertySet.OPCUAPriority = m_OPCUAPriority

            'Kafka
            PropertySet.Kafka_BootstrapServers = m_Kafka_BootstrapServers 'FENREVEL.V8 
            ' Kafka settings, primary first and then the Failover_ variants, are copied unchanged,
            ' including passwords, keys and PEM text.
            PropertySet.Kafka_SecurityProtocol = m_Kafka_SecurityProtocol 'FENREVEL.V8 
            PropertySet.Kafka_SaslMechanism = m_Kafka_SaslMechanism 'FENREVEL.V8 
            PropertySet.Kafka_SaslUsername = m_Kafka_SaslUsername 'FENREVEL.V8 
            PropertySet.Kafka_SaslPassword = m_Kafka_SaslPassword 'FENREVEL.V8 
            PropertySet.Kafka_SslCaLocation = m_Kafka_SslCaLocation 'FENREVEL.V8 
            PropertySet.Kafka_SslCaPem = m_Kafka_SslCaPem 'FENREVEL.V8 
            PropertySet.Kafka_Acks = m_Kafka_Acks 'FENREVEL.V8 
            PropertySet.Kafka_BatchNumMessages = m_Kafka_BatchNumMessages 'FENREVEL.V8 
            PropertySet.Kafka_BatchSize = m_Kafka_BatchSize 'FENREVEL.V8 
            PropertySet.Kafka_ClientId = m_Kafka_ClientId 'FENREVEL.V8 
            PropertySet.Kafka_CompressionType = m_Kafka_CompressionType 'FENREVEL.V8 
            PropertySet.Kafka_LingerMs = m_Kafka_LingerMs 'FENREVEL.V8 
            PropertySet.Kafka_MaxInFlight = m_Kafka_MaxInFlight 'FENREVEL.V8 
            PropertySet.Kafka_MessageMaxBytes = m_Kafka_MessageMaxBytes 'FENREVEL.V8 
            PropertySet.Kafka_MessageTimeoutMs = m_Kafka_MessageTimeoutMs 'FENREVEL.V8 
            PropertySet.Kafka_QueueBufferingMaxKbytes = m_Kafka_QueueBufferingMaxKbytes 'FENREVEL.V8 
            PropertySet.Kafka_QueueBufferingMaxMessages = m_Kafka_QueueBufferingMaxMessages 'FENREVEL.V8 
            PropertySet.Kafka_RequestTimeoutMs = m_Kafka_RequestTimeoutMs 'FENREVEL.V8 
            PropertySet.Kafka_SocketConnectionSetupTimeoutMs = m_Kafka_SocketConnectionSetupTimeoutMs 'FENREVEL.V8 
            PropertySet.Kafka_SocketKeepaliveEnable = m_Kafka_SocketKeepaliveEnable 'FENREVEL.V8 
            PropertySet.Kafka_SocketTimeoutMs = m_Kafka_SocketTimeoutMs 'FENREVEL.V8 
            PropertySet.Kafka_SslCertificateLocation = m_Kafka_SslCertificateLocation 'FENREVEL.V8 
            PropertySet.Kafka_SslCertificatePem = m_Kafka_SslCertificatePem 'FENREVEL.V8 
            PropertySet.Kafka_SslKeyLocation = m_Kafka_SslKeyLocation 'FENREVEL.V8 
            PropertySet.Kafka_SslKeyPassword = m_Kafka_SslKeyPassword 'FENREVEL.V8 
            PropertySet.Kafka_SslKeyPem = m_Kafka_SslKeyPem 'FENREVEL.V8 
            PropertySet.Kafka_SslKeystoreLocation = m_Kafka_SslKeystoreLocation 'FENREVEL.V8 
            PropertySet.Kafka_SslKeystorePassword = m_Kafka_SslKeystorePassword 'FENREVEL.V8 
            PropertySet.Kafka_TransactionTimeoutMs = m_Kafka_TransactionTimeoutMs 'FENREVEL.V8 
            ' The Kafka failover group covers servers, SASL and SSL material only; batching,
            ' timeouts and the other producer settings have no failover field here.
            PropertySet.Kafka_Failover_BootstrapServers = m_Kafka_Failover_BootstrapServers 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SecurityProtocol = m_Kafka_Failover_SecurityProtocol 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SaslMechanism = m_Kafka_Failover_SaslMechanism 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SaslUsername = m_Kafka_Failover_SaslUsername 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SaslPassword = m_Kafka_Failover_SaslPassword 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SslCaLocation = m_Kafka_Failover_SslCaLocation 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SslCaPem = m_Kafka_Failover_SslCaPem 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SslCertificateLocation = m_Kafka_Failover_SslCertificateLocation 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SslCertificatePem = m_Kafka_Failover_SslCertificatePem 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SslKeyLocation = m_Kafka_Failover_SslKeyLocation 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SslKeyPassword = m_Kafka_Failover_SslKeyPassword 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SslKeyPem = m_Kafka_Failover_SslKeyPem 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SslKeystoreLocation = m_Kafka_Failover_SslKeystoreLocation 'FENREVEL.V8 
            PropertySet.Kafka_Failover_SslKeystorePassword = m_Kafka_Failover_SslKeystorePassword 'FENREVEL.V8 
            ' Topic creation, replication, partition and schema registry values are copied whether
            ' or not Kafka_EnableSchemaRegistry is on.
            PropertySet.Kafka_AutomaticallyCreateTopics = m_Kafka_AutomaticallyCreateTopics 'FENREVEL.V8
            PropertySet.Kafka_ReplicationFactor = m_Kafka_ReplicationFactor 'FENREVEL.V8
            PropertySet.Kafka_NumberPartitions = m_Kafka_NumberPartitions 'FENREVEL.V8
            PropertySet.Kafka_EnableSchemaRegistry = m_Kafka_EnableSchemaRegistry 'FENREVEL.V8
            PropertySet.Kafka_SchemaRegistryUrl = m_Kafka_SchemaRegistryUrl 'FENREVEL.V8
            PropertySet.Kafka_SchemaRegistryUsername = m_Kafka_SchemaRegistryUsername 'FENREVEL.V8
            PropertySet.Kafka_SchemaRegistryApiKey = m_Kafka_SchemaRegistryApiKey 'FENREVEL.V8
            PropertySet.Kafka_Failover_SchemaRegistryUrl = m_Kafka_Failover_SchemaRegistryUrl 'FENREVEL.V8
            PropertySet.Kafka_Failover_SchemaRegistryUsername = m_Kafka_Failover_SchemaRegistryUsername 'FENREVEL.V8
            PropertySet.Kafka_Failover_SchemaRegistryApiKey = m_Kafka_Failover_SchemaRegistryApiKey 'FENREVEL.V8
            PropertySet.Kafka_SchemaSubjectName = m_Kafka_SchemaSubjectName 'FENREVEL 5.7.25.2
            ' OutputFormat is an enum sent by name; the Avro schema, map and batching fields next
            ' to it are copied as stored.
            PropertySet.OutputFormat = m_OutputFormat.ToString 'FENREVEL 5.7.28.2
            PropertySet.AvroSchema = m_AvroSchema 'FENREVEL 5.7.28.2
            PropertySet.AvroSchemaMap = m_AvroSchemaMap 'FENREVEL 5.7.28.2
            PropertySet.BatchedMessages = m_BatchedMessages 'FENREVEL 5.7.28.2
            PropertySet.Kafka_ForceAvroBinary = m_Kafka_ForceAvroBinary 'FENREVEL 5.7.29.2

            'SNMP
            PropertySet.SNMP_Port = m_SNMP_Port
            ' The SNMP version and both v3 protocol fields are enums sent by name; the community
            ' strings and v3 passwords are copied as text.
            PropertySet.SNMP_Version = m_SNMP_Version.ToString
            PropertySet.SNMP_ReadCommunity = m_SNMP_ReadCommunity
            PropertySet.SNMP_WriteCommunity = m_SNMP_WriteCommunity
            PropertySet.SNMP_V3User = m_SNMP_V3User
            PropertySet.SNMP_V3AuthProtocol = m_SNMP_V3AuthProtocol.ToString
            PropertySet.SNMP_V3AuthPassword = m_SNMP_V3AuthPassword
            PropertySet.SNMP_V3PrivProtocol = m_SNMP_V3PrivProtocol.ToString
            PropertySet.SNMP_V3PrivPassword = m_SNMP_V3PrivPassword
            PropertySet.SNMP_V3ContextName = m_SNMP_V3ContextName
            'FENREVEL 5.10.50.4 - Populate SNMP Bulk properties to the GUI
            PropertySet.SNMP_MaxOidsPerRequest = m_SNMP_MaxOidsPerRequest
            ' The bulk and trap settings are copied regardless of the SNMP version chosen.
            PropertySet.SNMP_MaxRepetitions = m_SNMP_MaxRepetitions
            PropertySet.SNMP_Timeout = m_SNMP_Timeout
            PropertySet.SNMP_ReceiveTraps = m_SNMP_ReceiveTraps
            PropertySet.SNMP_TrapPort = m_SNMP_TrapPort


            'oBIX Properties
            PropertySet.oBIX_LobbyUrl = m_oBIX_LobbyUrl
            ' The failover lobby URL is the only oBIX failover value; version, binding, encoding
            ' and read mode are shared and sent as enum names.
            PropertySet.Failover_oBIX_LobbyUrl = m_Failover_oBIX_LobbyUrl
            PropertySet.oBIX_Version = m_oBIX_Version.ToString
            PropertySet.oBIX_Binding = m_oBIX_Binding.ToString
            PropertySet.oBIX_Encoding = m_oBIX_Encoding.ToString
            PropertySet.oBIX_ReadMode = m_oBIX_ReadMode.ToString
            PropertySet.oBIX_WatchLease = m_oBIX_WatchLease
            PropertySet.oBIX_MaxItemsPerRequest = m_oBIX_MaxItemsPerRequest
            'oBIX Alarming
            PropertySet.oBIX_ImportAlarms = m_oBIX_ImportAlarms
            ' Alarm type and group source are enums sent by name; the other alarm settings are
            ' copied as stored.
            PropertySet.oBIX_AlarmSubjectHref = m_oBIX_AlarmSubjectHref
            PropertySet.oBIX_AlarmType = m_oBIX_AlarmType.ToString
            PropertySet.oBIX_AlarmGroupSource = m_oBIX_AlarmGroupSource.ToString
            PropertySet.oBIX_AlarmGroup = m_oBIX_AlarmGroup
            PropertySet.oBIX_AlarmGroupChild = m_oBIX_AlarmGroupChild
            PropertySet.oBIX_AlarmPriorityChild = m_oBIX_AlarmPriorityChild
            PropertySet.oBIX_AlarmDefaultPriority = m_oBIX_AlarmDefaultPriority
            PropertySet.oBIX_AlarmAckRemote = m_oBIX_AlarmAckRemote


            'Snowflake Well Architected
            PropertySet.Snowflake_TransportType = m_Snowflake_TransportType.ToString
            ' The Snowflake_ transport, auth type, compression and error action fields are enums
            ' sent by name; the rest are copied unchanged.
            PropertySet.Snowflake_AccountIdentifier = m_Snowflake_AccountIdentifier
            PropertySet.Snowflake_AccountHostOverride = m_Snowflake_AccountHostOverride
            PropertySet.Snowflake_User = m_Snowflake_User
            PropertySet.Snowflake_AuthType = m_Snowflake_AuthType.ToString
            PropertySet.Snowflake_PrivateKeyPem = m_Snowflake_PrivateKeyPem
            PropertySet.Snowflake_PrivateKeyPath = m_Snowflake_PrivateKeyPath
            PropertySet.Snowflake_PrivateKeyPassphrase = m_Snowflake_PrivateKeyPassphrase
            PropertySet.Snowflake_ProgrammaticAccessToken = m_Snowflake_ProgrammaticAccessToken
            PropertySet.Snowflake_IngestHostOverride = m_Snowflake_IngestHostOverride
            PropertySet.Snowflake_Database = m_Snowflake_Database
            PropertySet.Snowflake_SchemaName = m_Snowflake_SchemaName
            PropertySet.Snowflake_Table = m_Snowflake_Table
            PropertySet.Snowflake_Pipe = m_Snowflake_Pipe
            PropertySet.Snowflake_ChannelName = m_Snowflake_ChannelName
            PropertySet.Snowflake_CreateTableIfMissing = m_Snowflake_CreateTableIfMissing
            PropertySet.Snowflake_FailOnUncommittedRows = m_Snowflake_FailOnUncommittedRows
            PropertySet.Snowflake_ColumnMap = m_Snowflake_ColumnMap
            PropertySet.Snowflake_MaxRequestBytes = m_Snowflake_MaxRequestBytes
            PropertySet.Snowflake_MaxLatencyMs = m_Snowflake_MaxLatencyMs
            PropertySet.Snowflake_Compression = m_Snowflake_Compression.ToString
            PropertySet.Snowflake_RequestTimeoutMs = m_Snowflake_RequestTimeoutMs
            PropertySet.Snowflake_MaxRetries = m_Snowflake_MaxRetries
            PropertySet.Snowflake_RetryBackoffMs = m_Snowflake_RetryBackoffMs
            PropertySet.Snowflake_EnableValidation = m_Snowflake_EnableValidation
            PropertySet.Snowflake_ValidationInterval = m_Snowflake_ValidationInterval
            PropertySet.Snowflake_ValidationErrorAction = m_Snowflake_ValidationErrorAction.ToString
            ' Each validation value is paired with a field ending in Tag, and both halves of every
            ' pair are copied.
            PropertySet.Snowflake_Validation_RowsInserted = m_Snowflake_Validation_RowsInserted
            PropertySet.Snowflake_Validation_RowsInsertedTag = m_Snowflake_Validation_RowsInsertedTag
            PropertySet.Snowflake_Validation_RowsErrorCount = m_Snowflake_Validation_RowsErrorCount
            PropertySet.Snowflake_Validation_RowsErrorCountTag = m_Snowflake_Validation_RowsErrorCountTag
            PropertySet.Snowflake_Validation_LastErrorMessage = m_Snowflake_Validation_LastErrorMessage
            PropertySet.Snowflake_Validation_LastErrorMessageTag = m_Snowflake_Validation_LastErrorMessageTag
            PropertySet.Snowflake_Validation_LatencyMs = m_Snowflake_Validation_LatencyMs
            PropertySet.Snowflake_Validation_LatencyMsTag = m_Snowflake_Validation_LatencyMsTag
            PropertySet.Snowflake_Validation_LastCommittedOffset = m_Snowflake_Validation_LastCommittedOffset
            PropertySet.Snowflake_Validation_LastCommittedOffsetTag = m_Snowflake_Validation_LastCommittedOffsetTag
            ' The failover group covers account, user, keys, token and target objects only;
            ' transport, auth type, compression and retry settings have no failover field here.
            PropertySet.Snowflake_Failover_AccountIdentifier = m_Snowflake_Failover_AccountIdentifier
            PropertySet.Snowflake_Failover_AccountHostOverride = m_Snowflake_Failover_AccountHostOverride
            PropertySet.Snowflake_Failover_User = m_Snowflake_Failover_User
            PropertySet.Snowflake_Failover_PrivateKeyPem = m_Snowflake_Failover_PrivateKeyPem
            PropertySet.Snowflake_Failover_PrivateKeyPath = m_Snowflake_Failover_PrivateKeyPath
            PropertySet.Snowflake_Failover_PrivateKeyPassphrase = m_Snowflake_Failover_PrivateKeyPassphrase
            PropertySet.Snowflake_Failover_ProgrammaticAccessToken = m_Snowflake_Failover_ProgrammaticAccessToken
            PropertySet.Snowflake_Failover_Database = m_Snowflake_Failover_Database
            PropertySet.Snowflake_Failover_SchemaName = m_Snowflake_Failover_SchemaName
            PropertySet.Snowflake_Failover_Table = m_Snowflake_Failover_Table
            PropertySet.Snowflake_Failover_Pipe = m_Snowflake_Failover_Pipe

            'MQTT Max Tags Per Publish
            PropertySet.MaxTagsPerPublish = m_MaxTagsPerPublish 'FENREVEL 7.6.4.2
            ' Both MQTT publishing limits are copied directly from their fields.
            PropertySet.MQTTProtcolVersion = m_MQTTProtcolVersion 'FENREVEL 7.6.4.2

            'Azure IoT Hub and Azure Event Hub
            PropertySet.Azure_Type = m_Azure_Type.ToString 'FENREVEL 7.6.5.3

            'Communications Status
            PropertySet.Enable = m_Enable
            ' Each communication counter or flag is followed by its matching Tag field, and every
            ' pair is copied as stored.
            PropertySet.EnableByTag = m_EnableByTag
            PropertySet.EnableTag = m_EnableTag
            PropertySet.GoodQualityWhenDisabled = m_GoodQualityWhenDisabled
            PropertySet.Comm_BadCount = m_Comm_BadCount
            PropertySet.Comm_BadCountTag = m_Comm_BadCountTag
            PropertySet.Comm_BadReadCount = m_Comm_BadReadCount
            PropertySet.Comm_BadReadCountTag = m_Comm_BadReadCountTag
            PropertySet.Comm_BadTime = m_Comm_BadTime
            PropertySet.Comm_BadTimeTag = m_Comm_BadTimeTag
            PropertySet.Comm_BadWriteCount = m_Comm_BadWriteCount
            PropertySet.Comm_BadWriteCountTag = m_Comm_BadWriteCountTag
            PropertySet.Comm_GoodCount = m_Comm_GoodCount
            PropertySet.Comm_GoodCountTag = m_Comm_GoodCountTag
            PropertySet.Comm_GoodReadCount = m_Comm_GoodReadCount
            PropertySet.Comm_GoodReadCountTag = m_Comm_GoodReadCountTag
            PropertySet.Comm_GoodTime = m_Comm_GoodTime
            PropertySet.Comm_GoodTimeTag = m_Comm_GoodTimeTag
            PropertySet.Comm_GoodWriteCount = m_Comm_GoodWriteCount
            PropertySet.Comm_GoodWriteCountTag = m_Comm_GoodWriteCountTag
            ' The count reset flag and its tag are copied along with the counters, so callers see
            ' the reset setting next to the values it affects.
            PropertySet.Comm_CountReset = m_Comm_CountReset
            PropertySet.Comm_CountResetTag = m_Comm_CountResetTag
            PropertySet.Comm_Bad = m_Comm_Bad
            PropertySet.Comm_BadTag = m_Comm_BadTag
            PropertySet.Comm_Good = m_Comm_Good
            PropertySet.Comm_GoodTag = m_Comm_GoodTag
            PropertySet.Comm_Buffering = m_Comm_Buffering
            PropertySet.Comm_BufferingTag = m_Comm_BufferingTag

            'Monitor Failover Tags
            PropertySet.MonitorFailover = m_MonitorFailover
            ' The failover monitoring flag, state tag and force-by-tag settings are copied
            ' unchanged.
            PropertySet.FailoverStateTag = m_FailoverStateTag
            PropertySet.ForceFailoverByTag = m_ForceFailoverByTag
            PropertySet.ForceFailoverTag = m_ForceFailoverTag

            'BACnet Properties
            PropertySet.BACnet_LocalAddress = m_BACnet_LocalAddress
            ' BACnet settings are copied as stored, including the BBMD fields even when
            ' BACnet_UseBBMD is off.
            PropertySet.BACnet_LocalPort = m_BACnet_LocalPort
            PropertySet.BACnet_UseBBMD = m_BACnet_UseBBMD
            PropertySet.BACnet_BBMDAddress = m_BACnet_BBMDAddress
            PropertySet.BACnet_BBMDTimeToLive = m_BACnet_BBMDTimeToLive
            PropertySet.BACnet_DiscoveryCacheLifetime = m_BACnet_DiscoveryCacheLifetime
            PropertySet.BACnet_EnableCOV = m_BACnet_EnableCOV
            PropertySet.BACnet_COVLifetime = m_BACnet_COVLifetime
            PropertySet.BACnet_MaxObjectsPerRead = m_BACnet_MaxObjectsPerRead


            'SparkplugB Properties
            PropertySet.Host = m_Host
            ' Failover_Host pairs with Host above; both are plain strings.
            PropertySet.Failover_Host = m_Failover_Host

            PropertySet.AddTagsAutomatically = m_AddTagsAutomatically
            PropertySet.SpBFilterGroups = m_SpBFilterGroups
            PropertySet.SpBFilterEdgeNodes = m_SpBFilterEdgeNodes
            PropertySet.SpBFilterDevices = m_SpBFilterDevices
            ' The two SpB mode fields go out as enum names under properties ending in _Legacy, and
            ' Publish_SpB_Host_Tags_Legacy is fixed to False whatever the configuration.
            PropertySet.SpBMode_Legacy = m_SpBMode.ToString
            PropertySet.SpBSCADAHostMode_Legacy = m_SpBSCADAHostMode.ToString
            PropertySet.Publish_SpB_Host_Tags_Legacy = False
            PropertySet.Publish_SpB_Group_ID_Filter = m_Publish_SpB_Group_ID_Filter
            PropertySet.Publish_SpB_Edge_Node_ID_Filter = m_Publish_SpB_Edge_Node_ID_Filter
            PropertySet.Publish_SpB_Device_ID_Filter = m_Publish_SpB_Device_ID_Filter
            PropertySet.SpBSCADAHostID = m_SpBSCADAHostID
            ' SpBVersion is an enum sent by name; the ID filters and host ID next to it are copied
            ' as stored.
            PropertySet.SpBVersion = m_SpBVersion.ToString
            'FENREVEL.V8 5.9.0.24
            PropertySet.Publish_Payload_Name = m_Publish_Payload_Name
            ' The payload timestamp type is an enum sent by name; the other payload naming fields
            ' are copied unchanged.
            PropertySet.Publish_Include_Payload_Timestamp = m_Publish_Include_Payload_Timestamp
            PropertySet.Publish_Payload_Timestamp_Id = m_Publish_Payload_Timestamp_Id
            PropertySet.Publish_Payload_Timestamp_Type = m_Publish_Payload_Timestamp_Type.ToString
            PropertySet.Publish_Payload_Timestamp_Format = m_Publish_Payload_Timestamp_Format
            PropertySet.Publish_Include_Payload_Id = m_Publish_Include_Payload_Id
            PropertySet.Publish_Payload_Id_Name = m_Publish_Payload_Id_Name
            PropertySet.Publish_Payload_Id = m_Publish_Payload_Id
            PropertySet.Publish_Values_Id = m_Publish_Values_Id
            'FENREVEL.V8 3.5.10.7
            PropertySet.SpBReorderTimeout = m_SpBReorderTimeout
            'FENREVEL.V8
            PropertySet.PFXCertificatePassword = m_PFXCertificatePassword
            ' PFX passwords are copied as stored for both the primary and the failover connection.
            PropertySet.Failover_PFXCertificatePassword = m_Failover_PFXCertificatePassword 'FENREVEL 5.9.20.7
            PropertySet.Publish_On_Startup = m_Publish_On_Startup
            PropertySet.EnableMultipleWrite = m_EnableMultipleWrite

            'Azure Event Hubs
            PropertySet.Schema_Type = m_Schema_Type.ToString
            ' Schema_Type is an enum sent by name; the Azure host, tenant, client and schema
            ' fields follow for the primary connection and then for the failover one.
            PropertySet.AzureEventHubHost = m_AzureEventHubHost
            PropertySet.AzureTenantId = m_AzureTenantId
            PropertySet.AzureClientId = m_AzureClientId
            PropertySet.AzureClientSecret = m_AzureClientSecret
            PropertySet.AzureSchemaGroup = m_AzureSchemaGroup
            PropertySet.AzureSchemaGUID = m_AzureSchemaGUID
            PropertySet.Failover_AzureEventHubHost = m_Failover_AzureEventHubHost
            PropertySet.Failover_AzureTenantId = m_Failover_AzureTenantId
            PropertySet.Failover_AzureClientId = m_Failover_AzureClientId
            PropertySet.Failover_AzureClientSecret = m_Failover_AzureClientSecret
            PropertySet.Failover_AzureSchemaGroup = m_Failover_AzureSchemaGroup
            PropertySet.Failover_AzureSchemaGUID = m_Failover_AzureSchemaGUID

            'Database
            PropertySet.DBProvider = m_DBProvider.ToString
            ' DBProvider is an enum sent by name, and the server name may be replaced at run time
            ' by a tag value when UseTagValueForDBServerName is set.
            PropertySet.DBServerName = m_DBServerName
            PropertySet.UseTagValueForDBServerName = m_UseTagValueForDBServerName
            PropertySet.TagForDBServerName = m_TagForDBServerName
            'FENREVEL.V8
            PropertySet.DBEnableSSL = m_DBEnableSSL 'FENREVEL 5.9.20.4
            ' The SSL certificate and key are copied as stored, and MySQLSSLMode is an enum sent
            ' by name.
            PropertySet.DBSSLCertificate = m_DBSSLCertificate 'FENREVEL 5.9.20.4
            PropertySet.DBSSLKey = m_DBSSLKey 'FENREVEL 5.9.20.4
            PropertySet.MySQLSSLMode = m_MySQLSSLMode.ToString 'FENREVEL 5.9.20.4
            PropertySet.CassandraPort = m_CassandraPort 'FENREVEL 5.9.20.4
            'FENREVEL.V8
            PropertySet.PostgreSQLPort = m_PostgreSQLPort
            ' Each database engine has its own port field, and all of them are copied whichever
            ' DBProvider is selected.
            PropertySet.SQLServerPort = m_SQLServerPort
            PropertySet.OraclePort = m_OraclePort
            PropertySet.mySQLPort = m_mySQLPort
            PropertySet.MariaDBPort = m_MariaDBPort 'FENREVEL 5.9.10.0
            PropertySet.MongoDBPort = m_MongoDBPort 'FENREVEL 5.9.20.4

            ' InfluxDBVersion is an enum sent by name; the URL, bucket, org and token fields are
            ' copied as stored.
            PropertySet.InfluxDBPort = m_InfluxDBPort
            PropertySet.InfluxDBVersion = m_InfluxDBVersion.ToString 'FENREVEL 5.7.12.4
            PropertySet.InfluxDBUrl = m_InfluxDBUrl 'FENREVEL 5.7.12.4
            PropertySet.InfluxDBBucket = m_InfluxDBBucket 'FENREVEL 5.7.12.4
            PropertySet.InfluxDBOrg = m_InfluxDBOrg 'FENREVEL 5.7.12.4
            PropertySet.InfluxDBToken = m_InfluxDBToken 'FENREVEL 5.7.12.4

            'FENREVEL 5.9.5.3 - elasticsearch
            PropertySet.Url = m_Url
            ' These URL, key, region and cluster fields are copied as plain strings.
            PropertySet.SecretKey = m_SecretKey
            PropertySet.AmazonRegion = m_AmazonRegion
            PropertySet.Cluster = m_Cluster
            PropertySet.AccessKey = m_AccessKey
            'FENREVEL 5.9.5.3 - elasticsearch

            PropertySet.RedshiftPort = m_RedshiftPort
            ' The Oracle names-file settings and the database name, with its optional tag source,
            ' are copied unchanged.
            PropertySet.OracleUseTNSNamesFile = m_OracleUseTNSNamesFile
            PropertySet.OracleTNSNamesFolder = m_OracleTNSNamesFolder
            PropertySet.DatabaseName = m_DatabaseName
            PropertySet.UseTagValueForDatabaseName = m_UseTagValueForDatabaseName
            PropertySet.TagForDatabaseName = m_TagForDatabaseName
            ' Windows authentication and the database user and password are all copied, whichever
            ' one is in use.
            PropertySet.UseWinNTAuthentication = m_UseWinNTAuthentication
            PropertySet.DBUserName = m_DBUserName
            PropertySet.DBPassword = m_DBPassword
            PropertySet.TrustServerCertificate = m_TrustServerCertificate
            PropertySet.DBConnectTimeout = m_DBConnectTimeout
            PropertySet.DBReconnectTime = m_DBReconnectTime 'FENREVEL.V8
            PropertySet.DBTimeout = m_DBTimeout
            PropertySet.DisableWritingNullValues = m_DisableWritingNullValues
            PropertySet.AllowWrites = m_AllowWrites 'FENREVEL.V8
            PropertySet.RetainMessages = m_RetainMessages 'FENREVEL.V8
            PropertySet.AzurePartitionKey = m_AzurePartitionKey 'FENREVEL.V8
            PropertySet.Failover_AzurePartitionKey = m_Failover_AzurePartitionKey 'FENREVEL.V8
            PropertySet.ServerCertificateFilePath = m_ServerCertificateFilePath 'FENREVEL.V8
            PropertySet.ServerPFXCertificateFilePath = m_ServerPFXCertificateFilePath 'FENREVEL.V8
            PropertySet.ServerPFXCertificatePassword = m_ServerPFXCertificatePassword 'FENREVEL.V8
            PropertySet.Failover_ServerCertificateFilePath = m_Failover_ServerCertificateFilePath 'FENREVEL.V8
            PropertySet.Failover_ServerPFXCertificateFilePath = m_Failover_ServerPFXCertificateFilePath 'FENREVEL.V8
            PropertySet.Failover_ServerPFXCertificatePassword = m_Failover_ServerPFXCertificatePassword 'FENREVEL.V8
            PropertySet.OPCUADisableEndpointValidation = m_OPCUADisableEndpointValidation 'FENREVEL.V8 5.10.10
            PropertySet.SessionExpiryInterval = m_SessionExpiryInterval 'FENREVEL.V8 5.10.10
            ' OPCUAAuthenticationType here and OPCUAUseUsername earlier both come from the same
            ' field, so the two cannot disagree.
            PropertySet.OPCUAAuthenticationType = m_OPCUAAuthenticationType.ToString   'FENREVEL 5.10.39.1
            PropertySet.OPCUAPFXCertificateFilePath = m_OPCUAPFXCertificateFilePath   'FENREVEL 5.10.39.1
            PropertySet.OPCUAPFXCertificatePassword = m_OPCUAPFXCertificatePassword   'FENREVEL 5.10.39.1
            ' The failover authentication type follows the same pattern and stays consistent with
            ' Failover_OPCUAUseUsername above.
            PropertySet.Failover_OPCUAAuthenticationType = m_Failover_OPCUAAuthenticationType.ToString   'FENREVEL 5.10.39.1
            PropertySet.Failover_OPCUAPFXCertificateFilePath = m_Failover_OPCUAPFXCertificateFilePath   'FENREVEL 5.10.39.1
            PropertySet.Failover_OPCUAPFXCertificatePassword = m_Failover_OPCUAPFXCertificatePassword   'FENREVEL 5.10.39.1
            'Advanced
            PropertySet.OfflineOnError = m_OfflineOnError
            ' These advanced queueing and socket flags are copied directly from their fields.
            PropertySet.Include_Tags_For_Period = m_Include_Tags_For_Period
            PropertySet.Include_Tags_Time = m_Include_Tags_Time
            PropertySet.LastInFirstOut = m_LastInFirstOut
            PropertySet.DisableNagle = m_DisableNagle
            Select Case m_Override_Value_When_Bad_Type
                ' Enum member names encode spaces as _x_, so each Case writes the spaced text, for
                ' example Do_x_Not_x_Send becomes Do Not Send. This is the same encoding the UDI
                ' key building above uses.
                Case ClassFENREVELProperties.OverrideValueTypes.Do_x_Not_x_Send
                    PropertySet.Override_Value_When_Bad_Type_Legacy = "Do Not Send"
                Case ClassFENREVELProperties.OverrideValueTypes.Hold_x_Last_x_Value : PropertySet.Override_Value_When_Bad_Type_Legacy = "Hold Last Value"
                Case ClassFENREVELProperties.OverrideValueTypes.None : PropertySet.Override_Value_When_Bad_Type_Legacy = "None"
                Case ClassFENREVELProperties.OverrideValueTypes.Set_x_To_x_Value : PropertySet.Override_Value_When_Bad_Type_Legacy = "Set To Value"
                Case ClassFENREVELProperties.OverrideValueTypes.Hold_x_Then_x_Set : PropertySet.Override_Value_When_Bad_Type_Legacy = "Hold Then Set"
            End Select
            ' A member outside the five Cases above leaves the legacy text at its default.
            ' Value_When_Bad and the hold time are copied whichever override type is set.
            PropertySet.Value_When_Bad = m_Value_When_Bad
            PropertySet.Override_Value_Hold_Time = m_Override_Value_Hold_Time
            ' SpBSubscribe and SpBExcludeMetrics are copied unchanged.
            PropertySet.SpBSubscribe = m_SpBSubscribe 'FENREVEL.V8
            PropertySet.SpBExcludeMetrics = m_SpBExcludeMetrics 'FENREVEL.V8
            PropertySet.Publish_Include_Payload_Timestamp_In_Each_Value = m_Publish_Include_Payload_Timestamp_In_Each_Value 'FENREVEL.V8 5.9.0.24
            ' This is the last copied property; a throw anywhere above leaves it unset.
            PropertySet.Publish_Include_Topic_Id = m_Publish_Include_Topic_Id 'FENREVEL.V8 5.9.20.5

        Catch ex As Exception
            ' Logs only when error logging is on, and the message names the class and method. The
            ' exception is not rethrown, so callers cannot tell a complete set from a partial one.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassDriverInterface: GetPropertySet: " & ex.Message)
        End Try
        ' Always returns the object created at the start, never Nothing.
        Return PropertySet
    End Function

#End Region

End Class
