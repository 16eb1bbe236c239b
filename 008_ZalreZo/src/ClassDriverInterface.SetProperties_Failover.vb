' Applies one named failover setting to the matching m_Failover_ field of the driver interface,
' one call per property name and value. Plain settings are stored directly, while baud rate,
' parity, data bits, stop bits, Azure IoT transport and OPC UA authentication are parsed from text
' into enumeration values. The Version argument only affects how baud rate and data bits text is
' normalised. Because later calls overwrite earlier ones, the OPC UA authentication type ends up
' with the value from whichever related property was applied last.
Imports System.Collections.Concurrent
Imports BrateRa_Interfaces
Imports System.Net.Sockets
Imports System.IO.Ports


Imports MongoDB.Bson
Imports Microsoft.Azure.Devices.Client
Imports M2Mqtt.Messages

Partial Public Class ClassDriverInterface
    Implements System.Runtime.Serialization.ISerializable
    Implements IDriverInterface

    ''' <summary>
    ''' Dispatches on the exact property name; a name matching no Case is silently ignored, so a
    ''' misspelled key leaves every field unchanged. Cases that parse text assign Value to a String
    ''' first, so Value must not be Nothing there or the ToUpper call raises a
    ''' NullReferenceException.
    ''' </summary>
    Private Sub SetProperties_Failover(ByVal PropertyName As String, ByVal Value As Object, ByVal Version As Integer)
        Select Case PropertyName
            Case "Failover_CreateCertificate" : m_Failover_CreateCertificate = Value
            Case "Failover_CertificateFilePath" : m_Failover_CertificateFilePath = Value
            Case "Failover_PrivateKeyFilePath" : m_Failover_PrivateKeyFilePath = Value
            Case "Failover_PFXCertificateFilePath" : m_Failover_PFXCertificateFilePath = Value
            Case "Failover_PFXCertificatePassword" : m_Failover_PFXCertificatePassword = Value
            Case "Failover_ServerCertificateFilePath" : m_Failover_ServerCertificateFilePath = Value
            Case "Failover_ServerPFXCertificateFilePath" : m_Failover_ServerPFXCertificateFilePath = Value
            Case "Failover_ServerPFXCertificatePassword" : m_Failover_ServerPFXCertificatePassword = Value

            Case "Failover_SerialPortNumber" : m_Failover_SerialPortNumber = Value
            Case "Failover_SerialPortName" : m_Failover_SerialPortName = Value
            Case "Failover_BaudRate"
                Dim tempName As String = Value
                ' From version 2 onward, spaces become underscores before uppercasing, so "Baud
                ' Rate 9600" becomes "BAUD_RATE_9600" and matches. Under version 1 the same text
                ' stays "BAUD RATE 9600" and matches nothing.
                If Version >= 2 Then tempName = tempName.Replace(" ", "_")
                tempName = tempName.ToUpper
                ' There is no Case Else, so unrecognised baud text keeps the previous
                ' m_Failover_BaudRate rather than falling back to a default.
                Select Case tempName
                    ' Each rate accepts three spellings, such as "BAUDRATE_110",
                    ' "BAUD_X_RATE_X_110" and "BAUD_RATE_110", so text stored under older and
                    ' newer naming styles maps to the same enumeration value.
                    Case "BAUDRATE_110", "BAUD_X_RATE_X_110", "BAUD_RATE_110" : m_Failover_BaudRate = BaudRateTypes.BaudRate_110
                    Case "BAUDRATE_300", "BAUD_X_RATE_X_300", "BAUD_RATE_300" : m_Failover_BaudRate = BaudRateTypes.BaudRate_300
                    Case "BAUDRATE_600", "BAUD_X_RATE_X_600", "BAUD_RATE_600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_600
                    Case "BAUDRATE_1200", "BAUD_X_RATE_X_1200", "BAUD_RATE_1200" : m_Failover_BaudRate = BaudRateTypes.BaudRate_1200
                    Case "BAUDRATE_2400", "BAUD_X_RATE_X_2400", "BAUD_RATE_2400" : m_Failover_BaudRate = BaudRateTypes.BaudRate_2400
                    Case "BAUDRATE_4800", "BAUD_X_RATE_X_4800", "BAUD_RATE_4800" : m_Failover_BaudRate = BaudRateTypes.BaudRate_4800
                    Case "BAUDRATE_9600", "BAUD_X_RATE_X_9600", "BAUD_RATE_9600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_9600
                    Case "BAUDRATE_14400", "BAUD_X_RATE_X_14400", "BAUD_RATE_14400" : m_Failover_BaudRate = BaudRateTypes.BaudRate_14400
                    Case "BAUDRATE_19200", "BAUD_X_RATE_X_19200", "BAUD_RATE_19200" : m_Failover_BaudRate = BaudRateTypes.BaudRate_19200
                    Case "BAUDRATE_28800", "BAUD_X_RATE_X_28800", "BAUD_RATE_28800" : m_Failover_BaudRate = BaudRateTypes.BaudRate_28800
                    Case "BAUDRATE_38400", "BAUD_X_RATE_X_38400", "BAUD_RATE_38400" : m_Failover_BaudRate = BaudRateTypes.BaudRate_38400
                    Case "BAUDRATE_56000", "BAUD_X_RATE_X_56000", "BAUD_RATE_56000" : m_Failover_BaudRate = BaudRateTypes.BaudRate_56000
                    Case "BAUDRATE_57600", "BAUD_X_RATE_X_57600", "BAUD_RATE_57600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_57600
                    Case "BAUDRATE_115200", "BAUD_X_RATE_X_115200", "BAUD_RATE_115200" : m_Failover_BaudRate = BaudRateTypes.BaudRate_115200
                    Case "BAUDRATE_128000", "BAUD_X_RATE_X_128000", "BAUD_RATE_128000" : m_Failover_BaudRate = BaudRateTypes.BaudRate_128000
                    Case "BAUDRATE_153600", "BAUD_X_RATE_X_153600", "BAUD_RATE_153600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_153600
                    Case "BAUDRATE_230400", "BAUD_X_RATE_X_230400", "BAUD_RATE_230400" : m_Failover_BaudRate = BaudRateTypes.BaudRate_230400
                    Case "BAUDRATE_256000", "BAUD_X_RATE_X_256000", "BAUD_RATE_256000" : m_Failover_BaudRate = BaudRateTypes.BaudRate_256000
                    Case "BAUDRATE_460800", "BAUD_X_RATE_X_460800", "BAUD_RATE_460800" : m_Failover_BaudRate = BaudRateTypes.BaudRate_460800
                    Case "BAUDRATE_921600", "BAUD_X_RATE_X_921600", "BAUD_RATE_921600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_921600
                End Select
            Case "Failover_Parity"
                Dim tempName As String = Value
                ' Parity text gets no Version handling; matching only ignores letter case.
                tempName = tempName.ToUpper
                Select Case tempName
                    Case "NONE" : m_Failover_Parity = ParityTypes.None
                    Case "ODD" : m_Failover_Parity = ParityTypes.Odd
                    Case "EVEN" : m_Failover_Parity = ParityTypes.Even
                    Case "MARK" : m_Failover_Parity = ParityTypes.Mark
                    Case "SPACE" : m_Failover_Parity = ParityTypes.Space
                    ' Unrecognised parity text, including an empty string, resets the field to
                    ' None instead of keeping the earlier value, unlike baud rate.
                    Case Else : m_Failover_Parity = ParityTypes.None
                End Select
            Case "Failover_DataBits"
                Dim tempName As String = Value
                tempName = tempName.ToUpper
                ' Uppercasing before the space replacement gives the same result as the reverse
                ' order, so "DataBits 7" under version 2 becomes "DATABITS_7".
                If Version >= 2 Then tempName = tempName.Replace(" ", "_")
                Select Case tempName
                    Case "DATABITS_7", "DATABITS_X_7" : m_Failover_DataBits = DataBitsTypes.DataBits_7
                    Case "DATABITS_8", "DATABITS_X_8" : m_Failover_DataBits = DataBitsTypes.DataBits_8
                    ' Any text other than the 7-bit forms, including unknown text, falls back to 8
                    ' data bits.
                    Case Else : m_Failover_DataBits = DataBitsTypes.DataBits_8
                End Select
            Case "Failover_StopBits"
                Dim tempName As String = Value
                tempName = tempName.ToUpper
                Select Case tempName
                    Case "NONE" : m_Failover_StopBits = StopBitsTypes.None
                    Case "ONE" : m_Failover_StopBits = StopBitsTypes.One
                    Case "TWO" : m_Failover_StopBits = StopBitsTypes.Two
                    ' The spaced form "ONE POINT FIVE" is listed literally because stop bits text
                    ' never has spaces replaced, whatever the Version.
                    Case "ONEPOINTFIVE", "ONE POINT FIVE", "ONE_X_POINT_X_FIVE" : m_Failover_StopBits = StopBitsTypes.OnePointFive
                    ' Unrecognised stop bits text falls back to One.
                    Case Else : m_Failover_StopBits = StopBitsTypes.One
                End Select
            Case "Failover_RTSEnable" : m_Failover_RTSEnable = Value

            Case "Failover_IPAddress" : m_Failover_IPAddress = Value
            Case "Failover_AWSBrokerPort" : m_Failover_AWSBrokerPort = Value
            Case "Failover_MQTTPort" : m_Failover_MQTTPort = Value
            Case "Failover_TCPPortNumber" : m_Failover_TCPPortNumber = Value
            Case "Failover_AB_CSP_TCPPortNumber" : m_Failover_AB_CSP_TCPPortNumber = Value
            Case "Failover_AB_EIP_TCPPortNumber" : m_Failover_AB_EIP_TCPPortNumber = Value
            Case "Failover_Backplane" : m_Failover_Backplane = Value
            Case "Failover_Slot" : m_Failover_Slot = Value
            Case "Failover_SiemensRack" : m_Failover_SiemensRack = Value
            Case "Failover_SiemensSlot" : m_Failover_SiemensSlot = Value


            Case "Failover_UserName" : m_Failover_UserName = Value
            Case "Failover_Password" : m_Failover_Password = Value


            Case "Failover_AzureEventHubHost" : m_Failover_AzureEventHubHost = Value
            Case "Failover_AzureTenantId" : m_Failover_AzureTenantId = Value
            Case "Failover_AzureClientId" : m_Failover_AzureClientId = Value
            Case "Failover_AzureClientSecret" : m_Failover_AzureClientSecret = Value
            Case "Failover_AzureSchemaGroup" : m_Failover_AzureSchemaGroup = Value
            Case "Failover_AzureSchemaGUID" : m_Failover_AzureSchemaGUID = Value

            Case "Failover_AzureIoTDeviceID" : m_Failover_AzureIoTDeviceID = Value
            Case "Failover_AzureIoTConnectionString" : m_Failover_AzureIoTConnectionString = Value
            Case "Failover_AzureIoTHubURL" : m_Failover_AzureIoTHubURL = Value
            Case "Failover_AzurePartitionKey" : m_Failover_AzurePartitionKey = Value
            Case "Failover_AzureIoTTransport"
                Dim transport As String = Value
                transport = transport.ToUpper
                ' Only the two AMQP variants are recognised, and there is no Case Else, so any
                ' other transport text leaves m_Failover_AzureIoTTransport at its previous value.
                Select Case transport
                    Case "AMQP" : m_Failover_AzureIoTTransport = AzureIoTTransportTypes.AMQP
                    Case "AMQPWEBSOCKETSONLY", "AMQP WEB SOCKETS ONLY" : m_Failover_AzureIoTTransport = AzureIoTTransportTypes.AMQPWebSocketsOnly
                End Select

            Case "Failover_IoTEndPoint" : m_Failover_IoTEndPoint = Value
            Case "Failover_OPCUAServer" : m_Failover_OPCUAServer = Value
            Case "Failover_OPCUAEndPoint" : m_Failover_OPCUAEndPoint = Value
            Case "Failover_OPCUAUseUsername"
                ' CBool accepts a Boolean or text such as "True"; a False value exits without
                ' touching the authentication type. It does not switch the type back to Anonymous.
                If Not CBool(Value) Then Exit Select
                ' This shares its field with Failover_OPCUAAuthenticationType. Whichever of the
                ' two properties is applied later decides the final authentication type.
                m_Failover_OPCUAAuthenticationType = ClassFENREVELProperties.OPCUAAuthenticationTypes.Username
            Case "Failover_OPCUAUsername" : m_Failover_OPCUAUsername = Value
            Case "Failover_OPCUAPassword" : m_Failover_OPCUAPassword = Value
            Case "Failover_OPCUAAuthenticationType"
                Dim tempName As String = Value
                ' Unlike the other parsed cases, this match is not uppercased first, so "username"
                ' or "ANONYMOUS" matches no Case. The authentication type then keeps its earlier
                ' value.
                Select Case tempName
                    Case "Anonymous" : m_Failover_OPCUAAuthenticationType = ClassFENREVELProperties.OPCUAAuthenticationTypes.Anonymous
                    Case "Username" : m_Failover_OPCUAAuthenticationType = ClassFENREVELProperties.OPCUAAuthenticationTypes.Username
                    Case "Certificate" : m_Failover_OPCUAAuthenticationType = ClassFENREVELProperties.OPCUAAuthenticationTypes.Certificate
                End Select
            Case "Failover_OPCUAPFXCertificateFilePath" : m_Failover_OPCUAPFXCertificateFilePath = Value
            Case "Failover_OPCUAPFXCertificatePassword" : m_Failover_OPCUAPFXCertificatePassword = Value
            Case "Failover_OPCUAUseSecurity" : m_Failover_OPCUAUseSecurity = Value
            Case "Failover_MTConnect_LiveDataUrl" : m_Failover_MTConnect_LiveDataUrl = Value
            Case "Failover_Host" : m_Failover_Host = Value
        End Select
    End Sub
End Class
