' Serializes one connector's complete configuration into a single delimited text row, reading the
' many m_ fields this partial class shares with its other parts and writing them in a fixed column
' order. Text values are routed through ModuleCommon_Status.FullConvertForExcel, enums become
' member names or fixed display strings, and flags become "1" or "0". A variable-width run of UDI
' property columns sits between the failover fields and the Comm status fields. Those columns are
' read from the type list, property-name table and default-value table of OASUDI.m_UDIDriverSDK,
' under a SyncLock on its m_AllDriversConfig. The row closes with a literal "Last Column" cell.
' The m_SystemErrorConfig05 flag links successive calls: a failure sets it and logs once, and the
' next success clears it and logs once.
Imports BrateRa
Imports System.IO.Ports
Imports BrilaRel
Imports NModbus
Imports AutomatedSolutions.ASCommStd
Imports System.Net
Imports System.Net.Sockets
Imports Google.Protobuf
Imports MQTTnet
Imports MQTTnet.Client
Imports Google.Protobuf.Reflection
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports SparkplugBLibrary
Imports System.Runtime.CompilerServices
Imports BACnet
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Versioning

Partial Class ClassDriverInterface
    Implements IDriverInterface



    ''' <summary>
    ''' Builds the connector's whole configuration as one delimited row. No header or field names
    ''' are written, so a value is identified only by its column position. Adding, removing or
    ''' reordering any field shifts every column after it. Booleans are written as "1"/"0". Enums
    ''' are written as member names or fixed display strings, and most free-text values pass through
    ''' FullConvertForExcel. If anything outside the inner plug-in Try blocks throws, the result is
    ''' an empty string.
    ''' </summary>
    Friend Function GetCSVString() As String Implements IDriverInterface.GetCSVString
        ' Every append below runs inside this one Try. An exception raised while building any
        ' cell, from the connector name to the closing literal, skips the rest of the row and
        ' lands in the single Catch at the end of the method.
        Try


            'Return the entire configuration for the driver as a CSV string.
            Dim SB As New Text.StringBuilder


            ' The connector name is always the first cell. It is written as stored, without
            ' FullConvertForExcel.
            SB.Append(m_Name)
            ' Up to and including the Comm_Bad flag, each field is written first and its delimiter
            ' after it. Later fields reverse that order, but in both stretches exactly one
            ' delimiter separates neighbouring cells, so the column count stays fixed.
            SB.Append(CSVDelimiter)

            ' Free-text values pass through FullConvertForExcel. Enum names and integers such as
            ' m_Simulation, port numbers and retry counts are appended straight from ToString.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Driver))
            SB.Append(CSVDelimiter)

            ' Booleans are written as "1" for True and "0" for False, never as True/False text.
            If m_Enable Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' The plain enable flag, this by-tag flag and the enable tag name fill three adjacent
            ' cells in that order. The tag name column is written even when the by-tag flag is
            ' "0".
            If m_EnableByTag Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_EnableTag))
            SB.Append(CSVDelimiter)

            ' Written as its own "1"/"0" cell right after the enable tag name, before the
            ' connection settings begin.
            If m_GoodQualityWhenDisabled Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' Written as the enum member name, not its numeric value.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Connection.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(m_Simulation.ToString)
            SB.Append(CSVDelimiter)

            ' The IP address and the host name each get a column whether or not the connection
            ' type uses them. An unused one still produces its cell, which keeps the later columns
            ' aligned.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_IPAddress))
            SB.Append(CSVDelimiter)

            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Host))
            SB.Append(CSVDelimiter)

            ' Port and serial numbers go in as their ToString text. A TCP port of 502, for
            ' instance, lands in the row as "502".
            SB.Append(m_TCPPortNumber.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_SerialPortNumber.ToString)
            SB.Append(CSVDelimiter)
            ' The primary serial port name passes through FullConvertForExcel. The failover serial
            ' port name further down does not.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SerialPortName))
            SB.Append(CSVDelimiter)

            ' The serial type is written as its enum member name and is not mapped to a display
            ' string.
            SB.Append(m_SerialType.ToString)
            SB.Append(CSVDelimiter)
            ' Writes the numeric rate instead of the enum name, so BaudRate_115200 becomes
            ' "115200". A value matching none of the cases is written as 9600, the initial value.
            Dim BaudRateInt As Integer = 9600
            Select Case m_BaudRate
                Case BaudRateTypes.BaudRate_110
                    BaudRateInt = 110
                Case BaudRateTypes.BaudRate_300
                    BaudRateInt = 300
                Case BaudRateTypes.BaudRate_600
                    BaudRateInt = 600
                Case BaudRateTypes.BaudRate_1200
                    BaudRateInt = 1200
                Case BaudRateTypes.BaudRate_2400
                    BaudRateInt = 2400
                Case BaudRateTypes.BaudRate_4800
                    BaudRateInt = 4800
                Case BaudRateTypes.BaudRate_9600
                    BaudRateInt = 9600
                Case BaudRateTypes.BaudRate_14400
                    BaudRateInt = 14400
                Case BaudRateTypes.BaudRate_19200
                    BaudRateInt = 19200
                Case BaudRateTypes.BaudRate_28800
                    BaudRateInt = 28800
                Case BaudRateTypes.BaudRate_38400
                    BaudRateInt = 38400
                Case BaudRateTypes.BaudRate_56000
                    BaudRateInt = 56000
                Case BaudRateTypes.BaudRate_57600
                    BaudRateInt = 57600
                Case BaudRateTypes.BaudRate_115200
                    BaudRateInt = 115200
                Case BaudRateTypes.BaudRate_128000
                    BaudRateInt = 128000
                Case BaudRateTypes.BaudRate_153600
                    BaudRateInt = 153600
                Case BaudRateTypes.BaudRate_230400
                    BaudRateInt = 230400
                Case BaudRateTypes.BaudRate_256000
                    BaudRateInt = 256000
                Case BaudRateTypes.BaudRate_460800
                    BaudRateInt = 460800
                Case BaudRateTypes.BaudRate_921600
                    BaudRateInt = 921600
            End Select
            ' Worked case: m_BaudRate = BaudRateTypes.BaudRate_19200 matches its Case, sets
            ' BaudRateInt to 19200, and the cell receives "19200". The Select maps each member
            ' explicitly, so the enum's underlying numeric values play no part in what is written.
            SB.Append(BaudRateInt.ToString)
            SB.Append(CSVDelimiter)
            ' DataBits_7 is written as "7". Any other value is written as 8, the initial value.
            Dim DataBitsInt As Integer = 8
            Select Case m_DataBits
                Case DataBitsTypes.DataBits_7
                    DataBitsInt = 7
                Case DataBitsTypes.DataBits_8
                    DataBitsInt = 8
            End Select
            ' Only two widths are mapped and the initial value is 8, so this cell can hold only
            ' "7" or "8".
            SB.Append(DataBitsInt.ToString)
            SB.Append(CSVDelimiter)
            ' Parity and stop bits, unlike the baud rate and data bits just before them, are
            ' written as enum member names rather than turned into numbers.
            SB.Append(m_Parity.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_StopBits.ToString)
            SB.Append(CSVDelimiter)

            ' The RTS flag closes the serial group, and the Modbus settings begin right after it.
            If m_RTSEnable Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' The Modbus type and Ethernet type are written as enum names, and the slave address
            ' as its ToString text. All three are appended without FullConvertForExcel.
            SB.Append(m_ModbusType.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_ModbusSlaveDeviceAddress.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_ModbusEthernetType.ToString)
            SB.Append(CSVDelimiter)

            ' The Nagle, single-write and multiple-write settings occupy three consecutive "1"/"0"
            ' cells in this order.
            If m_DisableNagle Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            If m_EnableSingleWrite Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            If m_EnableMultipleWrite Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' Numeric and interval settings in this block are turned into text with ToString
            ' before FullConvertForExcel is applied.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_ModbusDelayBetweenPackets.ToString))
            SB.Append(CSVDelimiter)


            ' The timeout follows the same ToString-then-FullConvertForExcel path as the packet
            ' delay above it.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Timeout.ToString))
            SB.Append(CSVDelimiter)
            ' The retry count and the bad-message limit after it skip FullConvertForExcel, unlike
            ' the timeout just before them.
            SB.Append(m_NumberOfRetries.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_NumberOfBadMessagesToOffline.ToString)
            SB.Append(CSVDelimiter)
            ' The offline-on-error flag is followed by the return-to-online check rate, which goes
            ' through ToString and then FullConvertForExcel.
            If m_OfflineOnError Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_CheckToReturnToOnlineRate.ToString))
            SB.Append(CSVDelimiter)

            ' m_Simulate is a separate field from the m_Simulation written earlier. Each has its
            ' own column: this one as "1"/"0" and the other as ToString text.
            If m_Simulate Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' The Logix and classic processor types each get a column no matter which one the
            ' connection uses. Backplane and slot follow them.
            SB.Append(m_ABLogixProcessorType.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_ABClassicProcessorType.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_Backplane.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_Slot.ToString)
            SB.Append(CSVDelimiter)

            ' The gateway flag sits between the slot and the m_ABDriver value.
            If m_Gateway Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' m_ABDriver and the transaction and connection timeouts are appended from ToString
            ' without FullConvertForExcel.
            SB.Append(m_ABDriver.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_TransactionTimeout.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_ConnectionTimeout.ToString)

            SB.Append(CSVDelimiter)
            ' The CSP and EIP port numbers fill two separate columns. The failover block later
            ' writes its own pair in the same order.
            SB.Append(m_AB_CSP_TCPPortNumber.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_AB_EIP_TCPPortNumber.ToString)
            SB.Append(CSVDelimiter)
            ' The Siemens processor type and link type are written as enum names, and rack and
            ' slot follow as ToString text.
            SB.Append(m_SiemensProcessorType.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_SiemensLinkType.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_SiemensRack.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_SiemensSlot.ToString)
            SB.Append(CSVDelimiter)
            ' The MQTT port is followed by the SSL flag and then the TLS version.
            SB.Append(m_MQTTPort.ToString)
            SB.Append(CSVDelimiter)
            If m_SSL Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            ' Written as the enum member name directly, without FullConvertForExcel.
            SB.Append(m_TLSVersion.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_UserName))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Password))
            SB.Append(CSVDelimiter)
            ' The keep-alive, session expiry, reconnect and buffer timeout values that follow are
            ' each made text with ToString and then passed through FullConvertForExcel.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_KeepAliveTime.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SessionExpiryInterval.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_ReconnectTime.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_MQTTBufferTimeout.ToString))
            SB.Append(CSVDelimiter)
            ' The buffer message limit is appended straight from ToString, with no conversion.
            SB.Append(m_MQTTMaxBufferMessages.ToString)
            SB.Append(CSVDelimiter)
            ' The retain flag is the last MQTT cell before the Azure type and schema type display
            ' strings.
            If m_RetainMessages Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            ' There is no Case Else. A value outside the listed members appends nothing, leaving
            ' an empty cell while the delimiter keeps later columns aligned. The text written is
            ' the display form, with "_x_" in the member name shown as a space: IoT_x_Hub becomes
            ' "IoT Hub".
            Select Case m_Azure_Type
                Case ClassOASProperties.AzureTypes.IoT_x_Hub
                    SB.Append("IoT Hub")
                Case ClassOASProperties.AzureTypes.Event_x_Hubs
                    SB.Append("Event Hubs")
            End Select
            SB.Append(CSVDelimiter)
            ' This follows the same pattern as the Azure type: None and Avro are written as those
            ' words. There is no Case Else, so any other value leaves this cell empty while the
            ' delimiter after it keeps the columns aligned.
            Select Case m_Schema_Type
                Case ClassOASProperties.SchemaTypes.None
                    SB.Append("None")
                Case ClassOASProperties.SchemaTypes.Avro
                    SB.Append("Avro")
            End Select
            SB.Append(CSVDelimiter)
            ' The Event Hub host, IoT device ID, connection string, hub URL and partition key
            ' follow in that order, each as converted text.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzureEventHubHost))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzureIoTDeviceID))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzureIoTConnectionString))


            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzureIoTHubURL))


            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzurePartitionKey))

            SB.Append(CSVDelimiter)
            ' The IoT transport is written as its raw enum member name.
            SB.Append(m_AzureIoTTransport.ToString)
            SB.Append(CSVDelimiter)

            ' The tenant ID, client ID, client secret, schema group and schema GUID follow the
            ' transport, each passed through FullConvertForExcel.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzureTenantId))


            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzureClientId))


            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzureClientSecret))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzureSchemaGroup))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AzureSchemaGUID))

            SB.Append(CSVDelimiter)
            ' The create-certificate flag precedes seven certificate columns: certificate path,
            ' private key path, PFX path, PFX password, server certificate path, server PFX path
            ' and server PFX password.
            If m_CreateCertificate Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_CertificateFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_PrivateKeyFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_PFXCertificateFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_PFXCertificatePassword))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_ServerCertificateFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_ServerPFXCertificateFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_ServerPFXCertificatePassword))

            SB.Append(CSVDelimiter)
            ' The IoT endpoint, protocol version, client ID and AWS broker port close this
            ' connection group.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_IoTEndPoint))

            SB.Append(CSVDelimiter)
            ' The protocol version is made text with ToString before conversion.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_MQTTProtcolVersion.ToString))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_ClientID))

            SB.Append(CSVDelimiter)
            ' The AWS broker port has a column of its own, separate from m_MQTTPort, and is
            ' appended straight from ToString.
            SB.Append(m_AWSBrokerPort.ToString)


            SB.Append(CSVDelimiter)
            ' The three Sparkplug B publish filters follow in this order: group, edge node,
            ' device.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_SpB_Group_ID_Filter))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_SpB_Edge_Node_ID_Filter))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_SpB_Device_ID_Filter))
            SB.Append(CSVDelimiter)

            ' This flag precedes the packed tag list, which is written whatever the flag's value.
            If m_Publish_Selected_Tags Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            ' Tags to publish are packed into a single cell as "TagName|AliasName" pairs separated
            ' by ";". Pump1 aliased Flow plus Pump2 with an empty alias gives "Pump1|Flow;Pump2|".
            ' TagsToPublishCount only decides whether a separator goes before the next pair.
            Dim TagsToPublishSB As New Text.StringBuilder
            Dim TagsToPublishCount As Integer = 0
            If m_Tags_To_Publish IsNot Nothing Then
                ' TagName and AliasName are appended raw inside the builder. FullConvertForExcel
                ' then runs once over the whole packed string rather than on each name.
                For Each TagName As ClassTagNamesWithAlias In m_Tags_To_Publish
                    If TagsToPublishCount > 0 Then
                        TagsToPublishSB.Append(";")
                    End If
                    ' The count is raised before the names are appended, so from the second pair
                    ' on the ";" separator is written ahead of the pair.
                    TagsToPublishCount += 1
                    TagsToPublishSB.Append(TagName.TagName)
                    TagsToPublishSB.Append("|")
                    TagsToPublishSB.Append(TagName.AliasName)
                Next
            End If
            ' A list that is Nothing or empty leaves this cell empty. The delimiter after it is
            ' still written, so the column is kept.
            If TagsToPublishSB.Length > 0 Then
                SB.Append(ModuleCommon_Status.FullConvertForExcel(TagsToPublishSB.ToString))
            End If
            SB.Append(CSVDelimiter)
            ' The payload name starts the payload layout settings. Two timestamp flags, the
            ' timestamp ID, the timestamp type and the timestamp format follow it.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Payload_Name))
            SB.Append(CSVDelimiter)
            If m_Publish_Include_Payload_Timestamp Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            ' This per-value flag is independent of the payload-level timestamp flag before it,
            ' and both are always written.
            If m_Publish_Include_Payload_Timestamp_In_Each_Value Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Payload_Timestamp_Id))
            SB.Append(CSVDelimiter)

            ' The payload timestamp type is written as display text, so Unix_x_ms becomes "Unix
            ' ms" and ISO_x_8601 becomes "ISO 8601". An unmatched value leaves the cell empty.
            Select Case m_Publish_Payload_Timestamp_Type
                Case ClassOASProperties.TimestampTypes.Custom
                    SB.Append("Custom")
                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                    SB.Append("ISO 8601")
                Case ClassOASProperties.TimestampTypes.Ticks
                    SB.Append("Ticks")
                Case ClassOASProperties.TimestampTypes.Unix
                    SB.Append("Unix")
                Case ClassOASProperties.TimestampTypes.Unix_x_ms
                    SB.Append("Unix ms")
            End Select
            SB.Append(CSVDelimiter)

            ' The payload timestamp format is written as converted text right after its type.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Payload_Timestamp_Format))
            SB.Append(CSVDelimiter)
            ' The include-payload-ID flag is followed by five name columns: payload ID name,
            ' payload ID, values ID, tag ID and value ID.
            If m_Publish_Include_Payload_Id Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Payload_Id_Name))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Payload_Id))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Values_Id))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Tag_Id))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Value_Id))
            SB.Append(CSVDelimiter)
            ' Quality and timestamp each follow the flag-then-ID pattern: "1"/"0" for inclusion,
            ' then the ID text.
            If m_Publish_Include_Quality Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Quality_Id))
            SB.Append(CSVDelimiter)

            If m_Publish_Include_Timestamp Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Timestamp_Id))
            SB.Append(CSVDelimiter)

            ' Uses the same mapping as the payload timestamp type above, but fills its own column
            ' for the per-value timestamp.
            Select Case m_Publish_Timestamp_Type
                Case ClassOASProperties.TimestampTypes.Custom
                    SB.Append("Custom")
                Case ClassOASProperties.TimestampTypes.ISO_x_8601
                    SB.Append("ISO 8601")
                Case ClassOASProperties.TimestampTypes.Ticks
                    SB.Append("Ticks")
                Case ClassOASProperties.TimestampTypes.Unix
                    SB.Append("Unix")
                Case ClassOASProperties.TimestampTypes.Unix_x_ms
                    SB.Append("Unix ms")
            End Select
            SB.Append(CSVDelimiter)
            ' The per-value timestamp format mirrors the payload timestamp format column above.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Timestamp_Format))
            SB.Append(CSVDelimiter)


            ' The publish type is written as display text, such as "Event Driven". An unmatched
            ' value leaves the cell empty.
            Select Case m_Publish_Type
                Case ClassOASProperties.PublishTypes.Continuous
                    SB.Append("Continuous")
                Case ClassOASProperties.PublishTypes.Event_x_Driven
                    SB.Append("Event Driven")
                Case ClassOASProperties.PublishTypes.Specific_x_Time_x_of_x_Day
                    SB.Append("Specific Time of Day")
            End Select
            SB.Append(CSVDelimiter)

            ' The interval is written via ToString and FullConvertForExcel. The publish-on-startup
            ' flag and the trigger tag follow it.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Interval.ToString))
            SB.Append(CSVDelimiter)
            If m_Publish_On_Startup Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Trigger_Tag))
            SB.Append(CSVDelimiter)

            ' The digital trigger edge is written as display text, such as "False to True". An
            ' unmatched value leaves the cell empty.
            Select Case m_Publish_Digital_Trigger_Type
                Case ClassOASProperties.EventPublishTypes.Both
                    SB.Append("Both")
                Case ClassOASProperties.EventPublishTypes.False_x_to_x_True
                    SB.Append("False to True")
                Case ClassOASProperties.EventPublishTypes.True_x_to_x_False
                    SB.Append("True to False")
            End Select
            SB.Append(CSVDelimiter)

            ' The time of day is written as whatever its ToString produces, then passed through
            ' FullConvertForExcel.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Time_of_Day.ToString))
            SB.Append(CSVDelimiter)
            ' The latest-value-only and boolean-as-number flags follow as two "1"/"0" cells.
            If m_Publish_Latest_Value_Only Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            If m_Publish_Boolean_As_Number Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)


            ' The bad-quality override is written as display text, such as "Hold Then Set". An
            ' unmatched value leaves an empty cell, and the hold time and substitute value still
            ' follow in their own columns.
            Select Case m_Override_Value_When_Bad_Type
                Case ClassOASProperties.OverrideValueTypes.Do_x_Not_x_Send
                    SB.Append("Do Not Send")
                Case ClassOASProperties.OverrideValueTypes.Hold_x_Last_x_Value
                    SB.Append("Hold Last Value")
                Case ClassOASProperties.OverrideValueTypes.None
                    SB.Append("None")
                Case ClassOASProperties.OverrideValueTypes.Set_x_To_x_Value
                    SB.Append("Set To Value")
                Case ClassOASProperties.OverrideValueTypes.Hold_x_Then_x_Set
                    SB.Append("Hold Then Set")
            End Select
            SB.Append(CSVDelimiter)

            ' The hold time and the substitute value are both made text with ToString before
            ' conversion. Both columns are written whatever the override type is.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Override_Value_Hold_Time.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Value_When_Bad.ToString))
            SB.Append(CSVDelimiter)
            ' The one-topic flag is followed by the max tags per publish and the topic ID.
            If m_Publish_All_Tags_As_One_Topic Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_MaxTagsPerPublish.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Publish_Topic_ID))
            SB.Append(CSVDelimiter)

            ' The include-topic-ID, include-all-tags and include-tags-for-period flags come next,
            ' in that order, and then the period time.
            If m_Publish_Include_Topic_Id Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)


            If m_Include_All_Tags_Each_Publish Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            If m_Include_Tags_For_Period Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' The period time is written via ToString and FullConvertForExcel.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Include_Tags_Time.ToString))
            SB.Append(CSVDelimiter)

            ' The OPC UA server, endpoint and domain name override come first. Three "1"/"0" flags
            ' follow them: allow invalid certificate, use security, disable endpoint validation.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAServer))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAEndPoint))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUADomainNameSecurityOverride))
            SB.Append(CSVDelimiter)
            If m_AllowInvalidCertificate Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            If m_OPCUAUseSecurity Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            If m_OPCUADisableEndpointValidation Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            ' The authentication type is written as the raw enum member name. The user name,
            ' password, PFX path and PFX password follow as converted text.
            SB.Append(m_OPCUAAuthenticationType.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAUsername))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAPassword))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAPFXCertificateFilePath))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAPFXCertificatePassword))
            SB.Append(CSVDelimiter)
            ' The OPC UA timing values that follow, from watchdog timeout through reconnect
            ' timeout, are each made text with ToString and then converted.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAWatchdogTimeout.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUASessionTimeout.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAOperationTimeout.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAPublishTimeout.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUASecureChannelTimeout.ToString))
            SB.Append(CSVDelimiter)

            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAMaxKeepAliveTime.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUALifetime.ToString))
            SB.Append(CSVDelimiter)

            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAMaxNotificationsPerPublish.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAPriority.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAWatchdogCycleTime.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAReconnectDelay.ToString))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OPCUAReconnectTimeout.ToString))
            SB.Append(CSVDelimiter)
            ' The default namespace index is appended straight from ToString and ends the OPC UA
            ' group.
            SB.Append(m_OPCUADefaultNamespaceIndex.ToString)
            SB.Append(CSVDelimiter)

            ' The Sparkplug B mode is written as display text, such as "Edge Node". An unmatched
            ' value leaves the cell empty.
            Select Case m_SpBMode
                Case ClassOASProperties.SpBModes.Host_x_App
                    SB.Append("Host App")
                Case ClassOASProperties.SpBModes.Client_x_App
                    SB.Append("Client App")
                Case ClassOASProperties.SpBModes.Edge_x_Node
                    SB.Append("Edge Node")
            End Select
            SB.Append(CSVDelimiter)

            ' The SCADA host mode is written as "Self Hosted" or "Remote Hosted"; any other value
            ' leaves the cell empty.
            Select Case m_SpBSCADAHostMode
                Case ClassOASProperties.SpBSCADAHostModes.Self_x_Hosted
                    SB.Append("Self Hosted")
                Case ClassOASProperties.SpBSCADAHostModes.Remote_x_Hosted
                    SB.Append("Remote Hosted")
            End Select
            SB.Append(CSVDelimiter)
            ' The SCADA host ID and the subscribe value are written as converted text.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SpBSCADAHostID))
            SB.Append(CSVDelimiter)

            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SpBSubscribe))
            SB.Append(CSVDelimiter)

            ' V2_2 is written as "V2.2" and V3_0 as "V3.0", so the underscore in the member name
            ' appears as a dot. Any other value leaves the cell empty.
            Select Case m_SpBVersion
                Case ClassOASProperties.SpBVersions.V2_2
                    SB.Append("V2.2")
                Case ClassOASProperties.SpBVersions.V3_0
                    SB.Append("V3.0")
            End Select
            SB.Append(CSVDelimiter)
            ' The reorder timeout is appended straight from ToString.
            SB.Append(m_SpBReorderTimeout.ToString)
            SB.Append(CSVDelimiter)

            ' The add-tags-automatically flag precedes the four Sparkplug B filter lists.
            If m_AddTagsAutomatically Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' Each Sparkplug B filter list becomes one ";"-separated cell; groups Plant1 and
            ' Plant2 give "Plant1;Plant2". A list that is Nothing or empty gives an empty cell.
            Dim TagsStr As String = ""
            If m_SpBFilterGroups IsNot Nothing Then
                For Each TagName In m_SpBFilterGroups
                    ' The test is on the text built so far, not on a count, so leading empty names
                    ' add no separator. The list ["", "A"] gives "A", while ["A", "", "B"] gives
                    ' "A;;B".
                    If TagsStr <> "" Then
                        TagsStr &= ";"
                    End If
                    TagsStr &= TagName
                Next
            End If
            SB.Append(ModuleCommon_Status.FullConvertForExcel(TagsStr))
            SB.Append(CSVDelimiter)

            ' Reset so the edge-node cell does not carry over the group names.
            TagsStr = ""
            ' The same joining rule as the group list is applied to the edge-node names.
            If m_SpBFilterEdgeNodes IsNot Nothing Then
                For Each TagName In m_SpBFilterEdgeNodes
                    If TagsStr <> "" Then
                        TagsStr &= ";"
                    End If
                    TagsStr &= TagName
                Next
            End If
            SB.Append(ModuleCommon_Status.FullConvertForExcel(TagsStr))
            SB.Append(CSVDelimiter)

            ' Reset so the device cell does not carry over the edge-node names.
            TagsStr = ""
            If m_SpBFilterDevices IsNot Nothing Then
                For Each TagName In m_SpBFilterDevices
                    If TagsStr <> "" Then
                        TagsStr &= ";"
                    End If
                    TagsStr &= TagName
                Next
            End If
            SB.Append(ModuleCommon_Status.FullConvertForExcel(TagsStr))
            SB.Append(CSVDelimiter)

            ' Reset so the excluded-metrics cell does not carry over the device names.
            TagsStr = ""
            ' The excluded metric names are joined the same way, and this is the last Sparkplug B
            ' column.
            If m_SpBExcludeMetrics IsNot Nothing Then
                For Each TagName In m_SpBExcludeMetrics
                    If TagsStr <> "" Then
                        TagsStr &= ";"
                    End If
                    TagsStr &= TagName
                Next
            End If
            SB.Append(ModuleCommon_Status.FullConvertForExcel(TagsStr))
            SB.Append(CSVDelimiter)

            ' The MTConnect enable and add-tags flags are followed by the live-data URL and
            ' m_Interval.
            If m_MTConnect_Enable Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            If m_MTConnect_AddTagsAutomatically Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_MTConnect_LiveDataUrl))
            SB.Append(CSVDelimiter)

            ' m_Interval is made text with ToString before conversion. It sits between the
            ' MTConnect URL and the database provider.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Interval.ToString))
            SB.Append(CSVDelimiter)

            ' Unlike the other enum columns, an unmatched provider falls back to "SQLServer", so
            ' this cell is never empty. Some written names differ from the member names:
            ' SQL_x_Server_x_MDSE becomes "SQLServerDesktop_MDSE" and MS_x_Access becomes
            ' "MSAccess".
            Select Case m_DBProvider
                Case ClassOASProperties.DriverDBProviderTypes.SQL_x_Server
                    SB.Append("SQLServer")
                Case ClassOASProperties.DriverDBProviderTypes.Oracle
                    SB.Append("Oracle")
                Case ClassOASProperties.DriverDBProviderTypes.mySQL
                    SB.Append("mySQL")
                Case ClassOASProperties.DriverDBProviderTypes.Cassandra
                    SB.Append("Cassandra")
                Case ClassOASProperties.DriverDBProviderTypes.PostgreSQL
                    SB.Append("PostgreSQL")
                Case ClassOASProperties.DriverDBProviderTypes.MariaDB
                    SB.Append("MariaDB")
                Case ClassOASProperties.DriverDBProviderTypes.SQLite
                    SB.Append("SQLite")
                Case ClassOASProperties.DriverDBProviderTypes.MongoDB
                    SB.Append("MongoDB")
                Case ClassOASProperties.DriverDBProviderTypes.InfluxDB
                    SB.Append("InfluxDB")
                Case ClassOASProperties.DriverDBProviderTypes.Firebase
                    SB.Append("Firebase")
                Case ClassOASProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE
                    SB.Append("SQLServerDesktop_MDSE")
                Case ClassOASProperties.DriverDBProviderTypes.MS_x_Access
                    SB.Append("MSAccess")
                Case ClassOASProperties.DriverDBProviderTypes.ODBC
                    SB.Append("ODBC")
                Case ClassOASProperties.DriverDBProviderTypes.Redshift
                    SB.Append("Redshift")
                Case Else
                    SB.Append("SQLServer")
            End Select
            SB.Append(CSVDelimiter)
            ' The server name is followed by the use-tag-value flag and the tag name. This is the
            ' same flag-then-tag pattern used for the database name below.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_DBServerName))
            SB.Append(CSVDelimiter)
            If m_UseTagValueForDBServerName Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_TagForDBServerName))
            SB.Append(CSVDelimiter)
            ' The SSL flag is followed by the certificate and the key, each as converted text, and
            ' then the MySQL SSL mode.
            If m_DBEnableSSL Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_DBSSLCertificate))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_DBSSLKey))
            SB.Append(CSVDelimiter)
            ' The MySQL SSL mode is written as its display name. An unmatched value leaves the
            ' cell empty.
            Select Case m_MySQLSSLMode
                Case ClassOASProperties.MySQLSSLModes.None
                    SB.Append("None")
                Case ClassOASProperties.MySQLSSLModes.Preferred
                    SB.Append("Preferred")
                Case ClassOASProperties.MySQLSSLModes.Required
                    SB.Append("Required")
            End Select
            SB.Append(CSVDelimiter)
            ' The custom format "0" writes the port as a whole number with no group separator or
            ' decimal part, so 9042 becomes "9042".
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_CassandraPort.ToString("0")))
            SB.Append(CSVDelimiter)
            ' Each engine has its own port column, in this fixed order: Cassandra, PostgreSQL, SQL
            ' Server, Oracle, mySQL, MariaDB. The MongoDB, InfluxDB and Redshift ports are written
            ' much later in the row.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_PostgreSQLPort.ToString("0")))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SQLServerPort.ToString("0")))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OraclePort.ToString("0")))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_mySQLPort.ToString("0")))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_MariaDBPort.ToString("0")))
            SB.Append(CSVDelimiter)
            ' Comparing with True gives the same "1"/"0" result as the bare If used for the other
            ' flags.
            If m_OracleUseTNSNamesFile = True Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            ' The TNS names folder column is written whether or not the flag above is set.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OracleTNSNamesFolder))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_DatabaseName))
            SB.Append(CSVDelimiter)
            If m_UseTagValueForDatabaseName Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_TagForDatabaseName))
            SB.Append(CSVDelimiter)
            ' The m_UseWinNTAuthentication flag is followed by the database user name and password
            ' columns.
            If m_UseWinNTAuthentication Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_DBUserName))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_DBPassword))
            SB.Append(CSVDelimiter)
            ' The trust-server-certificate flag is followed by three timing values.
            If m_TrustServerCertificate Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            ' The connect timeout is appended straight from ToString. The reconnect time and
            ' timeout after it go through FullConvertForExcel.
            SB.Append(m_DBConnectTimeout.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_DBReconnectTime.ToString))
            SB.Append(CSVDelimiter)

            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_DBTimeout.ToString))
            SB.Append(CSVDelimiter)

            ' Seven "1"/"0" cells run from here in order: allow writes, disable null writes,
            ' latest value only, single write, read after write, store and forward, last in first
            ' out.
            If m_AllowWrites Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            If m_DisableWritingNullValues Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            If m_WriteLatestValueOnly Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            If m_SingleWrite Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            If m_ReadAfterWrite Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            If m_EnableStoreAndForward Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            If m_LastInFirstOut Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            'Kafka configuration
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_BootstrapServers))
            SB.Append(CSVDelimiter)
            ' Enum-typed Kafka settings such as the security protocol and SASL mechanism are made
            ' text with ToString() and then converted. The serial and Modbus enums, by contrast,
            ' are appended raw.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SecurityProtocol.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SaslMechanism.ToString()))
            SB.Append(CSVDelimiter)
            ' The SASL credentials and SSL material follow in this order: user name, password, CA
            ' location and PEM, certificate location and PEM, key location, password and PEM, then
            ' keystore location and password.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SaslUsername))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SaslPassword))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SslCaLocation))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SslCaPem))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SslCertificateLocation))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SslCertificatePem))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SslKeyLocation))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SslKeyPassword))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SslKeyPem))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SslKeystoreLocation))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SslKeystorePassword))
            SB.Append(CSVDelimiter)
            ' The producer tuning values, from acks through transaction timeout, are each made
            ' text with ToString() before conversion.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Acks.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_BatchNumMessages.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_BatchSize.ToString()))
            SB.Append(CSVDelimiter)
            ' The client ID sits between the batch size and the compression type.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_ClientId))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_CompressionType.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_LingerMs.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_MaxInFlight.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_MessageMaxBytes.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_MessageTimeoutMs.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_QueueBufferingMaxKbytes.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_QueueBufferingMaxMessages.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_RequestTimeoutMs.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SocketConnectionSetupTimeoutMs.ToString()))
            SB.Append(CSVDelimiter)
            ' The keepalive flag is the only "1"/"0" cell among the producer tuning values.
            If m_Kafka_SocketKeepaliveEnable Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SocketTimeoutMs.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_TransactionTimeoutMs.ToString()))
            SB.Append(CSVDelimiter)
            ' The auto-create flag is followed by the replication factor and the partition count,
            ' both converted from ToString().
            If m_Kafka_AutomaticallyCreateTopics Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_ReplicationFactor.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_NumberPartitions.ToString()))
            SB.Append(CSVDelimiter)
            ' The schema registry flag is followed by the primary registry URL, user name and API
            ' key, and then by the failover registry's three matching columns.
            If m_Kafka_EnableSchemaRegistry Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SchemaRegistryUrl))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SchemaRegistryUsername))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SchemaRegistryApiKey))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SchemaRegistryUrl))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SchemaRegistryUsername))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SchemaRegistryApiKey))
            SB.Append(CSVDelimiter)
            ' The subject name, output format, Avro schema and Avro schema map close the schema
            ' settings.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_SchemaSubjectName))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_OutputFormat.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AvroSchema))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AvroSchemaMap))
            SB.Append(CSVDelimiter)

            ' The batched-messages and force-Avro-binary flags end the primary Kafka group.
            If m_BatchedMessages Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            If m_Kafka_ForceAvroBinary Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' Start of the failover block. It holds a subset of the primary connection fields in
            ' the same relative order, each describing the backup endpoint.
            If m_EnableFailover Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' The failover IP address and host follow the same order as the primary pair, inside
            ' their own block.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_IPAddress))
            SB.Append(CSVDelimiter)

            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_Host))
            SB.Append(CSVDelimiter)

            ' Failover port and serial numbers are appended straight from ToString, as in the
            ' primary block.
            SB.Append(m_Failover_TCPPortNumber.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_Failover_SerialPortNumber.ToString)
            SB.Append(CSVDelimiter)
            ' Unlike the primary serial port name, this one is appended as stored, without
            ' FullConvertForExcel.
            SB.Append(m_Failover_SerialPortName)
            SB.Append(CSVDelimiter)

            ' BaudRateInt is carried over from the primary block, and each case overwrites it with
            ' the numeric rate. The cases mirror the primary list, so BaudRate_57600 is written as
            ' "57600".
            Select Case m_Failover_BaudRate
                Case BaudRateTypes.BaudRate_110
                    BaudRateInt = 110
                Case BaudRateTypes.BaudRate_300
                    BaudRateInt = 300
                Case BaudRateTypes.BaudRate_600
                    BaudRateInt = 600
                Case BaudRateTypes.BaudRate_1200
                    BaudRateInt = 1200
                Case BaudRateTypes.BaudRate_2400
                    BaudRateInt = 2400
                Case BaudRateTypes.BaudRate_4800
                    BaudRateInt = 4800
                Case BaudRateTypes.BaudRate_9600
                    BaudRateInt = 9600
                Case BaudRateTypes.BaudRate_14400
                    BaudRateInt = 14400
                Case BaudRateTypes.BaudRate_19200
                    BaudRateInt = 19200
                Case BaudRateTypes.BaudRate_28800
                    BaudRateInt = 28800
                Case BaudRateTypes.BaudRate_38400
                    BaudRateInt = 38400
                Case BaudRateTypes.BaudRate_56000
                    BaudRateInt = 56000
                Case BaudRateTypes.BaudRate_57600
                    BaudRateInt = 57600
                Case BaudRateTypes.BaudRate_115200
                    BaudRateInt = 115200
                Case BaudRateTypes.BaudRate_128000
                    BaudRateInt = 128000
                Case BaudRateTypes.BaudRate_153600
                    BaudRateInt = 153600
                Case BaudRateTypes.BaudRate_230400
                    BaudRateInt = 230400
                Case BaudRateTypes.BaudRate_256000
                    BaudRateInt = 256000
                Case BaudRateTypes.BaudRate_460800
                    BaudRateInt = 460800
                Case BaudRateTypes.BaudRate_921600
                    BaudRateInt = 921600
            End Select
            ' Worked case: m_Failover_BaudRate = BaudRate_4800 sets BaudRateInt to 4800 and writes
            ' "4800". A value matching no Case writes whatever the primary block left in
            ' BaudRateInt.
            SB.Append(BaudRateInt.ToString)
            SB.Append(CSVDelimiter)

            ' DataBitsInt is likewise reused from the primary block; DataBits_7 is written as "7"
            ' and DataBits_8 as "8".
            Select Case m_Failover_DataBits
                Case DataBitsTypes.DataBits_7
                    DataBitsInt = 7
                Case DataBitsTypes.DataBits_8
                    DataBitsInt = 8
            End Select
            ' A failover value other than DataBits_7 or DataBits_8 writes the primary block's
            ' data-bit result.
            SB.Append(DataBitsInt.ToString)
            SB.Append(CSVDelimiter)

            ' Failover parity and stop bits are written as enum member names, as in the primary
            ' block.
            SB.Append(m_Failover_Parity.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_Failover_StopBits.ToString)
            SB.Append(CSVDelimiter)

            ' The failover RTS flag ends the failover serial group.
            If m_Failover_RTSEnable Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)

            ' Only backplane and slot are repeated for the failover PLC. It has no processor type,
            ' gateway or timeout columns of its own.
            SB.Append(m_Failover_Backplane.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_Failover_Slot.ToString)
            SB.Append(CSVDelimiter)

            ' The failover CSP and EIP ports, Siemens rack and slot, and MQTT port follow as raw
            ' ToString text.
            SB.Append(m_Failover_AB_CSP_TCPPortNumber.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_Failover_AB_EIP_TCPPortNumber.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_Failover_SiemensRack.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_Failover_SiemensSlot.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(m_Failover_MQTTPort.ToString)
            SB.Append(CSVDelimiter)

            ' The failover user name and password are converted text. No failover SSL, TLS or MQTT
            ' timing columns surround them.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_UserName))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_Password))
            SB.Append(CSVDelimiter)

            ' The failover Azure fields repeat the primary Azure order from Event Hub host through
            ' schema GUID, without the Azure type and schema type display columns.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzureEventHubHost))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzureIoTDeviceID))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzureIoTConnectionString))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzureIoTHubURL))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzurePartitionKey))

            SB.Append(CSVDelimiter)
            ' Written as the raw enum member name, as for the primary transport.
            SB.Append(m_Failover_AzureIoTTransport.ToString)
            SB.Append(CSVDelimiter)

            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzureTenantId))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzureClientId))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzureClientSecret))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzureSchemaGroup))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_AzureSchemaGUID))
            SB.Append(CSVDelimiter)

            ' The failover certificate group repeats the primary group's flag and seven
            ' certificate columns in the same order.
            If m_Failover_CreateCertificate Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_CertificateFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_PrivateKeyFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_PFXCertificateFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_PFXCertificatePassword))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_ServerCertificateFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_ServerPFXCertificateFilePath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_ServerPFXCertificatePassword))

            SB.Append(CSVDelimiter)
            ' The failover IoT endpoint and AWS broker port follow. There is no failover protocol
            ' version or client ID column.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_IoTEndPoint))

            SB.Append(CSVDelimiter)
            SB.Append(m_Failover_AWSBrokerPort.ToString)

            SB.Append(CSVDelimiter)
            ' The failover OPC UA group carries the server, endpoint, use-security flag,
            ' authentication type and four credential columns. It has no domain override,
            ' validation flags or timing values.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_OPCUAServer))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_OPCUAEndPoint))
            SB.Append(CSVDelimiter)
            If m_Failover_OPCUAUseSecurity Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(m_Failover_OPCUAAuthenticationType.ToString)
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_OPCUAUsername))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_OPCUAPassword))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_OPCUAPFXCertificateFilePath))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_OPCUAPFXCertificatePassword))
            SB.Append(CSVDelimiter)
            ' The failover MTConnect URL is the last failover connection field before the failover
            ' Kafka broker settings.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_MTConnect_LiveDataUrl))
            SB.Append(CSVDelimiter)
            ' The Kafka failover broker settings sit here among the other failover fields, not
            ' next to the primary Kafka block. The failover schema-registry fields were written
            ' earlier, inside the primary Kafka block.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_BootstrapServers))
            SB.Append(CSVDelimiter)
            ' The failover Kafka enum settings are made text with ToString() and converted, as in
            ' the primary block.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SecurityProtocol.ToString()))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SaslMechanism.ToString()))
            SB.Append(CSVDelimiter)
            ' The failover SASL and SSL columns repeat the primary Kafka order from SASL user name
            ' through keystore password. No producer tuning values are repeated.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SaslUsername))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SaslPassword))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SslCaLocation))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SslCaPem))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SslCertificateLocation))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SslCertificatePem))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SslKeyLocation))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SslKeyPassword))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SslKeyPem))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SslKeystoreLocation))
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Kafka_Failover_SslKeystorePassword))
            SB.Append(CSVDelimiter)
            ' The machine name ends with a delimiter, so the first plug-in column, or the Comm_Bad
            ' flag when there are no plug-in types, starts a new cell.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_UDIMachineName))
            SB.Append(CSVDelimiter)
            ' The plug-in block adds a variable number of columns: one for each property of each
            ' type in UDIsCSVTypesList, in that list's order. If the SDK object or its list is
            ' Nothing, or the list is empty, the block adds no columns and the Comm status columns
            ' start earlier in the row. AndAlso stops at the first Nothing, so later members are
            ' never read through a null reference.
            If OASUDI.m_UDIDriverSDK IsNot Nothing AndAlso OASUDI.m_UDIDriverSDK.UDIsCSVTypesList IsNot Nothing AndAlso OASUDI.m_UDIDriverSDK.UDIsCSVTypesList.Count > 0 Then
                ' All reads of the SDK's shared type, property and default tables happen while
                ' holding this object's lock. Code elsewhere that locks the same object therefore
                ' cannot change those tables partway through the export.
                SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                    ' UDI_Name is the raw type name. It is used unchanged as the key into both the
                    ' property-name table and this driver's m_UDIProperties, and only the group
                    ' prefix built below is escaped.
                    For Each UDI_Name As String In OASUDI.m_UDIDriverSDK.UDIsCSVTypesList
                        ' The column set for a type comes from the SDK's property-name table, not
                        ' from this driver's own dictionary. Every driver exporting the same type
                        ' gets the same columns in the same order, even when its own dictionary
                        ' holds fewer entries.
                        Dim UDIProperties As List(Of Object) = CType(OASUDI.m_UDIDriverSDK.UDIsCSVPropertyNamesHashtable(UDI_Name), List(Of Object))
                        ' The prefix and the type name are joined with a plain space here, and the
                        ' Replace below turns that space into "_x_" as well.
                        Dim PropertyGroupName As String = "UDI " & UDI_Name
                        ' Builds the key prefix used by the plug-in property dictionaries. Spaces
                        ' become "_x_" and hyphens become "_y_", so "_x_" here stands for a space
                        ' just as it does in the enum member names in this method. For a type
                        ' named "Line-2 PLC", "UDI Line-2 PLC" becomes "UDI_x_Line_y_2_x_PLC". Its
                        ' Port property is then looked up as "UDI_x_Line_y_2_x_PLC__Port", with
                        ' two underscores between prefix and property name.
                        PropertyGroupName = PropertyGroupName.Replace(" ", "_x_").Replace("-", "_y_")
                        ' If the property-name table has no entry for this type, the Hashtable
                        ' lookup returns Nothing and the For Each throws. The export then ends in
                        ' the outer Catch with an empty result.
                        For Each PropertyName As String In UDIProperties
                            ' Reset for every property, so a value found for one property never
                            ' suppresses the default lookup for the next.
                            Dim ValueWasFound = False
                            ' The connector's stored value takes precedence. ValueWasFound stays
                            ' False in three cases: the driver has no entry for this type, the
                            ' entry lacks this key, or ToString throws (for example on a Nothing
                            ' value). In each case the default table is tried next.
                            If m_UDIProperties.ContainsKey(UDI_Name) Then
                                ' Each type's entry in m_UDIProperties is itself a dictionary
                                ' keyed by the full prefixed property keys, not by bare property
                                ' names.
                                Dim Properties = CType(m_UDIProperties(UDI_Name), Dictionary(Of String, Object))
                                If Properties.ContainsKey(PropertyGroupName & "__" & PropertyName) Then
                                    Dim Value = Properties(PropertyGroupName & "__" & PropertyName)
                                    ' The argument is evaluated before Append runs. A throw from
                                    ' ToString or FullConvertForExcel therefore leaves the builder
                                    ' untouched, and the default lookup can still fill the cell.
                                    Try
                                        SB.Append(ModuleCommon_Status.FullConvertForExcel(Value.ToString))
                                        ValueWasFound = True
                                    Catch
                                    End Try
                                End If
                            End If
                            ' Falls back to the SDK default for the same key. If there is no
                            ' default, or converting it throws, nothing is appended and the cell
                            ' stays empty.
                            If Not ValueWasFound AndAlso OASUDI.m_UDIDriverSDK.DriversPropertyDefaultValues.ContainsKey(PropertyGroupName & "__" & PropertyName) Then
                                ' The default table uses the same prefixed key as the driver's own
                                ' dictionary, so one key string serves both lookups.
                                Dim Value = OASUDI.m_UDIDriverSDK.DriversPropertyDefaultValues(PropertyGroupName & "__" & PropertyName)
                                Try
                                    SB.Append(ModuleCommon_Status.FullConvertForExcel(Value.ToString))
                                Catch
                                End Try
                            End If
                            ' The delimiter is written for every property whether or not a value
                            ' was appended, so each property always fills exactly one column.
                            ' Because the block ends with a delimiter, the Comm_Bad flag that
                            ' follows needs no leading one.
                            SB.Append(CSVDelimiter)
                        Next
                    Next
                End SyncLock
            End If

            ' The Comm_Bad flag is the first cell after the UDI columns and the last one written
            ' with a trailing delimiter.
            If m_Comm_Bad Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            ' From here on, each field is preceded by its delimiter rather than followed by one.
            ' The Comm status settings come in pairs: the enable flag as "1"/"0", then the tag
            ' name.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_BadTag))

            SB.Append(CSVDelimiter)
            ' The Comm_Good pair follows the Comm_Bad pair. The remaining pairs run in this order:
            ' buffering, bad count, bad read count, bad time, bad write count, good count, good
            ' read count, good time, good write count, count reset.
            If m_Comm_Good Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_GoodTag))

            SB.Append(CSVDelimiter)
            If m_Comm_Buffering Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_BufferingTag))

            SB.Append(CSVDelimiter)
            ' The field is tested as a condition, so only "1" or "0" and the tag name reach the
            ' row. No counter value is written.
            If m_Comm_BadCount Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_BadCountTag))

            SB.Append(CSVDelimiter)
            If m_Comm_BadReadCount Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_BadReadCountTag))

            SB.Append(CSVDelimiter)
            If m_Comm_BadTime Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_BadTimeTag))

            SB.Append(CSVDelimiter)
            If m_Comm_BadWriteCount Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_BadWriteCountTag))

            SB.Append(CSVDelimiter)
            If m_Comm_GoodCount Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_GoodCountTag))

            SB.Append(CSVDelimiter)
            If m_Comm_GoodReadCount Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_GoodReadCountTag))

            SB.Append(CSVDelimiter)
            If m_Comm_GoodTime Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_GoodTimeTag))

            SB.Append(CSVDelimiter)
            If m_Comm_GoodWriteCount Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_GoodWriteCountTag))

            SB.Append(CSVDelimiter)
            ' The count-reset pair is the last Comm status setting before the Snowflake group.
            If m_Comm_CountReset Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Comm_CountResetTag))

            'TransportType
            SB.Append(CSVDelimiter)
            ' The enum member name is passed through FullConvertForExcel like the other Snowflake
            ' enums in this block.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_TransportType.ToString()))


            SB.Append(CSVDelimiter)
            ' The account identifier, host override and user follow the transport type, each as
            ' converted text.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_AccountIdentifier))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_AccountHostOverride))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_User))

            SB.Append(CSVDelimiter)
            ' The auth type is an enum made text with ToString() and then converted.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_AuthType.ToString()))

            SB.Append(CSVDelimiter)
            ' The key PEM, key path, key passphrase and access token each get a column regardless
            ' of the auth type chosen.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_PrivateKeyPem))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_PrivateKeyPath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_PrivateKeyPassphrase))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_ProgrammaticAccessToken))

            SB.Append(CSVDelimiter)
            ' The ingest host override, database, schema name, table, pipe and channel name follow
            ' in that order.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_IngestHostOverride))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Database))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_SchemaName))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Table))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Pipe))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_ChannelName))

            SB.Append(CSVDelimiter)
            ' The create-table and fail-on-uncommitted-rows flags come after the channel name.
            If m_Snowflake_CreateTableIfMissing Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            If m_Snowflake_FailOnUncommittedRows Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            ' The column map is written as one converted text cell.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_ColumnMap))

            SB.Append(CSVDelimiter)
            ' The request size, latency, compression, request timeout, retry count and backoff
            ' values are each made text with ToString() before conversion.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_MaxRequestBytes.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_MaxLatencyMs.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Compression.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_RequestTimeoutMs.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_MaxRetries.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_RetryBackoffMs.ToString()))

            SB.Append(CSVDelimiter)
            ' The validation flag is followed by the validation interval and the error action.
            If m_Snowflake_EnableValidation Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_ValidationInterval.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_ValidationErrorAction.ToString()))

            SB.Append(CSVDelimiter)
            ' Each Snowflake validation output is a flag/tag pair: "1"/"0" for whether the output
            ' is enabled, then the tag that receives it.
            If m_Snowflake_Validation_RowsInserted Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Validation_RowsInsertedTag))

            SB.Append(CSVDelimiter)
            ' The row error count, last error message, latency and last committed offset settings
            ' follow the same flag-then-tag shape.
            If m_Snowflake_Validation_RowsErrorCount Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Validation_RowsErrorCountTag))

            SB.Append(CSVDelimiter)
            If m_Snowflake_Validation_LastErrorMessage Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Validation_LastErrorMessageTag))

            SB.Append(CSVDelimiter)
            If m_Snowflake_Validation_LatencyMs Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Validation_LatencyMsTag))

            SB.Append(CSVDelimiter)
            If m_Snowflake_Validation_LastCommittedOffset Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If
            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Validation_LastCommittedOffsetTag))

            SB.Append(CSVDelimiter)
            ' The Snowflake failover fields mirror the primary connection fields. They have no
            ' auth type, ingest host override or channel name columns of their own.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_AccountIdentifier))

            SB.Append(CSVDelimiter)


            ' The host override, user, key PEM, key path, passphrase, access token, database,
            ' schema name, table and pipe follow in the same order as their primary counterparts.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_AccountHostOverride))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_User))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_PrivateKeyPem))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_PrivateKeyPath))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_PrivateKeyPassphrase))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_ProgrammaticAccessToken))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_Database))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_SchemaName))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_Table))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Snowflake_Failover_Pipe))

            SB.Append(CSVDelimiter)
            ' The failover monitoring and forcing settings are each a "1"/"0" flag followed by its
            ' tag name.
            If m_MonitorFailover Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_FailoverStateTag))

            SB.Append(CSVDelimiter)
            If m_ForceFailoverByTag Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_ForceFailoverTag))

            SB.Append(CSVDelimiter)
            ' The SNMP port and version are made text with ToString() and converted. The read and
            ' write communities follow as text.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_Port.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_Version.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_ReadCommunity))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_WriteCommunity))

            SB.Append(CSVDelimiter)
            ' The v3 user, auth protocol, auth password, privacy protocol, privacy password and
            ' context name follow in that order. The two protocols are enums made text with
            ' ToString().
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_V3User))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_V3AuthProtocol.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_V3AuthPassword))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_V3PrivProtocol.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_V3PrivPassword))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_V3ContextName))

            SB.Append(CSVDelimiter)
            ' Max OIDs per request, max repetitions and timeout are each converted from their
            ' ToString() text.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_MaxOidsPerRequest.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_MaxRepetitions.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_Timeout.ToString()))

            SB.Append(CSVDelimiter)
            ' The trap receive flag is followed by the trap port.
            If m_SNMP_ReceiveTraps Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SNMP_TrapPort.ToString()))

            SB.Append(CSVDelimiter)
            ' Uses the same "0" format as the other database ports, so 27017 is written as
            ' "27017".
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_MongoDBPort.ToString("0")))

            SB.Append(CSVDelimiter)
            ' The InfluxDB port uses the same "0" format as the other database ports.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_InfluxDBPort.ToString("0")))

            SB.Append(CSVDelimiter)
            ' The InfluxDB version is appended straight from ToString, without
            ' FullConvertForExcel.
            SB.Append(m_InfluxDBVersion.ToString())

            SB.Append(CSVDelimiter)
            ' The URL, bucket, org and token follow the InfluxDB version as converted text.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_InfluxDBUrl))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_InfluxDBBucket))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_InfluxDBOrg))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_InfluxDBToken))

            SB.Append(CSVDelimiter)
            ' m_Url, m_SecretKey, m_AmazonRegion, m_Cluster and m_AccessKey follow as converted
            ' text, and then the Redshift port.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Url))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_SecretKey))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AmazonRegion))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Cluster))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_AccessKey))

            SB.Append(CSVDelimiter)
            ' Uses the same "0" format as the other database ports.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_RedshiftPort.ToString("0")))

            SB.Append(CSVDelimiter)
            ' The primary and failover oBIX lobby URLs sit next to each other here, not in the
            ' failover block.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_LobbyUrl))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_Failover_oBIX_LobbyUrl))

            SB.Append(CSVDelimiter)
            ' The version, binding, encoding, read mode, watch lease and max items per request are
            ' each made text with ToString() before conversion.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_Version.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_Binding.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_Encoding.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_ReadMode.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_WatchLease.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_MaxItemsPerRequest.ToString()))

            SB.Append(CSVDelimiter)
            ' The alarm import flag is followed by the alarm settings: subject href, type, group
            ' source, group, group child, priority child and default priority.
            If m_oBIX_ImportAlarms Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_AlarmSubjectHref))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_AlarmType.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_AlarmGroupSource.ToString()))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_AlarmGroup))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_AlarmGroupChild))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_AlarmPriorityChild))

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_oBIX_AlarmDefaultPriority.ToString()))

            SB.Append(CSVDelimiter)
            ' The remote acknowledge flag ends the oBIX group.
            If m_oBIX_AlarmAckRemote Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            ' The local address opens the BACnet group and is followed by the local port.
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_BACnet_LocalAddress))

            SB.Append(CSVDelimiter)
            ' The BACnet numeric settings in this block are appended straight from ToString; only
            ' the addresses pass through FullConvertForExcel.
            SB.Append(m_BACnet_LocalPort.ToString())

            SB.Append(CSVDelimiter)
            ' The BBMD flag is followed by the BBMD address and its time to live.
            If m_BACnet_UseBBMD Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            SB.Append(ModuleCommon_Status.FullConvertForExcel(m_BACnet_BBMDAddress))

            SB.Append(CSVDelimiter)
            SB.Append(m_BACnet_BBMDTimeToLive.ToString())

            SB.Append(CSVDelimiter)
            ' The discovery cache lifetime comes before the COV flag.
            SB.Append(m_BACnet_DiscoveryCacheLifetime.ToString())

            SB.Append(CSVDelimiter)
            ' The COV flag is followed by the COV lifetime and the max objects per read, which is
            ' the last configured field before the closing literal.
            If m_BACnet_EnableCOV Then
                SB.Append("1")
            Else
                SB.Append("0")
            End If

            SB.Append(CSVDelimiter)
            SB.Append(m_BACnet_COVLifetime.ToString())

            SB.Append(CSVDelimiter)
            SB.Append(m_BACnet_MaxObjectsPerRead.ToString())

            SB.Append(CSVDelimiter)
            ' A fixed final cell with no delimiter after it. Every row ends with this text,
            ' however many plug-in columns come before it and whichever fields are empty.
            SB.Append("Last Column")

            ' The flag is set by a failure. The first successful export afterwards clears it and
            ' logs a single "OK" entry, so recovery is reported once rather than on every call.
            If m_SystemErrorConfig05 Then
                ' The flag is cleared before the log call. If that call throws, the Catch still
                ' sees the flag as False and logs the exception.
                m_SystemErrorConfig05 = False
                ' Uses the same "Configuration - 005" source and number 5 as the failure entry in
                ' the Catch, so the two entries pair up under one key.
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "ClassDriverInterface: GetCSVString: OK", False, False, "")
            End If

            ' Reached only when every cell was built, and this is the only path that returns the
            ' assembled row.
            Return SB.ToString
        Catch ex As Exception
            ' Only the first failure in a run of failures is logged, with its stack frame. Later
            ' failures stay silent until a successful export clears the flag.
            If m_SystemErrorConfig05 = False Then
                ' Setting the flag also arms the next successful export to log its recovery entry.
                m_SystemErrorConfig05 = True
                ' New StackFrame(0, True) captures this method's frame with file information at
                ' the Catch, not at the throw site. Only ex.Message, not the exception's own stack
                ' trace, goes into the message text.
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 005", 5, "ClassDriverInterface: GetCSVString: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try
        ' Reached only after an exception. The partly built row is discarded, and callers receive
        ' an empty string rather than a truncated row with fewer columns.
        Return ""
    End Function


End Class
