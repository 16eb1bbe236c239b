' Copies one named setting onto the driver interface's backing fields, one name per call. Numbers
' and flags are converted with the VB conversion functions. Enumerated settings are upper-cased
' and matched against fixed spellings, including spaced, underscored and "_X_" alias forms. For
' serial and Modbus settings, Version 2 or later turns spaces into underscores before matching. A
' name with no matching case changes nothing. Unknown enum text mostly leaves the field as it was,
' but DataBits, Parity and StopBits fall back to defaults, and two numeric settings are raised to
' a minimum.
Imports AutomatedSolutions.ASCommStd
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Threading
Imports Microsoft.Azure.Amqp
Imports MongoDB.Driver
Imports BrilaRel
Imports Newtonsoft.Json
Imports System.Net
Imports ZalreZo.ModuleCommon
Imports System.Text
#If Not OPCUACLIENT_DISABLE_ASYNC Then
Imports NormeTra.UaBase
Imports NormeTra.UaClient
#End If
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization


Partial Class ClassDriverInterface
    Implements ISerializable
    Implements IDriverInterface



    ''' <summary>
    ''' Routes PropertyName to a single field through one Select Case with no Case Else, so any
    ''' other name is ignored. Version only matters for SerialType, ModbusEthernetType, BaudRate and
    ''' DataBits, where it turns on the space-to-underscore step. A conversion such as CInt or CByte
    ''' that cannot convert Value throws out of this method, and the field keeps its old value.
    ''' </summary>
    Private Sub SetProperties_Core(ByVal PropertyName As String, ByVal Value As Object, Version As Integer)
        Select Case PropertyName
            Case "Name"
                ' Raises the module-wide RemoveEventTagsOfUnusedClassDrivers flag on every "Name"
                ' assignment, even when the new name equals the current one. The flag is set
                ' before the name is stored.
                ModuleCommon.RemoveEventTagsOfUnusedClassDrivers = True
                m_Name = Value

            Case "Enable"
                ' Most of the plain cases in this block store Value with no explicit conversion,
                ' so they rely on implicit late-bound conversion to the field's type at
                ' assignment.
                m_Enable = Value

            Case "EnableByTag"
                m_EnableByTag = Value
            Case "EnableTag"
                m_EnableTag = Value
            Case "GoodQualityWhenDisabled"
                m_GoodQualityWhenDisabled = Value
            Case "Comm_Bad"
                m_Comm_Bad = Value
            Case "Comm_BadTag"
                m_Comm_BadTag = Value
            Case "Comm_Good"
                m_Comm_Good = Value
            Case "Comm_GoodTag"
                m_Comm_GoodTag = Value
            Case "Comm_Buffering"
                m_Comm_Buffering = Value
            Case "Comm_BufferingTag"
                m_Comm_BufferingTag = Value
            Case "MonitorFailover"
                m_MonitorFailover = Value
            Case "FailoverStateTag"
                m_FailoverStateTag = Value
            Case "ForceFailoverByTag"
                m_ForceFailoverByTag = Value
            Case "ForceFailoverTag"
                m_ForceFailoverTag = Value
            Case "Comm_BadCount"
                m_Comm_BadCount = Value
            Case "Comm_BadCountTag"
                m_Comm_BadCountTag = Value
            Case "Comm_BadReadCount"
                m_Comm_BadReadCount = Value
            Case "Comm_BadReadCountTag"
                m_Comm_BadReadCountTag = Value
            Case "Comm_BadTime"
                m_Comm_BadTime = Value
            Case "Comm_BadTimeTag"
                m_Comm_BadTimeTag = Value
            Case "Comm_BadWriteCount"
                m_Comm_BadWriteCount = Value
            Case "Comm_BadWriteCountTag"
                m_Comm_BadWriteCountTag = Value
            Case "Comm_GoodCount"
                m_Comm_GoodCount = Value
            Case "Comm_GoodCountTag"
                m_Comm_GoodCountTag = Value
            Case "Comm_GoodReadCount"
                m_Comm_GoodReadCount = Value
            Case "Comm_GoodReadCountTag"
                m_Comm_GoodReadCountTag = Value
            Case "Comm_GoodTime"
                m_Comm_GoodTime = Value
            Case "Comm_GoodTimeTag"
                m_Comm_GoodTimeTag = Value
            Case "Comm_GoodWriteCount"
                m_Comm_GoodWriteCount = Value
            Case "Comm_GoodWriteCountTag"
                m_Comm_GoodWriteCountTag = Value
            Case "Comm_CountReset"
                m_Comm_CountReset = Value
            Case "Comm_CountResetTag"
                m_Comm_CountResetTag = Value
            Case "Driver"
                ' Upper-casing makes the match case-insensitive, and each branch stores one
                ' canonical spelling, so callers can compare m_Driver directly. For example,
                ' "ab_x_logix" becomes "AB_X_LOGIX", which stores "ABLogix".
                Select Case CStr(Value).ToUpper
                    Case "MODBUS"
                        m_Driver = "Modbus"
                    Case "MTCONNECT"
                        m_Driver = "MTConnect"
                    Case "BACNET"
                        m_Driver = "BACnet"
                    ' The "_X_" forms are accepted alongside spaced and underscored spellings for
                    ' the same driver; several multi-word drivers in this block list all of them.
                    Case "ABCLASSIC", "AB CLASSIC", "AB_CLASSIC", "AB_X_CLASSIC"
                        m_Driver = "ABClassic"
                    Case "ABLOGIX", "AB LOGIX", "AB_LOGIX", "AB_X_LOGIX"
                        m_Driver = "ABLogix"
                    Case "ABSMART", "AB SMART", "AB_SMART", "AB_X_SMART"
                        m_Driver = "ABSmart"
                    Case "SIEMENS"
                        m_Driver = "Siemens"
                    Case "DATABASE"
                        m_Driver = "Database"
                    Case "MQTT"
                        m_Driver = "MQTT"
                    Case "SPARKPLUGB", "SPARKPLUG B", "SPARKPLUG_X_B"
                        m_Driver = "SparkplugB"
                    Case "KAFKA"
                        m_Driver = "Kafka"
                    Case "SNOWFLAKE"
                        m_Driver = "Snowflake"
                    Case "SNMP"
                        m_Driver = "SNMP"
                        'oBIX
                    Case "OBIX"
                        m_Driver = "oBIX"
                        'AzureIoT
                    Case "AZUREIOT", "AZURE IOT", "AZURE_IOT", "AZURE_X_IOT", "AZUREIOTEDGE", "AZURE IOT EDGE", "AZURE_IOT_EDGE", "AZURE_X_IOT_X_EDGE"
                        m_Driver = "AzureIoT"
                    Case "AWSIOTGATEWAY", "AWS IOT GATEWAY", "AWS_IOT_GATEWAY", "AWS_X_IOT_X_GATEWAY"
                        m_Driver = "AWSIoTGateway"
                        'CANBus
                    Case "CANBUS"
                        m_Driver = "CANBus"
                        'DNP
                    Case "DNP"
                        m_Driver = "DNP"
                        'Beckhoff
                    Case "BECKHOFF"
                        m_Driver = "Beckhoff"
                        'OPC UA
                    Case "OPCUA", "OPC UA", "OPC_UA", "OPC_X_UA"
                        m_Driver = "OPCUA"
                    Case "GPIO"
                        m_Driver = "GPIO"
                    Case Else
                        ' Reached for any text that matched no branch above. The StartsWith test
                        ' runs on the original, not upper-cased, text and is case-sensitive, so
                        ' "UDIPress" is stored as given. "udiPress" fails the test and leaves
                        ' m_Driver unchanged.
                        If CStr(Value).StartsWith("UDI") Then
                            m_Driver = CStr(Value)
                        End If
                End Select

            Case "Connection"
                ' No spaced or _X_ aliases exist here. Unrecognized text leaves m_Connection as it
                ' was, unless the check below matches. A value sent as the enum is matched by its
                ' name.
                If Value IsNot Nothing AndAlso Not TypeOf Value Is String Then Value = CType(Value, ClassOASProperties.ConnectionTypes).ToString
                Select Case CStr(Value).ToUpper
                    Case "ETHERNET"
                        m_Connection = ConnectionTypes.Ethernet
                    Case "SERIAL"
                        m_Connection = ConnectionTypes.Serial
                    Case "SIMULATION"
                        m_Connection = ConnectionTypes.Simulation
                End Select
                ' Under a Turkish culture, ToUpper maps the lowercase i to a dotted capital I, so
                ' "serial" becomes "SERİAL" and misses the Case above. This substring test catches
                ' that spelling and still selects Serial.
                If CStr(Value).ToUpper.Contains("SERİAL") Then m_Connection = ConnectionTypes.Serial

            Case "ModbusType"
                ' Only the two exact words match; anything else leaves m_ModbusType unchanged.
                Select Case CStr(Value).ToUpper
                    Case "MASTER"
                        m_ModbusType = ModbusTypes.Master

                    Case "SLAVE"
                        m_ModbusType = ModbusTypes.Slave

                End Select

            Case "ModbusSlaveDeviceAddress"
                ' CByte only accepts 0 to 255; 300 raises an OverflowException, and a fractional
                ' value such as 2.5 is rounded to even, giving 2.
                m_ModbusSlaveDeviceAddress = CByte(Value)

            Case "ModbusDelayBetweenPackets"
                m_ModbusDelayBetweenPackets = CDbl(Value)

            Case "Simulation"
                ' No Case Else, so unrecognised simulation text keeps the previous mode.
                Select Case CStr(Value).ToUpper
                    Case "STATICREADWRITE"
                        m_Simulation = SimulationTypes.StaticReadWrite

                    Case "DYNAMICREADONLY"
                        m_Simulation = SimulationTypes.DynamicReadOnly

                End Select

            Case "IPAddress"
                m_IPAddress = CStr(Value)

            Case "MachineName"
                ' The "MachineName" property is stored in m_UDIMachineName, so a search for the
                ' field name alone will not find the property text.
                m_UDIMachineName = CStr(Value)

            Case "TCPPortNumber"
                ' Port numbers are stored without any range check.
                m_TCPPortNumber = CInt(Value)

            Case "SerialPortNumber"
                m_SerialPortNumber = CInt(Value)

            Case "SerialPortName"
                m_SerialPortName = CStr(Value)

            Case "SerialType"
                Dim x As String = CStr(Value)
                ' From Version 2 on, spaces become underscores before matching, so "Enron RTU"
                ' becomes "ENRON_RTU". Below Version 2, "ENRON RTU" matches no branch and
                ' m_SerialType is left as it was.
                If Version >= 2 Then
                    x = x.Replace(" ", "_")
                End If
                Select Case x.ToUpper
                    Case "RTU"
                        m_SerialType = SerialTypes.RTU

                    Case "ASCII"
                        m_SerialType = SerialTypes.ASCII

                    Case "TCP"
                        m_SerialType = SerialTypes.TCP

                    Case "ENRON_RTU", "ENRON_X_RTU"
                        m_SerialType = SerialTypes.ENRON_RTU
                    Case "ENRON_ASCII", "ENRON_X_ASCII"
                        m_SerialType = SerialTypes.ENRON_ASCII
                    Case "ENRON_TCP", "ENRON_X_TCP"
                        m_SerialType = SerialTypes.ENRON_TCP

                End Select

            Case "ModbusEthernetType"
                ' Same matching as SerialType, including the Version step, but stored in
                ' m_ModbusEthernetType; both fields share the SerialTypes enum.
                Dim x As String = CStr(Value)
                If Version >= 2 Then
                    x = x.Replace(" ", "_")
                End If
                Select Case x.ToUpper

                    Case "RTU"
                        m_ModbusEthernetType = SerialTypes.RTU

                    Case "ASCII"
                        m_ModbusEthernetType = SerialTypes.ASCII

                    Case "TCP"
                        m_ModbusEthernetType = SerialTypes.TCP

                    Case "ENRON_RTU", "ENRON_X_RTU"
                        m_ModbusEthernetType = SerialTypes.ENRON_RTU
                    Case "ENRON_ASCII", "ENRON_X_ASCII"
                        m_ModbusEthernetType = SerialTypes.ENRON_ASCII
                    Case "ENRON_TCP", "ENRON_X_TCP"
                        m_ModbusEthernetType = SerialTypes.ENRON_TCP

                End Select


            Case "BaudRate"
                ' Example for Version 2: "Baud Rate 9600" becomes "Baud_Rate_9600", then
                ' "BAUD_RATE_9600", giving BaudRate_9600. The same text at Version 1 matches
                ' nothing. Unknown rates leave m_BaudRate unchanged, unlike DataBits below.
                Dim x As String = CStr(Value)
                If Version >= 2 Then
                    x = x.Replace(" ", "_")
                End If
                Select Case x.ToUpper

                    Case "BAUDRATE_110", "BAUD_X_RATE_X_110", "BAUD_RATE_110"
                        m_BaudRate = BaudRateTypes.BaudRate_110

                    Case "BAUDRATE_300", "BAUD_X_RATE_X_300", "BAUD_RATE_300"
                        m_BaudRate = BaudRateTypes.BaudRate_300

                    Case "BAUDRATE_600", "BAUD_X_RATE_X_600", "BAUD_RATE_600"
                        m_BaudRate = BaudRateTypes.BaudRate_600

                    Case "BAUDRATE_1200", "BAUD_X_RATE_X_1200", "BAUD_RATE_1200"
                        m_BaudRate = BaudRateTypes.BaudRate_1200

                    Case "BAUDRATE_2400", "BAUD_X_RATE_X_2400", "BAUD_RATE_2400"
                        m_BaudRate = BaudRateTypes.BaudRate_2400

                    Case "BAUDRATE_4800", "BAUD_X_RATE_X_4800", "BAUD_RATE_4800"
                        m_BaudRate = BaudRateTypes.BaudRate_4800

                    Case "BAUDRATE_9600", "BAUD_X_RATE_X_9600", "BAUD_RATE_9600"
                        m_BaudRate = BaudRateTypes.BaudRate_9600

                    Case "BAUDRATE_14400", "BAUD_X_RATE_X_14400", "BAUD_RATE_14400"
                        m_BaudRate = BaudRateTypes.BaudRate_14400

                    Case "BAUDRATE_19200", "BAUD_X_RATE_X_19200", "BAUD_RATE_19200"
                        m_BaudRate = BaudRateTypes.BaudRate_19200

                    Case "BAUDRATE_28800", "BAUD_X_RATE_X_28800", "BAUD_RATE_28800"
                        m_BaudRate = BaudRateTypes.BaudRate_28800

                    Case "BAUDRATE_38400", "BAUD_X_RATE_X_38400", "BAUD_RATE_38400"
                        m_BaudRate = BaudRateTypes.BaudRate_38400

                    Case "BAUDRATE_56000", "BAUD_X_RATE_X_56000", "BAUD_RATE_56000"
                        m_BaudRate = BaudRateTypes.BaudRate_56000

                    Case "BAUDRATE_57600", "BAUD_X_RATE_X_57600", "BAUD_RATE_57600"
                        m_BaudRate = BaudRateTypes.BaudRate_57600

                    Case "BAUDRATE_115200", "BAUD_X_RATE_X_115200", "BAUD_RATE_115200"
                        m_BaudRate = BaudRateTypes.BaudRate_115200

                    Case "BAUDRATE_128000", "BAUD_X_RATE_X_128000", "BAUD_RATE_128000"
                        m_BaudRate = BaudRateTypes.BaudRate_128000

                    Case "BAUDRATE_153600", "BAUD_X_RATE_X_153600", "BAUD_RATE_153600"
                        m_BaudRate = BaudRateTypes.BaudRate_153600

                    Case "BAUDRATE_230400", "BAUD_X_RATE_X_230400", "BAUD_RATE_230400"
                        m_BaudRate = BaudRateTypes.BaudRate_230400

                    Case "BAUDRATE_256000", "BAUD_X_RATE_X_256000", "BAUD_RATE_256000"
                        m_BaudRate = BaudRateTypes.BaudRate_256000

                    Case "BAUDRATE_460800", "BAUD_X_RATE_X_460800", "BAUD_RATE_460800"
                        m_BaudRate = BaudRateTypes.BaudRate_460800

                    Case "BAUDRATE_921600", "BAUD_X_RATE_X_921600", "BAUD_RATE_921600"
                        m_BaudRate = BaudRateTypes.BaudRate_921600

                End Select

            Case "DataBits"
                Dim x As String = CStr(Value)
                ' Upper-casing happens before the space replacement here, which gives the same
                ' result because only spaces are replaced.
                x = x.ToUpper
                If Version >= 2 Then
                    x = x.Replace(" ", "_")
                End If
                Select Case x
                    Case "DATABITS_7", "DATABITS_X_7"
                        m_DataBits = DataBitsTypes.DataBits_7

                    Case "DATABITS_8", "DATABITS_X_8"
                        m_DataBits = DataBitsTypes.DataBits_8

                    ' Any unmatched text, including an empty string or "DataBits 7" at Version 1,
                    ' resets m_DataBits to 8 rather than keeping the previous value.
                    Case Else
                        m_DataBits = DataBitsTypes.DataBits_8

                End Select

            Case "Parity"
                ' Parity has no Version step, and every unmatched value falls back to None.
                Select Case CStr(Value).ToUpper
                    Case "NONE"
                        m_Parity = ParityTypes.None

                    Case "ODD"
                        m_Parity = ParityTypes.Odd

                    Case "EVEN"
                        m_Parity = ParityTypes.Even

                    Case "MARK"
                        m_Parity = ParityTypes.Mark

                    Case "SPACE"
                        m_Parity = ParityTypes.Space

                    Case Else
                        m_Parity = ParityTypes.None

                End Select

            Case "StopBits"
                Select Case CStr(Value).ToUpper
                    Case "NONE"
                        m_StopBits = StopBitsTypes.None

                    Case "ONE"
                        m_StopBits = StopBitsTypes.One

                    Case "TWO"
                        m_StopBits = StopBitsTypes.Two

                    ' The spaced alias is listed directly, so "One Point Five" matches whatever
                    ' Version is passed.
                    Case "ONEPOINTFIVE", "ONE POINT FIVE", "ONE_X_POINT_X_FIVE"
                        m_StopBits = StopBitsTypes.OnePointFive

                    ' Unrecognised stop-bit text becomes One, not the previous value.
                    Case Else
                        m_StopBits = StopBitsTypes.One

                End Select

            Case "NumberOfRetries"
                ' CInt rounds half to even, so 2.5 gives 2, and non-numeric text throws
                ' InvalidCastException.
                m_NumberOfRetries = CInt(Value)

            Case "NumberOfBadMessagesToOffline"
                m_NumberOfBadMessagesToOffline = CInt(Value)

            Case "OfflineOnError"
                ' CBool accepts "True"/"False" in any case and numbers, where any nonzero value is
                ' True.
                m_OfflineOnError = CBool(Value)

            Case "CheckToReturnToOnlineRate"
                m_CheckToReturnToOnlineRate = CDbl(Value)

            Case "ABLogixProcessorType"
                ' Unmatched processor names here and in the processor, link and AB driver cases
                ' below leave the field unchanged.
                Select Case CStr(Value).ToUpper
                    Case "CONTROLLOGIX"
                        m_ABLogixProcessorType = ABlogixProcessorTypes.ControlLogix

                    Case "MICRO800"
                        m_ABLogixProcessorType = ABlogixProcessorTypes.Micro800

                End Select

            Case "ABClassicProcessorType"
                Select Case CStr(Value).ToUpper
                    Case "MICROLOGIX"
                        m_ABClassicProcessorType = ABProcessorTypes.MicroLogix

                    Case "PLC5"
                        m_ABClassicProcessorType = ABProcessorTypes.PLC5

                    Case "SLC500"
                        m_ABClassicProcessorType = ABProcessorTypes.SLC500

                End Select

            Case "SiemensProcessorType"
                Select Case CStr(Value).ToUpper
                    ' Both the underscore and the spaced spelling are listed, with no Version
                    ' step.
                    Case "S7_200", "S7 200"
                        m_SiemensProcessorType = SiemensProcessorTypes.S7_200

                    Case "S7_300", "S7 300"
                        m_SiemensProcessorType = SiemensProcessorTypes.S7_300

                    Case "S7_400", "S7 400"
                        m_SiemensProcessorType = SiemensProcessorTypes.S7_400

                    Case "S7_1200", "S7 1200"
                        m_SiemensProcessorType = SiemensProcessorTypes.S7_1200

                    Case "S7_1500", "S7 1500"
                        m_SiemensProcessorType = SiemensProcessorTypes.S7_1500

                End Select

            Case "SiemensLinkType"
                Select Case CStr(Value).ToUpper
                    Case "PC"
                        m_SiemensLinkType = SiemensLinkTypes.PC

                    Case "OP"
                        m_SiemensLinkType = SiemensLinkTypes.OP

                    Case "PG"
                        m_SiemensLinkType = SiemensLinkTypes.PG

                End Select

            Case "Backplane"
                m_Backplane = CInt(Value)

            Case "Slot"
                m_Slot = CInt(Value)

            Case "SiemensRack"
                m_SiemensRack = CInt(Value)

            Case "SiemensSlot"
                m_SiemensSlot = CInt(Value)

            Case "Simulate"
                m_Simulate = CBool(Value)

            Case "Gateway"
                m_Gateway = CBool(Value)

            Case "ABDriver"
                Select Case CStr(Value).ToUpper
                    Case "CSP"
                        m_ABDriver = ABDriverTypes.CSP

                    Case "EIP"
                        m_ABDriver = ABDriverTypes.EIP

                    Case "ENI"
                        m_ABDriver = ABDriverTypes.ENI

                    ' Accepts "CLG_DH" or "CLG DH"; no "_X_" form is listed for this value.
                    Case "CLG_DH", "CLG DH"
                        m_ABDriver = ABDriverTypes.CLG_DH

                End Select

            Case "TransactionTimeout"
                m_TransactionTimeout = CInt(Value)
                ' Values below 1000 are raised to 1000, so 250 is stored as 1000. Larger values
                ' pass through with no upper bound.
                If m_TransactionTimeout < 1000 Then m_TransactionTimeout = 1000

            Case "ConnectionTimeout"
                ' Unlike TransactionTimeout, no minimum is applied, so zero or negative values are
                ' stored as given.
                m_ConnectionTimeout = CInt(Value)

            Case "AB_CSP_TCPPortNumber"
                m_AB_CSP_TCPPortNumber = CInt(Value)

            Case "AB_EIP_TCPPortNumber"
                m_AB_EIP_TCPPortNumber = CInt(Value)

            Case "ChannelsPerDriverInterface"
                m_ChannelsPerDriverInterface = CInt(Value)
                ' Kept at least 1, so 0 or -3 is stored as 1.
                If m_ChannelsPerDriverInterface < 1 Then m_ChannelsPerDriverInterface = 1

            Case "RTSEnable"
                m_RTSEnable = CBool(Value)

            Case "DisableNagle"
                m_DisableNagle = CBool(Value)

            Case "EnableSingleWrite"
                m_EnableSingleWrite = CBool(Value)

            Case "EnableMultipleWrite"
                m_EnableMultipleWrite = CBool(Value)

            Case "Timeout"
                ' Stored as given with no minimum, separate from TransactionTimeout and
                ' ConnectionTimeout.
                m_Timeout = CInt(Value)

        End Select
    End Sub

End Class
