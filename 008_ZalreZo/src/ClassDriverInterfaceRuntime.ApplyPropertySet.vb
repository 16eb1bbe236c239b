' Copies a DriverPropertySet onto the runtime fields of a driver interface, converting its text
' values into enum values and recording whether anything changed that affects the connection or
' the publishing. Most text-coded settings are upper-cased and matched against known spellings. An
' empty or missing value leaves the field alone, and unmatched text either keeps the current value
' or falls back to a fixed default, depending on the setting. Plain values are handed to the
' ApplyConnProp, ApplyConnPropText, ApplyConnPropEnum, ApplyPubProp and ApplySpBPubProp helpers,
' while many others are assigned directly. The code here only ever sets
' m_OneOfTheConnectionPropertiesHasChanged and m_OneOfPublishPropertiesHasChanged to True; it also
' registers or removes event tags for enable-by-tag and count reset, and starts or shuts down the
' Azure IoT helper. An exception stops the copy part-way and is reported once through a latched
' System - 002 error and alarm.
Imports System.Threading
Imports System.IO
Imports System.Text
Imports BrateRa

Partial Public Class ClassDriverInterfaceRuntime
    ''' <summary>
    ''' Does nothing when ps is Nothing. The order of steps matters. The driver type is parsed
    ''' first, and the Snowflake change check, the certificate block and the Azure IoT handling near
    ''' the end all test that new value. All three enable fields are set before the event-tag and
    ''' effective-enable logic that reads them. The force-failover fields are set before
    ''' UpdateForceFailoverEventTag runs. The old values captured at the top are compared with the
    ''' new ones only at the end, once every field has been replaced.
    ''' </summary>
    Friend Sub ApplyPropertySet(ps As DriverPropertySet)
        If ps IsNot Nothing Then
            Try
                ' Snapshots taken before anything changes. At the end they decide whether a rename
                ' triggers event-tag cleanup, whether the enable-by-tag event tag must be added or
                ' removed, and whether the effective enable state, and with it the connection,
                ' changed.
                Dim AccessTagOnlyOldName As String = m_Name
                Dim AccessTagOnlyOldEnable As Boolean = m_Enable
                Dim AccessTagOnlyOldEnableByTag As Boolean = m_EnableByTag
                Dim AccessTagOnlyOldEnableTag As String = m_EnableTag
                Dim AccessTagOnlyOldEnableToUse As Boolean = m_EnableToUse
                ' Kept so that a driver switch, for example from Modbus to MQTT, marks a
                ' connection change at the end. For the Azure IoT helper it also tells whether the
                ' interface was AzureIoT before this call.
                Dim OldDriverInterfaceDriver As DriverTypes = m_Driver
                ' The UDI type is compared at the end only while the driver is UDI. A changed UDI
                ' type on any other driver therefore does not, by itself, mark a connection
                ' change.
                Dim OldUDIType As String = m_UDIType
                'Setting m_Name through AccessTag() would cause problems later if a new Driver Interface with this name is
                'added like for example a new Driver Interface being created with the Sysname and Tag Region when old Name still exists
                m_Name = ps.Name
                ' An empty or missing driver name leaves both m_Driver and m_UDIType unchanged.
                ' Matching uses the upper-cased text, so 'modbus', 'Modbus' and 'MODBUS' all
                ' select Modbus. AZUREIOT and AZUREIOTEDGE both map to the single AzureIoT value.
                If Not String.IsNullOrEmpty(ps.Driver) Then
                    Select Case ps.Driver.ToUpper
                        Case "ABLOGIX"
                            m_Driver = DriverTypes.ABLogix
                        Case "MODBUS"
                            m_Driver = DriverTypes.Modbus
                        Case "ABCLASSIC"
                            m_Driver = DriverTypes.ABClassic
                        Case "ABSMART"
                            m_Driver = DriverTypes.ABSmart
                        Case "SIEMENS"
                            m_Driver = DriverTypes.Siemens
                        Case "DATABASE"
                            m_Driver = DriverTypes.Database
                        Case "MTCONNECT"
                            m_Driver = DriverTypes.MTConnect
                        Case "MQTT"
                            m_Driver = DriverTypes.MQTT
                        Case "SPARKPLUGB"
                            m_Driver = DriverTypes.SparkplugB
                        Case "AZUREIOT", "AZUREIOTEDGE"
                            m_Driver = DriverTypes.AzureIoT
                        Case "AWSIOTGATEWAY"
                            m_Driver = DriverTypes.AWSIoTGateway
                        Case "CANBUS"
                            m_Driver = DriverTypes.CANBus
                        Case "OPCUA"
                            m_Driver = DriverTypes.OPCUA
                        Case "GPIO"
                            m_Driver = DriverTypes.GPIO
                        Case "KAFKA"
                            m_Driver = DriverTypes.Kafka
                        Case "SNOWFLAKE"
                            m_Driver = DriverTypes.Snowflake
                        Case "SNMP"
                            m_Driver = DriverTypes.SNMP
                        Case "OBIX"
                            m_Driver = DriverTypes.oBIX
                        Case "BACNET"
                            m_Driver = DriverTypes.BACnet
                        Case Else
                            ' Text not in the list is treated as a UDI driver only if the value as
                            ' given begins with 'UDI'. This test uses the original casing, not the
                            ' upper-cased copy used by the Select Case. Text that matches nothing
                            ' at all leaves m_Driver as it was.
                            If ps.Driver.StartsWith("UDI") Then
                                m_Driver = DriverTypes.UDI
                                ' The UDI type is what remains after dropping the first four
                                ' characters, so 'UDI:Pump' gives 'Pump'. A three- or
                                ' four-character value such as 'UDI' or 'UDI:' gets an empty type
                                ' instead. For the three-character case this guard is what keeps
                                ' Remove(0, 4) from running past the end of the string.
                                If ps.Driver.Length > 4 Then
                                    m_UDIType = ps.Driver.Remove(0, 4)
                                Else
                                    m_UDIType = ""
                                End If
                            End If
                    End Select
                End If
                ' The connection type sets the pattern used by most enum-coded settings below. The
                ' old enum is snapshotted, the upper-cased text is matched, and
                ' m_OneOfTheConnectionPropertiesHasChanged is raised only if the enum value really
                ' differs. There is no Case Else here, so an unrecognised value keeps the current
                ' connection type. Re-applying an identical set therefore never flags a change.
                If Not String.IsNullOrEmpty(ps.Connection) Then
                    Dim OldVal As ConnectionTypes = m_Connection
                    Dim newVal As String = ps.Connection.ToUpper
                    'Checking for SERİAL instead of SERIAL due to nationality
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "ETHERNET" : m_Connection = ConnectionTypes.Ethernet
                        Case "SERIAL" : m_Connection = ConnectionTypes.Serial
                        Case "SIMULATION"
                            m_Connection = ConnectionTypes.Simulation
                    End Select
                    ' String.ToUpper follows the current culture. In a culture whose capital of
                    ' 'i' is the dotted I, 'serial' upper-cases to a form that fails the SERIAL
                    ' case above. This Contains test catches that spelling and still selects
                    ' Serial, after the Select Case has had its chance.
                    If newVal.Contains("SERİAL") Then
                        m_Connection = ConnectionTypes.Serial
                    End If
                    If OldVal <> m_Connection Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' The simulation mode has no fallback. Text other than STATICREADWRITE or
                ' DYNAMICREADONLY keeps the previous mode. A real change counts as a connection
                ' change, the same as a change of connection type.
                If Not String.IsNullOrEmpty(ps.Simulation) Then
                    Dim OldVal As SimulationTypes = m_Simulation
                    Dim newVal As String = ps.Simulation.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "STATICREADWRITE"
                            m_Simulation = SimulationTypes.StaticReadWrite
                        Case "DYNAMICREADONLY"
                            m_Simulation = SimulationTypes.DynamicReadOnly
                    End Select
                    If OldVal <> m_Simulation Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Address, port and other single-value connection fields are handed to helpers
                ' together with the incoming value instead of being compared here. Text fields use
                ' ApplyConnPropText; typed fields use ApplyConnProp, with the field's type as the
                ' generic argument.
                ApplyConnPropText(Me.m_IPAddress, ps.IPAddress)
                Me.ApplyConnProp(Of Integer)(m_TCPPortNumber, ps.TCPPortNumber)
                Me.ApplyConnProp(Of Integer)(m_SerialPortNumber, ps.SerialPortNumber)
                ' Serial framing type. RTU, ASCII, TCP and the three ENRON_ forms are recognised,
                ' and unrecognised text keeps the current type. The Modbus Ethernet type further
                ' down accepts the same six names, but falls back to TCP instead.
                If Not String.IsNullOrEmpty(ps.SerialType) Then
                    Dim OldVal As SerialTypes = m_SerialType
                    Dim newVal As String = ps.SerialType.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "RTU"
                            m_SerialType = SerialTypes.RTU
                        Case "ASCII"
                            m_SerialType = SerialTypes.ASCII
                        Case "TCP"
                            m_SerialType = SerialTypes.TCP
                        Case "ENRON_RTU"
                            m_SerialType = SerialTypes.ENRON_RTU
                        Case "ENRON_ASCII"
                            m_SerialType = SerialTypes.ENRON_ASCII
                        Case "ENRON_TCP"
                            m_SerialType = SerialTypes.ENRON_TCP
                    End Select
                    If OldVal <> m_SerialType Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Baud-rate text must carry the BAUDRATE_ prefix. For example, 'BaudRate_9600'
                ' upper-cases to BAUDRATE_9600 and matches. A bare '9600' matches nothing, so the
                ' rate stays as it was and no connection change is flagged.
                If Not String.IsNullOrEmpty(ps.BaudRate) Then
                    Dim OldVal As BaudRateTypes = m_BaudRate
                    Dim newVal As String = ps.BaudRate.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "BAUDRATE_110"
                            m_BaudRate = BaudRateTypes.BaudRate_110
                        Case "BAUDRATE_300"
                            m_BaudRate = BaudRateTypes.BaudRate_300
                        Case "BAUDRATE_600"
                            m_BaudRate = BaudRateTypes.BaudRate_600
                        Case "BAUDRATE_1200"
                            m_BaudRate = BaudRateTypes.BaudRate_1200
                        Case "BAUDRATE_2400"
                            m_BaudRate = BaudRateTypes.BaudRate_2400
                        Case "BAUDRATE_4800"
                            m_BaudRate = BaudRateTypes.BaudRate_4800
                        Case "BAUDRATE_9600"
                            m_BaudRate = BaudRateTypes.BaudRate_9600
                        Case "BAUDRATE_14400"
                            m_BaudRate = BaudRateTypes.BaudRate_14400
                        Case "BAUDRATE_19200"
                            m_BaudRate = BaudRateTypes.BaudRate_19200
                        Case "BAUDRATE_28800"
                            m_BaudRate = BaudRateTypes.BaudRate_28800
                        Case "BAUDRATE_38400"
                            m_BaudRate = BaudRateTypes.BaudRate_38400
                        Case "BAUDRATE_56000"
                            m_BaudRate = BaudRateTypes.BaudRate_56000
                        Case "BAUDRATE_57600"
                            m_BaudRate = BaudRateTypes.BaudRate_57600
                        Case "BAUDRATE_115200"
                            m_BaudRate = BaudRateTypes.BaudRate_115200
                        Case "BAUDRATE_128000"
                            m_BaudRate = BaudRateTypes.BaudRate_128000
                        Case "BAUDRATE_153600"
                            m_BaudRate = BaudRateTypes.BaudRate_153600
                        Case "BAUDRATE_230400"
                            m_BaudRate = BaudRateTypes.BaudRate_230400
                        Case "BAUDRATE_256000"
                            m_BaudRate = BaudRateTypes.BaudRate_256000
                        Case "BAUDRATE_460800"
                            m_BaudRate = BaudRateTypes.BaudRate_460800
                        Case "BAUDRATE_921600"
                            m_BaudRate = BaudRateTypes.BaudRate_921600
                    End Select
                    If OldVal <> m_BaudRate Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Unlike baud rate, data bits have a default. Any non-empty text other than
                ' DATABITS_7 or DATABITS_8 selects 8 data bits. For example, 'DataBits_6' becomes
                ' DataBits_8, and that is flagged as a change only if the previous value was 7.
                If Not String.IsNullOrEmpty(ps.DataBits) Then
                    Dim OldVal As DataBitsTypes = m_DataBits
                    Dim NewVal As String = ps.DataBits.ToUpper
                    NewVal = NewVal.ToUpper
                    Select Case NewVal
                        Case "DATABITS_7"
                            m_DataBits = DataBitsTypes.DataBits_7
                        Case "DATABITS_8"
                            m_DataBits = DataBitsTypes.DataBits_8
                        Case Else
                            m_DataBits = DataBitsTypes.DataBits_8
                    End Select
                    If OldVal <> m_DataBits Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Parity falls back to None for any unrecognised non-empty text. A field that was
                ' Even and receives 'E' is therefore set to None and flagged as a connection
                ' change.
                If Not String.IsNullOrEmpty(ps.Parity) Then
                    Dim OldVal As ParityTypes = m_Parity
                    Dim newVal As String = ps.Parity.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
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
                    If OldVal <> m_Parity Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Stop bits accept three spellings for one and a half (ONEPOINTFIVE, ONE POINT
                ' FIVE and ONE_POINT_FIVE, after upper-casing). Any other non-empty text falls
                ' back to One.
                If Not String.IsNullOrEmpty(ps.StopBits) Then
                    Dim OldVal As StopBitsTypes = m_StopBits
                    Dim newVal As String = ps.StopBits.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "NONE"
                            m_StopBits = StopBitsTypes.None
                        Case "ONE"
                            m_StopBits = StopBitsTypes.One
                        Case "TWO"
                            m_StopBits = StopBitsTypes.Two
                        Case "ONEPOINTFIVE", "ONE POINT FIVE", "ONE_POINT_FIVE"
                            m_StopBits = StopBitsTypes.OnePointFive
                        Case Else
                            m_StopBits = StopBitsTypes.One
                    End Select
                    If OldVal <> m_StopBits Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                Me.ApplyConnProp(Of Integer)(m_NumberOfRetries, ps.NumberOfRetries)
                Me.ApplyConnProp(Of Integer)(m_NumberOfBadMessagesToOffline, ps.NumberOfBadMessagesToOffline)
                Me.ApplyConnProp(Of Double)(m_CheckToReturnToOnlineRate, ps.CheckToReturnToOnlineRate)
                ' Only CONTROLLOGIX and MICRO800 are recognised for the Logix processor. Other
                ' text keeps the current processor type and raises no flag.
                If Not String.IsNullOrEmpty(ps.ABLogixProcessorType) Then
                    Dim OldVal As ABlogixProcessorTypes = m_ABLogixProcessorType
                    Dim newVal As String = ps.ABLogixProcessorType.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "CONTROLLOGIX" : m_ABLogixProcessorType = ABlogixProcessorTypes.ControlLogix
                        Case "MICRO800" : m_ABLogixProcessorType = ABlogixProcessorTypes.Micro800
                    End Select
                    If OldVal <> m_ABLogixProcessorType Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Classic processor type: MICROLOGIX, PLC5 or SLC500. Any other text keeps the
                ' current value.
                If Not String.IsNullOrEmpty(ps.ABClassicProcessorType) Then
                    Dim OldVal As ABProcessorTypes = m_ABClassicProcessorType
                    Dim newVal As String = ps.ABClassicProcessorType.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "MICROLOGIX" : m_ABClassicProcessorType = ABProcessorTypes.MicroLogix
                        Case "PLC5" : m_ABClassicProcessorType = ABProcessorTypes.PLC5
                        Case "SLC500" : m_ABClassicProcessorType = ABProcessorTypes.SLC500
                    End Select
                    If OldVal <> m_ABClassicProcessorType Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Backplane, slot, simulate and gateway are passed to ApplyConnProp with their
                ' declared types: Integer for the two positions and Boolean for the two switches.
                Me.ApplyConnProp(Of Integer)(m_Backplane, ps.Backplane)
                Me.ApplyConnProp(Of Integer)(m_Slot, ps.Slot)
                Me.ApplyConnProp(Of Boolean)(m_Simulate, ps.Simulate)
                Me.ApplyConnProp(Of Boolean)(m_Gateway, ps.Gateway)
                ' The AB driver accepts 'CLG DH' with a space as well as CLG_DH. Unrecognised text
                ' keeps the current driver.
                If Not String.IsNullOrEmpty(ps.ABDriver) Then
                    Dim OldVal As ABDriverTypes = m_ABDriver
                    Dim newVal As String = ps.ABDriver.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "CSP" : m_ABDriver = ABDriverTypes.CSP
                        Case "EIP" : m_ABDriver = ABDriverTypes.EIP
                        Case "ENI" : m_ABDriver = ABDriverTypes.ENI
                        Case "CLG_DH", "CLG DH" : m_ABDriver = ABDriverTypes.CLG_DH
                    End Select
                    If OldVal <> m_ABDriver Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Timeouts and the two AB-specific TCP ports are separate fields from the general
                ' TCP port. Each is handed to ApplyConnProp as an Integer.
                Me.ApplyConnProp(Of Integer)(Me.m_TransactionTimeout, ps.TransactionTimeout)
                Me.ApplyConnProp(Of Integer)(Me.m_ConnectionTimeout, ps.ConnectionTimeout)
                Me.ApplyConnProp(Of Integer)(Me.m_AB_CSP_TCPPortNumber, ps.AB_CSP_TCPPortNumber)
                Me.ApplyConnProp(Of Integer)(Me.m_AB_EIP_TCPPortNumber, ps.AB_EIP_TCPPortNumber)
                ' This uses the same SerialTypes enum as the serial framing above but, unlike that
                ' block, defaults any unrecognised text to TCP. For example, 'modbus/tcp' sets
                ' TCP, which is flagged only if the previous type was something else.
                If Not String.IsNullOrEmpty(ps.ModbusEthernetType) Then
                    Dim OldVal As SerialTypes = m_ModbusEthernetType
                    Dim newVal As String = ps.ModbusEthernetType.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "RTU"
                            m_ModbusEthernetType = SerialTypes.RTU
                        Case "ASCII"
                            m_ModbusEthernetType = SerialTypes.ASCII
                        Case "TCP"
                            m_ModbusEthernetType = SerialTypes.TCP
                        Case "ENRON_RTU"
                            m_ModbusEthernetType = SerialTypes.ENRON_RTU
                        Case "ENRON_ASCII"
                            m_ModbusEthernetType = SerialTypes.ENRON_ASCII
                        Case "ENRON_TCP"
                            m_ModbusEthernetType = SerialTypes.ENRON_TCP
                        Case Else
                            m_ModbusEthernetType = SerialTypes.TCP
                    End Select
                    If OldVal <> m_ModbusEthernetType Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Siemens processor names are accepted with either an underscore or a space. For
                ' example, 's7 1200' upper-cases to 'S7 1200' and selects S7_1200. Other text
                ' keeps the current model.
                If Not String.IsNullOrEmpty(ps.SiemensProcessorType) Then
                    Dim OldVal As SiemensProcessorTypes = m_SiemensProcessorType
                    Dim newVal As String = ps.SiemensProcessorType.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "S7_200", "S7 200" : m_SiemensProcessorType = SiemensProcessorTypes.S7_200
                        Case "S7_300", "S7 300" : m_SiemensProcessorType = SiemensProcessorTypes.S7_300
                        Case "S7_400", "S7 400" : m_SiemensProcessorType = SiemensProcessorTypes.S7_400
                        Case "S7_1200", "S7 1200" : m_SiemensProcessorType = SiemensProcessorTypes.S7_1200
                        Case "S7_1500", "S7 1500" : m_SiemensProcessorType = SiemensProcessorTypes.S7_1500
                    End Select
                    If OldVal <> m_SiemensProcessorType Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                Me.ApplyConnProp(Of Integer)(Me.m_SiemensRack, ps.SiemensRack)
                Me.ApplyConnProp(Of Integer)(Me.m_SiemensSlot, ps.SiemensSlot)
                Me.ApplyConnProp(Of Integer)(Me.m_ChannelsPerDriverInterface, ps.ChannelsPerDriverInterface)
                Me.ApplyConnProp(Of Boolean)(Me.m_SSL, ps.SSL)
                ' The TLS version is handed to ApplyConnPropEnum with the target enum type instead
                ' of being matched in a local Select Case. The SNMP, Kafka output format, InfluxDB
                ' version and SparkplugB mode settings further down are handled the same way.
                Me.ApplyConnPropEnum(Of ClassOASProperties.TLSVersions)(Me.m_TLSVersion, ps.TLSVersion)
                ApplyConnProp(Me.m_UserName, ps.UserName)
                ApplyConnProp(Me.m_Password, ps.Password)
                ApplyConnProp(Me.m_LastWill, ps.LastWill)
                Me.ApplyConnProp(Of Double)(Me.m_KeepAliveTime, ps.KeepAliveTime)
                Me.ApplyConnProp(Of Double)(Me.m_ReconnectTime, ps.ReconnectTime)
                ' The Azure IoT device id goes through ApplyPubProp, the helper used for publish
                ' settings, even though it sits among connection settings.
                Me.ApplyPubProp(Me.m_AzureIoTDeviceID, ps.AzureIoTDeviceID)
                Me.ApplyConnProp(Of Boolean)(Me.m_RTSEnable, ps.RTSEnable)
                Me.ApplyConnProp(Of Integer)(Me.m_Timeout, ps.Timeout)
                Me.ApplyConnPropText(Me.m_OPCUAServer, ps.OPCUAServer)
                ApplyConnProp(Me.m_OPCUADomainNameSecurityOverride, ps.OPCUADomainNameSecurityOverride)
                Me.ApplyConnProp(Of Boolean)(Me.m_OPCUAUseSecurity, ps.OPCUAUseSecurity)
                Me.ApplyConnPropText(Me.m_ClientID, ps.ClientID)
                ApplyConnProp(Me.m_OPCUAUsername, ps.OPCUAUsername)
                ApplyConnProp(Me.m_OPCUAPassword, ps.OPCUAPassword)
                ' Modbus role: only MASTER or SLAVE change it. Other text keeps the current role.
                If Not String.IsNullOrEmpty(ps.ModbusType) Then
                    Dim OldVal As ModbusTypes = m_ModbusType
                    Dim newVal As String = ps.ModbusType.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "MASTER" : m_ModbusType = ModbusTypes.Master
                        Case "SLAVE" : m_ModbusType = ModbusTypes.Slave
                    End Select
                    If OldVal <> m_ModbusType Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' The slave device address is a Byte, so its type limits it to 0 through 255.
                Me.ApplyConnProp(Of Byte)(Me.m_ModbusSlaveDeviceAddress, ps.ModbusSlaveDeviceAddress)
                ' Siemens link type: PC, OP or PG. Unrecognised text keeps the current link type.
                If Not String.IsNullOrEmpty(ps.SiemensLinkType) Then
                    Dim OldVal As SiemensLinkTypes = m_SiemensLinkType
                    Dim newVal As String = ps.SiemensLinkType.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "PC" : m_SiemensLinkType = SiemensLinkTypes.PC
                        Case "OP" : m_SiemensLinkType = SiemensLinkTypes.OP
                        Case "PG" : m_SiemensLinkType = SiemensLinkTypes.PG
                    End Select
                    If OldVal <> m_SiemensLinkType Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' The UDI property list is replaced only when the set carries one; a missing list
                ' keeps the current properties. The copy, the swap and the comparison run under
                ' m_SyncLockForUDIDriverProperties, which serialises them with any other code that
                ' holds the same lock.
                If ps.UDIProperties IsNot Nothing Then
                    SyncLock m_SyncLockForUDIDriverProperties
                        Dim oldUDIDriverProperties As New List(Of ClassProperty)
                        Dim member As ClassProperty
                        Dim Counter As Integer
                        ' The old list is copied only while no connection change has been found
                        ' yet, because once the flag is True the comparison can no longer alter
                        ' it. Each copy keeps the name, type, value and input type, and passes
                        ' empty strings for the two middle constructor arguments.
                        If m_OneOfTheConnectionPropertiesHasChanged = False Then
                            If m_UDIDriverProperties IsNot Nothing Then
                                For Each member In m_UDIDriverProperties
                                    oldUDIDriverProperties.Add(New ClassProperty(member.PropName, "", "", member.PropType, member.PropValue, member.PropInputType))
                                Next
                            End If
                        End If
                        m_UDIDriverProperties = ps.UDIProperties
                        If m_OneOfTheConnectionPropertiesHasChanged = False Then
                            If m_UDIDriverProperties IsNot Nothing Then
                                ' The lists are compared position by position. A different count,
                                ' a different name at the same index, or a value whose string form
                                ' differs marks a change. Order matters: old [A=1, B=2] against
                                ' new [B=2, A=1] is flagged, while an identical [A=1, B=2] is not.
                                ' An exception during the loop, such as a value CStr cannot
                                ' convert, is also treated as a change.
                                If m_UDIDriverProperties.Count <> oldUDIDriverProperties.Count Then
                                    m_OneOfTheConnectionPropertiesHasChanged = True
                                Else
                                    Try
                                        For Counter = 0 To m_UDIDriverProperties.Count - 1
                                            Dim property1 As ClassProperty = m_UDIDriverProperties(Counter)
                                            Dim property2 As ClassProperty = oldUDIDriverProperties(Counter)
                                            If property1.PropName <> property2.PropName Then
                                                m_OneOfTheConnectionPropertiesHasChanged = True
                                            ElseIf CStr(property1.PropValue) <> CStr(property2.PropValue) Then
                                                m_OneOfTheConnectionPropertiesHasChanged = True
                                            End If
                                        Next
                                    Catch
                                        m_OneOfTheConnectionPropertiesHasChanged = True
                                    End Try
                                End If
                            Else
                                If oldUDIDriverProperties.Count > 0 Then
                                    m_OneOfTheConnectionPropertiesHasChanged = True
                                End If
                            End If
                        End If
                    End SyncLock
                End If
                ApplyConnProp(Me.m_UDIMachineName, ps.UDIMachineName)
                Me.ApplyConnProp(Of Double)(Me.m_MQTTBufferTimeout, ps.MQTTBufferTimeout)
                Me.ApplyConnProp(Of Integer)(Me.m_MQTTMaxBufferMessages, ps.MQTTMaxBufferMessages)
                Me.ApplyConnProp(Of Double)(Me.m_ModbusDelayBetweenPackets, ps.ModbusDelayBetweenPackets)
                Me.ApplyConnPropText(Me.m_OPCUAEndPoint, ps.OPCUAEndPoint)
                Me.ApplyConnProp(Of Boolean)(Me.m_AllowInvalidCertificate, ps.AllowInvalidCertificate)
                Me.ApplyConnProp(Of Boolean)(Me.m_MTConnect_Enable, ps.MTConnect_Enable)
                ' This flag is assigned directly rather than through a helper, so nothing here
                ' reacts to it changing.
                Me.m_MTConnect_AddTagsAutomatically = ps.MTConnect_AddTagsAutomatically
                ApplyConnProp(Me.m_MTConnect_LiveDataUrl, ps.MTConnect_LiveDataUrl)
                Me.ApplyConnProp(Of Double)(Me.m_Interval, ps.Interval)
                ApplyConnProp(Me.m_BACnet_LocalAddress, ps.BACnet_LocalAddress)
                Me.ApplyConnProp(Of Integer)(Me.m_BACnet_LocalPort, ps.BACnet_LocalPort)
                Me.ApplyConnProp(Of Boolean)(Me.m_BACnet_UseBBMD, ps.BACnet_UseBBMD)
                ApplyConnProp(Me.m_BACnet_BBMDAddress, ps.BACnet_BBMDAddress)
                Me.ApplyConnProp(Of Integer)(Me.m_BACnet_BBMDTimeToLive, ps.BACnet_BBMDTimeToLive)
                Me.ApplyConnProp(Of Integer)(Me.m_BACnet_DiscoveryCacheLifetime, ps.BACnet_DiscoveryCacheLifetime)
                Me.ApplyConnProp(Of Boolean)(Me.m_BACnet_EnableCOV, ps.BACnet_EnableCOV)
                Me.ApplyConnProp(Of Integer)(Me.m_BACnet_COVLifetime, ps.BACnet_COVLifetime)
                Me.ApplyConnProp(Of Integer)(Me.m_BACnet_MaxObjectsPerRead, ps.BACnet_MaxObjectsPerRead)
                Me.ApplyConnProp(Of Integer)(Me.m_MQTTPort, ps.MQTTPort)
                ' The OPC UA watchdog, session and reconnect values are assigned directly, unlike
                ' the watchdog cycle time between them.
                Me.m_OPCUAWatchdogTimeout = ps.OPCUAWatchdogTimeout
                Me.m_OPCUASessionTimeout = ps.OPCUASessionTimeout
                Me.ApplyConnProp(Of Double)(Me.m_OPCUAWatchdogCycleTime, ps.OPCUAWatchdogCycleTime)
                Me.m_OPCUAReconnectDelay = ps.OPCUAReconnectDelay
                Me.m_OPCUAReconnectTimeout = ps.OPCUAReconnectTimeout
                Me.ApplyConnProp(Of Boolean)(Me.m_EnableSingleWrite, ps.EnableSingleWrite)
                ApplyConnPropText(Me.m_SerialPortName, ps.SerialPortName)
                Me.ApplyConnProp(Of Boolean)(Me.m_EnableFailover, ps.EnableFailover)
                ' Which failover serial field goes through ApplyConnProp depends on the operating
                ' system. On Windows it is the port number, with the name copied directly.
                ' Elsewhere it is the port name, with the number copied directly.
                If OASSystem.WinOS = True Then
                    Me.ApplyConnProp(Of Integer)(Me.m_Failover_SerialPortNumber, ps.Failover_SerialPortNumber)
                    Me.m_Failover_SerialPortName = ps.Failover_SerialPortName
                Else
                    Me.m_Failover_SerialPortNumber = ps.Failover_SerialPortNumber
                    ApplyConnProp(Me.m_Failover_SerialPortName, ps.Failover_SerialPortName)
                End If
                ' Failover baud rate uses the same BAUDRATE_ names as the primary rate.
                ' Unrecognised text keeps the current failover rate.
                If Not String.IsNullOrEmpty(ps.Failover_BaudRate) Then
                    Dim OldVal As BaudRateTypes = m_Failover_BaudRate
                    Dim newVal As String = ps.Failover_BaudRate.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "BAUDRATE_110" : m_Failover_BaudRate = BaudRateTypes.BaudRate_110
                        Case "BAUDRATE_300" : m_Failover_BaudRate = BaudRateTypes.BaudRate_300
                        Case "BAUDRATE_600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_600
                        Case "BAUDRATE_1200" : m_Failover_BaudRate = BaudRateTypes.BaudRate_1200
                        Case "BAUDRATE_2400" : m_Failover_BaudRate = BaudRateTypes.BaudRate_2400
                        Case "BAUDRATE_4800" : m_Failover_BaudRate = BaudRateTypes.BaudRate_4800
                        Case "BAUDRATE_9600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_9600
                        Case "BAUDRATE_14400" : m_Failover_BaudRate = BaudRateTypes.BaudRate_14400
                        Case "BAUDRATE_19200" : m_Failover_BaudRate = BaudRateTypes.BaudRate_19200
                        Case "BAUDRATE_28800" : m_Failover_BaudRate = BaudRateTypes.BaudRate_28800
                        Case "BAUDRATE_38400" : m_Failover_BaudRate = BaudRateTypes.BaudRate_38400
                        Case "BAUDRATE_56000" : m_Failover_BaudRate = BaudRateTypes.BaudRate_56000
                        Case "BAUDRATE_57600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_57600
                        Case "BAUDRATE_115200" : m_Failover_BaudRate = BaudRateTypes.BaudRate_115200
                        Case "BAUDRATE_128000" : m_Failover_BaudRate = BaudRateTypes.BaudRate_128000
                        Case "BAUDRATE_153600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_153600
                        Case "BAUDRATE_230400" : m_Failover_BaudRate = BaudRateTypes.BaudRate_230400
                        Case "BAUDRATE_256000" : m_Failover_BaudRate = BaudRateTypes.BaudRate_256000
                        Case "BAUDRATE_460800" : m_Failover_BaudRate = BaudRateTypes.BaudRate_460800
                        Case "BAUDRATE_921600" : m_Failover_BaudRate = BaudRateTypes.BaudRate_921600
                    End Select
                    If OldVal <> m_Failover_BaudRate Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' Failover parity, data bits and stop bits use the same spellings and fallbacks as
                ' their primary counterparts: None, DataBits_8 and One respectively. Each change
                ' is flagged as a connection change.
                If Not String.IsNullOrEmpty(ps.Failover_Parity) Then
                    Dim OldVal As ParityTypes = m_Failover_Parity
                    Dim newVal As String = ps.Failover_Parity.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "NONE" : m_Failover_Parity = ParityTypes.None
                        Case "ODD" : m_Failover_Parity = ParityTypes.Odd
                        Case "EVEN" : m_Failover_Parity = ParityTypes.Even
                        Case "MARK" : m_Failover_Parity = ParityTypes.Mark
                        Case "SPACE" : m_Failover_Parity = ParityTypes.Space
                        Case Else : m_Failover_Parity = ParityTypes.None
                    End Select
                    If OldVal <> m_Failover_Parity Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                If Not String.IsNullOrEmpty(ps.Failover_DataBits) Then
                    Dim OldVal As DataBitsTypes = m_Failover_DataBits
                    Dim NewVal As String = ps.Failover_DataBits.ToUpper
                    NewVal = NewVal.ToUpper
                    Select Case NewVal
                        Case "DATABITS_7" : m_Failover_DataBits = DataBitsTypes.DataBits_7
                        Case "DATABITS_8" : m_Failover_DataBits = DataBitsTypes.DataBits_8
                        Case Else : m_Failover_DataBits = DataBitsTypes.DataBits_8
                    End Select
                    If OldVal <> m_Failover_DataBits Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                If Not String.IsNullOrEmpty(ps.Failover_StopBits) Then
                    Dim OldVal As StopBitsTypes = m_Failover_StopBits
                    Dim newVal As String = ps.Failover_StopBits.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "NONE" : m_Failover_StopBits = StopBitsTypes.None
                        Case "ONE" : m_Failover_StopBits = StopBitsTypes.One
                        Case "TWO" : m_Failover_StopBits = StopBitsTypes.Two
                        Case "ONEPOINTFIVE", "ONE POINT FIVE", "ONE_POINT_FIVE" : m_Failover_StopBits = StopBitsTypes.OnePointFive
                        Case Else : m_Failover_StopBits = StopBitsTypes.One
                    End Select
                    If OldVal <> m_Failover_StopBits Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' The remaining failover connection values mirror the primary ones field by field
                ' and go through the same helpers.
                Me.ApplyConnProp(Of Boolean)(Me.m_Failover_RTSEnable, ps.Failover_RTSEnable)
                Me.ApplyConnPropText(Me.m_Failover_IPAddress, ps.Failover_IPAddress)
                Me.ApplyConnProp(Of Integer)(Me.m_Failover_TCPPortNumber, ps.Failover_TCPPortNumber)
                Me.ApplyConnProp(Of Integer)(Me.m_Failover_MQTTPort, ps.Failover_MQTTPort)
                Me.ApplyConnProp(Of Integer)(Me.m_Failover_AB_CSP_TCPPortNumber, ps.Failover_AB_CSP_TCPPortNumber)
                Me.ApplyConnProp(Of Integer)(Me.m_Failover_AB_EIP_TCPPortNumber, ps.Failover_AB_EIP_TCPPortNumber)
                Me.ApplyConnProp(Of Integer)(Me.m_Failover_Backplane, ps.Failover_Backplane)
                Me.ApplyConnProp(Of Integer)(Me.m_Failover_Slot, ps.Failover_Slot)
                Me.ApplyConnProp(Of Integer)(Me.m_Failover_SiemensRack, ps.Failover_SiemensRack)
                Me.ApplyConnProp(Of Integer)(Me.m_Failover_SiemensSlot, ps.Failover_SiemensSlot)
                Me.ApplyConnPropText(Me.m_Failover_OPCUAServer, ps.Failover_OPCUAServer)
                Me.ApplyConnPropText(Me.m_Failover_OPCUAEndPoint, ps.Failover_OPCUAEndPoint)
                ApplyConnProp(Me.m_Failover_OPCUAUsername, ps.Failover_OPCUAUsername)
                ApplyConnProp(Me.m_Failover_OPCUAPassword, ps.Failover_OPCUAPassword)
                Me.ApplyConnProp(Of Boolean)(Me.m_Failover_OPCUAUseSecurity, ps.Failover_OPCUAUseSecurity)
                ApplyConnProp(Me.m_Failover_MTConnect_LiveDataUrl, ps.Failover_MTConnect_LiveDataUrl)
                ApplyConnProp(Me.m_Failover_UserName, ps.Failover_UserName)
                ApplyConnProp(Me.m_Failover_Password, ps.Failover_Password)
                Me.ApplyConnProp(Of Integer)(Me.m_OPCUADefaultNamespaceIndex, ps.OPCUADefaultNamespaceIndex)
                Me.ApplyConnProp(Of Boolean)(Me.m_EnableStoreAndForward, ps.EnableStoreAndForward)
                Me.ApplyConnProp(Of Boolean)(Me.m_WriteLatestValueOnly, ps.WriteLatestValueOnly)
                Me.ApplyConnProp(Of Boolean)(Me.m_ReadAfterWrite, ps.ReadAfterWrite)
                Me.ApplyConnProp(Of Boolean)(Me.m_SingleWrite, ps.SingleWrite)
                ' OV-2037 change tracking for Tags_To_Publish follows.
                Me.ApplyPubProp(Me.m_Publish_Selected_Tags, ps.Publish_Selected_Tags)
                ' OV-2037
                Dim mergedTagsString As String = ""
                ' Tags_To_Publish is a flat array of alternating tag names and aliases. Joining it
                ' with a NUL separator gives one string, which is compared ordinally with the last
                ' applied string, so the pairs are rebuilt only when the content changes. The
                ' separator keeps ['ab','c'] and ['a','bc'] distinct. A missing array joins to an
                ' empty string, which equals the stored value when nothing has been applied
                ' before.
                If ps.Tags_To_Publish IsNot Nothing Then mergedTagsString = String.Join(vbNullChar, ps.Tags_To_Publish)

                If Not String.Equals(mergedTagsString, If(m_LastAppliedTagsToPublish, ""), StringComparison.Ordinal) Then
                    m_LastAppliedTagsToPublish = mergedTagsString

                    ' Pairs are built only from two or more entries. With five entries, for
                    ' example, indexes 0-1 and 2-3 become two pairs and index 4 is ignored.
                    If ps.Tags_To_Publish IsNot Nothing AndAlso ps.Tags_To_Publish.Length >= 2 Then
                        Dim CountOfTagsWithAlias As Integer
                        CountOfTagsWithAlias = ps.Tags_To_Publish.Length \ 2 'Divide by 2 to drop off any remainder.
                        ReDim m_Tags_To_Publish(CountOfTagsWithAlias - 1)

                        For i As Integer = 0 To CountOfTagsWithAlias - 1
                            ' Entry i*2 is the tag name and entry i*2+1 is its alias, so pair 1
                            ' reads indexes 2 and 3.
                            m_Tags_To_Publish(i) = New ClassTagNamesWithAlias(ps.Tags_To_Publish(i * 2), ps.Tags_To_Publish(i * 2 + 1))
                        Next i
                    Else
                        ' With fewer than two entries the array gets an upper bound of -1, so it
                        ' is empty with length 0 rather than Nothing.
                        ReDim m_Tags_To_Publish(-1)
                    End If

                    ' Any content change to the list, including one that empties it, marks the
                    ' publish settings as changed.
                    m_OneOfPublishPropertiesHasChanged = True
                End If
                ' The publish tag id is always overwritten; only a different value raises the
                ' publish-change flag.
                Dim OldTagId As String
                OldTagId = Me.m_Publish_Tag_Id
                Me.m_Publish_Tag_Id = ps.Publish_Tag_Id
                If OldTagId <> m_Publish_Tag_Id Then
                    m_OneOfPublishPropertiesHasChanged = True
                End If
                ' Several ids are given with a '|' separator. 'Temp|Press' sets
                ' m_Multiple_Publish_Tag_Ids and refills m_ListOfPublish_Tag_Ids with 'Temp' and
                ' 'Press'. The flag is cleared first on every call, but the list is refilled only
                ' when a '|' is present; without one it keeps its earlier contents and the flag
                ' reads False. VB string comparison treats Nothing as equal to an empty string, so
                ' a missing id skips the Contains call.
                m_Multiple_Publish_Tag_Ids = False
                If m_Publish_Tag_Id <> "" Then
                    If m_Publish_Tag_Id.Contains("|") Then
                        m_Multiple_Publish_Tag_Ids = True
                        Dim tmpArr As String() = m_Publish_Tag_Id.Split("|"c)
                        m_ListOfPublish_Tag_Ids.Clear()
                        m_ListOfPublish_Tag_Ids.AddRange(tmpArr)
                    End If
                End If
                Me.ApplyPubProp(Me.m_Publish_Value_Id, ps.Publish_Value_Id)
                Me.ApplyPubProp(Me.m_Publish_Include_Quality, ps.Publish_Include_Quality)
                Me.ApplyPubProp(Me.m_Publish_Quality_Id, ps.Publish_Quality_Id)
                Me.ApplyPubProp(Me.m_Publish_Include_Timestamp, ps.Publish_Include_Timestamp)
                Me.ApplyPubProp(Me.m_Publish_Timestamp_Id, ps.Publish_Timestamp_Id)
                Me.ApplyPubProp(Me.m_Publish_Timestamp_Format, ps.Publish_Timestamp_Format)
                ' A True result from ApplyPubProp for the interval clears the last-publish
                ' timestamp state and the published-once marker.
                If Me.ApplyPubProp(Me.m_Publish_Interval, ps.Publish_Interval) = True Then
                    Me.m_LastPublishDateTimeIsSet = False
                    m_ValuesPublishedOnce = False
                End If
                Me.ApplyPubProp(Me.m_Publish_Latest_Value_Only, ps.Publish_Latest_Value_Only)
                Me.ApplyPubProp(Me.m_Publish_Boolean_As_Number, ps.Publish_Boolean_As_Number)
                Me.ApplyPubProp(Me.m_Publish_All_Tags_As_One_Topic, ps.Publish_All_Tags_As_One_Topic)
                Me.ApplyPubProp(Me.m_Publish_Topic_ID, ps.Publish_Topic_ID)
                Me.ApplyPubProp(Me.m_Include_All_Tags_Each_Publish, ps.Include_All_Tags_Each_Publish)
                ' The timestamp type accepts the display form with spaces as well as both
                ' underscore forms. For example, 'Unix ms', 'UNIX_X_MS' and 'unix_ms' all select
                ' Unix_x_ms. Unrecognised text keeps the current type.
                If Not String.IsNullOrEmpty(ps.Publish_Timestamp_Type) Then
                    Dim OldVal As ClassOASProperties.TimestampTypes = m_Publish_Timestamp_Type
                    Dim newVal As String = ps.Publish_Timestamp_Type.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "CUSTOM" : m_Publish_Timestamp_Type = ClassOASProperties.TimestampTypes.Custom
                        Case "ISO 8601", "ISO_X_8601", "ISO_8601" : m_Publish_Timestamp_Type = ClassOASProperties.TimestampTypes.ISO_x_8601
                        Case "TICKS" : m_Publish_Timestamp_Type = ClassOASProperties.TimestampTypes.Ticks
                        Case "UNIX" : m_Publish_Timestamp_Type = ClassOASProperties.TimestampTypes.Unix
                        Case "UNIX MS", "UNIX_X_MS", "UNIX_MS" : m_Publish_Timestamp_Type = ClassOASProperties.TimestampTypes.Unix_x_ms
                    End Select
                    If OldVal <> m_Publish_Timestamp_Type Then
                        m_OneOfPublishPropertiesHasChanged = True
                    End If
                End If
                ' Publish type accepts the spaced, the _X_ and the plain-underscore spellings. A
                ' real change flags the publish settings and also clears the last-publish state
                ' and the published-once marker, the same reset an interval change causes.
                If Not String.IsNullOrEmpty(ps.Publish_Type) Then
                    Dim OldVal As ClassOASProperties.PublishTypes = m_Publish_Type
                    Dim newVal As String = ps.Publish_Type.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "CONTINUOUS"
                            m_Publish_Type = ClassOASProperties.PublishTypes.Continuous
                        Case "EVENT_X_DRIVEN", "EVENT DRIVEN", "EVENT_DRIVEN"
                            m_Publish_Type = ClassOASProperties.PublishTypes.Event_x_Driven
                        Case "SPECIFIC TIME OF DAY", "SPECIFIC_X_TIME_X_OF_X_DAY", "SPECIFIC_TIME_OF_DAY"
                            m_Publish_Type = ClassOASProperties.PublishTypes.Specific_x_Time_x_of_x_Day
                    End Select
                    If OldVal <> m_Publish_Type Then
                        m_OneOfPublishPropertiesHasChanged = True
                        Me.m_LastPublishDateTimeIsSet = False
                        m_ValuesPublishedOnce = False
                    End If
                End If
                Me.ApplyPubProp(Me.m_Publish_Trigger_Tag, ps.Publish_Trigger_Tag)
                ' The digital trigger direction accepts the same three spelling styles. BOTH,
                ' FALSE TO TRUE and TRUE TO FALSE are recognised, and other text keeps the current
                ' direction.
                If Not String.IsNullOrEmpty(ps.Publish_Digital_Trigger_Type) Then
                    Dim OldVal As ClassOASProperties.EventPublishTypes = m_Publish_Digital_Trigger_Type
                    Dim newVal As String = ps.Publish_Digital_Trigger_Type.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "BOTH"
                            m_Publish_Digital_Trigger_Type = ClassOASProperties.EventPublishTypes.Both
                        Case "FALSE_X_TO_X_TRUE", "FALSE TO TRUE", "FALSE_TO_TRUE"
                            m_Publish_Digital_Trigger_Type = ClassOASProperties.EventPublishTypes.False_x_to_x_True
                        Case "TRUE_X_TO_X_FALSE", "TRUE TO FALSE", "TRUE_TO_FALSE"
                            m_Publish_Digital_Trigger_Type = ClassOASProperties.EventPublishTypes.True_x_to_x_False
                    End Select
                    If OldVal <> m_Publish_Digital_Trigger_Type Then
                        m_OneOfPublishPropertiesHasChanged = True
                    End If
                End If
                ' Adding the incoming TimeSpan to midnight on 1 January 1970 and taking TimeOfDay
                ' folds it into a single day. 25:30 becomes 01:30, and -01:00 becomes 23:00 of the
                ' day before. A changed time also resets m_LastDayExecuted to 0.
                Dim OldTimeOfDay As TimeSpan = m_Publish_Time_of_Day
                Dim PublishTimeOfDayDate As Date = New DateTime(1970, 1, 1, 0, 0, 0) + ps.Publish_Time_of_Day
                m_Publish_Time_of_Day = PublishTimeOfDayDate.TimeOfDay
                If OldTimeOfDay <> m_Publish_Time_of_Day Then
                    m_OneOfPublishPropertiesHasChanged = True
                    m_LastDayExecuted = 0
                End If
                ' These three OPC UA timeouts are assigned directly, unlike the keep-alive,
                ' lifetime, notification and priority values after them. The notification limit is
                ' a UInt32 and the priority a Byte (0 to 255).
                Me.m_OPCUAOperationTimeout = ps.OPCUAOperationTimeout
                Me.m_OPCUAPublishTimeout = ps.OPCUAPublishTimeout
                Me.m_OPCUASecureChannelTimeout = ps.OPCUASecureChannelTimeout
                Me.ApplyConnProp(Of Double)(Me.m_OPCUAMaxKeepAliveTime, ps.OPCUAMaxKeepAliveTime)
                Me.ApplyConnProp(Of Double)(Me.m_OPCUALifeTime, ps.OPCUALifetime)
                Me.ApplyConnProp(Of UInt32)(Me.m_OPCUAMaxNotificationsPerPublish, ps.OPCUAMaxNotificationsPerPublish)
                Me.ApplyConnProp(Of Byte)(Me.m_OPCUAPriority, ps.OPCUAPriority)

                ' All Kafka connection settings go through ApplyConnProp. Where no generic
                ' argument is written, it is inferred from the field passed.
                ApplyConnProp(m_Kafka_BootstrapServers, ps.Kafka_BootstrapServers)
                Me.ApplyConnProp(m_Kafka_SecurityProtocol, ps.Kafka_SecurityProtocol)
                Me.ApplyConnProp(m_Kafka_SaslMechanism, ps.Kafka_SaslMechanism)
                ApplyConnProp(m_Kafka_SaslUsername, ps.Kafka_SaslUsername)
                ApplyConnProp(m_Kafka_SaslPassword, ps.Kafka_SaslPassword)
                ApplyConnProp(m_Kafka_SslCaLocation, ps.Kafka_SslCaLocation)
                ApplyConnProp(m_Kafka_SslCaPem, ps.Kafka_SslCaPem)
                Me.ApplyConnProp(m_Kafka_Acks, ps.Kafka_Acks)
                Me.ApplyConnProp(m_Kafka_BatchNumMessages, ps.Kafka_BatchNumMessages)
                Me.ApplyConnProp(m_Kafka_BatchSize, ps.Kafka_BatchSize)
                ApplyConnProp(m_Kafka_ClientId, ps.Kafka_ClientId)
                Me.ApplyConnProp(m_Kafka_CompressionType, ps.Kafka_CompressionType)
                Me.ApplyConnProp(m_Kafka_LingerMs, ps.Kafka_LingerMs)
                Me.ApplyConnProp(m_Kafka_MaxInFlight, ps.Kafka_MaxInFlight)
                Me.ApplyConnProp(m_Kafka_MessageMaxBytes, ps.Kafka_MessageMaxBytes)
                Me.ApplyConnProp(m_Kafka_MessageTimeoutMs, ps.Kafka_MessageTimeoutMs)
                Me.ApplyConnProp(m_Kafka_QueueBufferingMaxKbytes, ps.Kafka_QueueBufferingMaxKbytes)
                Me.ApplyConnProp(m_Kafka_QueueBufferingMaxMessages, ps.Kafka_QueueBufferingMaxMessages)
                Me.ApplyConnProp(m_Kafka_RequestTimeoutMs, ps.Kafka_RequestTimeoutMs)
                Me.ApplyConnProp(m_Kafka_SocketConnectionSetupTimeoutMs, ps.Kafka_SocketConnectionSetupTimeoutMs)
                Me.ApplyConnProp(m_Kafka_SocketKeepaliveEnable, ps.Kafka_SocketKeepaliveEnable)
                Me.ApplyConnProp(m_Kafka_SocketTimeoutMs, ps.Kafka_SocketTimeoutMs)
                ApplyConnProp(m_Kafka_SslCertificateLocation, ps.Kafka_SslCertificateLocation)
                ApplyConnProp(m_Kafka_SslCertificatePem, ps.Kafka_SslCertificatePem)
                ApplyConnProp(m_Kafka_SslKeyLocation, ps.Kafka_SslKeyLocation)
                ApplyConnProp(m_Kafka_SslKeyPassword, ps.Kafka_SslKeyPassword)
                ApplyConnProp(m_Kafka_SslKeyPem, ps.Kafka_SslKeyPem)
                ApplyConnProp(m_Kafka_SslKeystoreLocation, ps.Kafka_SslKeystoreLocation)
                ApplyConnProp(m_Kafka_SslKeystorePassword, ps.Kafka_SslKeystorePassword)
                Me.ApplyConnProp(m_Kafka_TransactionTimeoutMs, ps.Kafka_TransactionTimeoutMs)

                ' The failover Kafka settings cover only the bootstrap servers, SASL and SSL
                ' fields. The producer tuning values above, such as acks, batching and timeouts,
                ' have no failover counterpart here.
                ApplyConnProp(m_Kafka_Failover_BootstrapServers, ps.Kafka_Failover_BootstrapServers)
                Me.ApplyConnProp(m_Kafka_Failover_SecurityProtocol, ps.Kafka_Failover_SecurityProtocol)
                Me.ApplyConnProp(m_Kafka_Failover_SaslMechanism, ps.Kafka_Failover_SaslMechanism)
                ApplyConnProp(m_Kafka_Failover_SaslUsername, ps.Kafka_Failover_SaslUsername)
                ApplyConnProp(m_Kafka_Failover_SaslPassword, ps.Kafka_Failover_SaslPassword)
                ApplyConnProp(m_Kafka_Failover_SslCaLocation, ps.Kafka_Failover_SslCaLocation)
                ApplyConnProp(m_Kafka_Failover_SslCaPem, ps.Kafka_Failover_SslCaPem)
                ApplyConnProp(m_Kafka_Failover_SslCertificateLocation, ps.Kafka_Failover_SslCertificateLocation)
                ApplyConnProp(m_Kafka_Failover_SslCertificatePem, ps.Kafka_Failover_SslCertificatePem)
                ApplyConnProp(m_Kafka_Failover_SslKeyLocation, ps.Kafka_Failover_SslKeyLocation)
                ApplyConnProp(m_Kafka_Failover_SslKeyPassword, ps.Kafka_Failover_SslKeyPassword)
                ApplyConnProp(m_Kafka_Failover_SslKeyPem, ps.Kafka_Failover_SslKeyPem)
                ApplyConnProp(m_Kafka_Failover_SslKeystoreLocation, ps.Kafka_Failover_SslKeystoreLocation)
                ApplyConnProp(m_Kafka_Failover_SslKeystorePassword, ps.Kafka_Failover_SslKeystorePassword)
                ' Topic creation, replication factor and partition count apply to the interface as
                ' a whole rather than to the failover connection, despite their position.
                Me.ApplyConnProp(m_Kafka_AutomaticallyCreateTopics, ps.Kafka_AutomaticallyCreateTopics)
                Me.ApplyConnProp(m_Kafka_ReplicationFactor, ps.Kafka_ReplicationFactor)
                Me.ApplyConnProp(m_Kafka_NumberPartitions, ps.Kafka_NumberPartitions)

                ' Snowflake settings are compared as a whole. SnowflakeConfigSignature is taken
                ' before and after they are copied, and a difference marks a connection change
                ' only while the driver is Snowflake. Editing them on another driver type
                ' therefore does not raise the connection flag.
                Dim previousSnowflakeSignature As String = SnowflakeConfigSignature()

                If Not String.IsNullOrEmpty(ps.Snowflake_TransportType) Then
                    Try
                        ' The text is normalised before a case-insensitive Enum.Parse: '-' becomes
                        ' '_y_' and ' ' becomes '_x_', so 'rest api' parses as REST_x_API. Text
                        ' that still fails to parse falls back to REST_x_API rather than keeping
                        ' the previous value.
                        m_Snowflake_TransportType = DirectCast([Enum].Parse(GetType(ClassOASProperties.SnowflakeTransportTypes), ps.Snowflake_TransportType.Replace("-", "_y_").Replace(" ", "_x_"), True), ClassOASProperties.SnowflakeTransportTypes)
                    Catch
                        m_Snowflake_TransportType = ClassOASProperties.SnowflakeTransportTypes.REST_x_API
                    End Try
                End If
                ' Plain Snowflake fields are assigned directly, including empty values. Unlike the
                ' enum fields, they do not keep their previous value when the set carries nothing.
                m_Snowflake_AccountIdentifier = ps.Snowflake_AccountIdentifier
                m_Snowflake_AccountHostOverride = ps.Snowflake_AccountHostOverride
                m_Snowflake_User = ps.Snowflake_User
                If Not String.IsNullOrEmpty(ps.Snowflake_AuthType) Then
                    Try
                        ' Same normalisation as the transport type. A failed parse selects
                        ' Key_x_Pair_x_JWT.
                        m_Snowflake_AuthType = DirectCast([Enum].Parse(GetType(ClassOASProperties.SnowflakeAuthTypes), ps.Snowflake_AuthType.Replace("-", "_y_").Replace(" ", "_x_"), True), ClassOASProperties.SnowflakeAuthTypes)
                    Catch
                        m_Snowflake_AuthType = ClassOASProperties.SnowflakeAuthTypes.Key_x_Pair_x_JWT
                    End Try
                End If
                m_Snowflake_PrivateKeyPem = ps.Snowflake_PrivateKeyPem
                m_Snowflake_PrivateKeyPath = ps.Snowflake_PrivateKeyPath
                m_Snowflake_PrivateKeyPassphrase = ps.Snowflake_PrivateKeyPassphrase
                m_Snowflake_ProgrammaticAccessToken = ps.Snowflake_ProgrammaticAccessToken
                m_Snowflake_IngestHostOverride = ps.Snowflake_IngestHostOverride
                m_Snowflake_Database = ps.Snowflake_Database
                m_Snowflake_SchemaName = ps.Snowflake_SchemaName
                m_Snowflake_Table = ps.Snowflake_Table
                m_Snowflake_Pipe = ps.Snowflake_Pipe
                m_Snowflake_ChannelName = ps.Snowflake_ChannelName
                m_Snowflake_CreateTableIfMissing = ps.Snowflake_CreateTableIfMissing
                m_Snowflake_FailOnUncommittedRows = ps.Snowflake_FailOnUncommittedRows
                m_Snowflake_ColumnMap = ps.Snowflake_ColumnMap
                m_Snowflake_MaxRequestBytes = ps.Snowflake_MaxRequestBytes
                m_Snowflake_MaxLatencyMs = ps.Snowflake_MaxLatencyMs
                If Not String.IsNullOrEmpty(ps.Snowflake_Compression) Then
                    Try
                        ' Same normalisation; a failed parse selects Gzip.
                        m_Snowflake_Compression = DirectCast([Enum].Parse(GetType(ClassOASProperties.SnowflakeCompressionTypes), ps.Snowflake_Compression.Replace("-", "_y_").Replace(" ", "_x_"), True), ClassOASProperties.SnowflakeCompressionTypes)
                    Catch
                        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Gzip
                    End Try
                End If
                m_Snowflake_RequestTimeoutMs = ps.Snowflake_RequestTimeoutMs
                m_Snowflake_MaxRetries = ps.Snowflake_MaxRetries
                m_Snowflake_RetryBackoffMs = ps.Snowflake_RetryBackoffMs
                m_Snowflake_EnableValidation = ps.Snowflake_EnableValidation
                m_Snowflake_ValidationInterval = ps.Snowflake_ValidationInterval
                If Not String.IsNullOrEmpty(ps.Snowflake_ValidationErrorAction) Then
                    Try
                        ' 'raise system error' normalises to Raise_x_System_x_Error, which is also
                        ' the value used when parsing fails.
                        m_Snowflake_ValidationErrorAction = DirectCast([Enum].Parse(GetType(ClassOASProperties.SnowflakeValidationErrorActions), ps.Snowflake_ValidationErrorAction.Replace("-", "_y_").Replace(" ", "_x_"), True), ClassOASProperties.SnowflakeValidationErrorActions)
                    Catch
                        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Raise_x_System_x_Error
                    End Try
                End If
                ' Validation outputs come in value and tag pairs, each copied as given. They are
                ' all read by SnowflakeConfigSignature only if that method includes them.
                m_Snowflake_Validation_RowsInserted = ps.Snowflake_Validation_RowsInserted
                m_Snowflake_Validation_RowsInsertedTag = ps.Snowflake_Validation_RowsInsertedTag
                m_Snowflake_Validation_RowsErrorCount = ps.Snowflake_Validation_RowsErrorCount
                m_Snowflake_Validation_RowsErrorCountTag = ps.Snowflake_Validation_RowsErrorCountTag
                m_Snowflake_Validation_LastErrorMessage = ps.Snowflake_Validation_LastErrorMessage
                m_Snowflake_Validation_LastErrorMessageTag = ps.Snowflake_Validation_LastErrorMessageTag
                m_Snowflake_Validation_LatencyMs = ps.Snowflake_Validation_LatencyMs
                m_Snowflake_Validation_LatencyMsTag = ps.Snowflake_Validation_LatencyMsTag
                m_Snowflake_Validation_LastCommittedOffset = ps.Snowflake_Validation_LastCommittedOffset
                m_Snowflake_Validation_LastCommittedOffsetTag = ps.Snowflake_Validation_LastCommittedOffsetTag
                m_Snowflake_Failover_AccountIdentifier = ps.Snowflake_Failover_AccountIdentifier
                m_Snowflake_Failover_AccountHostOverride = ps.Snowflake_Failover_AccountHostOverride
                m_Snowflake_Failover_User = ps.Snowflake_Failover_User
                m_Snowflake_Failover_PrivateKeyPem = ps.Snowflake_Failover_PrivateKeyPem
                m_Snowflake_Failover_PrivateKeyPath = ps.Snowflake_Failover_PrivateKeyPath
                m_Snowflake_Failover_PrivateKeyPassphrase = ps.Snowflake_Failover_PrivateKeyPassphrase
                m_Snowflake_Failover_ProgrammaticAccessToken = ps.Snowflake_Failover_ProgrammaticAccessToken
                m_Snowflake_Failover_Database = ps.Snowflake_Failover_Database
                m_Snowflake_Failover_SchemaName = ps.Snowflake_Failover_SchemaName
                m_Snowflake_Failover_Table = ps.Snowflake_Failover_Table
                m_Snowflake_Failover_Pipe = ps.Snowflake_Failover_Pipe
                ' m_Driver here is the value parsed at the start of this call. A set that switches
                ' the interface to Snowflake is therefore checked against the new type.
                If m_Driver = DriverTypes.Snowflake AndAlso previousSnowflakeSignature <> SnowflakeConfigSignature() Then
                    m_OneOfTheConnectionPropertiesHasChanged = True
                End If

                Me.ApplyConnProp(Of Boolean)(Me.m_Kafka_EnableSchemaRegistry, ps.Kafka_EnableSchemaRegistry)
                ApplyConnProp(m_Kafka_SchemaRegistryUrl, ps.Kafka_SchemaRegistryUrl)
                ApplyConnProp(m_Kafka_SchemaRegistryUsername, ps.Kafka_SchemaRegistryUsername)
                ApplyConnProp(m_Kafka_SchemaRegistryApiKey, ps.Kafka_SchemaRegistryApiKey)

                ApplyConnProp(m_Kafka_Failover_SchemaRegistryUrl, ps.Kafka_Failover_SchemaRegistryUrl)
                ApplyConnProp(m_Kafka_Failover_SchemaRegistryUsername, ps.Kafka_Failover_SchemaRegistryUsername)
                ApplyConnProp(m_Kafka_Failover_SchemaRegistryApiKey, ps.Kafka_Failover_SchemaRegistryApiKey)
                ApplyConnProp(m_Kafka_SchemaSubjectName, ps.Kafka_SchemaSubjectName)
                ' The output format and Avro schema fields sit between the Kafka registry settings
                ' and the SNMP block and all go through the connection helpers.
                Me.ApplyConnPropEnum(Of ClassOASProperties.KafkaOutputFormats)(Me.m_OutputFormat, ps.OutputFormat)
                ApplyConnProp(m_AvroSchema, ps.AvroSchema)
                ApplyConnProp(m_AvroSchemaMap, ps.AvroSchemaMap)
                Me.ApplyConnProp(Of Boolean)(Me.m_BatchedMessages, ps.BatchedMessages)
                Me.ApplyConnProp(Of Boolean)(Me.m_Kafka_ForceAvroBinary, ps.Kafka_ForceAvroBinary)

                ' The SNMP port and trap port are Integers. The version and both v3 protocols are
                ' enums handled by ApplyConnPropEnum.
                Me.ApplyConnProp(Of Integer)(Me.m_SNMP_Port, ps.SNMP_Port)
                Me.ApplyConnPropEnum(Of ClassOASProperties.SNMPVersions)(Me.m_SNMP_Version, ps.SNMP_Version)
                ApplyConnProp(Me.m_SNMP_ReadCommunity, ps.SNMP_ReadCommunity)
                ApplyConnProp(Me.m_SNMP_WriteCommunity, ps.SNMP_WriteCommunity)
                ApplyConnProp(Me.m_SNMP_V3User, ps.SNMP_V3User)
                Me.ApplyConnPropEnum(Of ClassOASProperties.SNMPAuthProtocols)(Me.m_SNMP_V3AuthProtocol, ps.SNMP_V3AuthProtocol)
                ApplyConnProp(Me.m_SNMP_V3AuthPassword, ps.SNMP_V3AuthPassword)
                Me.ApplyConnPropEnum(Of ClassOASProperties.SNMPPrivProtocols)(Me.m_SNMP_V3PrivProtocol, ps.SNMP_V3PrivProtocol)
                ApplyConnProp(Me.m_SNMP_V3PrivPassword, ps.SNMP_V3PrivPassword)
                ApplyConnProp(Me.m_SNMP_V3ContextName, ps.SNMP_V3ContextName)
                Me.ApplyConnProp(Of Integer)(Me.m_SNMP_MaxOidsPerRequest, ps.SNMP_MaxOidsPerRequest)
                Me.ApplyConnProp(Of Integer)(Me.m_SNMP_MaxRepetitions, ps.SNMP_MaxRepetitions)
                Me.ApplyConnProp(Of Integer)(Me.m_SNMP_Timeout, ps.SNMP_Timeout)
                Me.ApplyConnProp(Of Boolean)(Me.m_SNMP_ReceiveTraps, ps.SNMP_ReceiveTraps)
                Me.ApplyConnProp(Of Integer)(Me.m_SNMP_TrapPort, ps.SNMP_TrapPort)

                ' oBIX settings are applied by a separate method at this point, after SNMP and
                ' before the publish-size and MQTT protocol settings.
                ApplyPropertySet_oBIX(ps)

                Me.ApplyConnProp(Me.m_MaxTagsPerPublish, ps.MaxTagsPerPublish)
                Me.ApplyConnProp(Me.m_MQTTProtcolVersion, ps.MQTTProtcolVersion)

                ' The Azure type is matched without upper-casing, so only 'IoT_x_Hub', 'IoT Hub',
                ' 'Event_x_Hubs' and 'Event Hubs' are recognised exactly. For example, 'iot hub'
                ' keeps the current type.
                If Not String.IsNullOrEmpty(ps.Azure_Type) Then
                    Dim OldVal As ClassOASProperties.AzureTypes = m_Azure_Type
                    Dim newVal As String = ps.Azure_Type

                    Select Case newVal
                        Case "IoT_x_Hub", "IoT Hub" : m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub
                        Case "Event_x_Hubs", "Event Hubs" : m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs
                    End Select

                    If OldVal <> m_Azure_Type Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If

                ' Each enable value is boxed into a one-element Object array and converted with
                ' CType. If the boxed value cannot be converted, CType throws, and the handler at
                ' the end stops the rest of the copy.
                Dim NewEnable(0) As Object
                NewEnable(0) = ps.Enable
                Dim NewEnableIndex As Integer = 0
                'this will prevent when the driverinterface is loaded from configuration file from overwriting the correct property
                m_Enable = CType(NewEnable(NewEnableIndex), Boolean)
                ' The effective enable state follows m_Enable unless enable-by-tag is on and a tag
                ' is set. The same test is repeated after each of the three enable fields is
                ' assigned, so m_EnableToUse matches whatever combination is current at that
                ' point.
                If m_EnableByTag = False OrElse m_EnableTag = "" Then
                    m_EnableToUse = m_Enable
                End If

                Dim NewEnableByTag(0) As Object
                NewEnableByTag(0) = ps.EnableByTag
                Dim NewEnableByTagIndex As Integer = 0
                m_EnableByTag = CType(NewEnableByTag(NewEnableByTagIndex), Boolean)
                If m_EnableByTag = False OrElse m_EnableTag = "" Then
                    m_EnableToUse = m_Enable
                End If

                Dim NewEnableTag(0) As Object
                NewEnableTag(0) = ps.EnableTag
                Dim NewEnableTagIndex As Integer = 0
                ' CType of Nothing to String is Nothing, which VB's '=' treats as equal to an
                ' empty string. A missing enable tag therefore takes the m_Enable path below.
                m_EnableTag = CType(NewEnableTag(NewEnableTagIndex), String)
                If m_EnableByTag = False OrElse m_EnableTag = "" Then
                    m_EnableToUse = m_Enable
                End If

                ' The communication-status settings below only replace the stored values. None of
                ' them raises the connection or publish flag.
                m_GoodQualityWhenDisabled = ps.GoodQualityWhenDisabled

                If m_Comm_Bad <> ps.Comm_Bad Then
                    m_Comm_Bad = ps.Comm_Bad
                End If
                If m_Comm_BadTag <> ps.Comm_BadTag Then
                    m_Comm_BadTag = ps.Comm_BadTag
                End If
                If m_Comm_Good <> ps.Comm_Good Then
                    m_Comm_Good = ps.Comm_Good
                End If
                If m_Comm_GoodTag <> ps.Comm_GoodTag Then
                    m_Comm_GoodTag = ps.Comm_GoodTag
                End If

                If m_Comm_Buffering <> ps.Comm_Buffering Then
                    m_Comm_Buffering = ps.Comm_Buffering
                End If
                If m_Comm_BufferingTag <> ps.Comm_BufferingTag Then
                    m_Comm_BufferingTag = ps.Comm_BufferingTag
                End If

                If m_MonitorFailover <> ps.MonitorFailover Then
                    m_MonitorFailover = ps.MonitorFailover
                End If

                ' Changing the failover state tag resets m_FailoverStateLastWritten to -1, so the
                ' record kept for the previous tag does not carry over to the new one.
                If m_FailoverStateTag <> ps.FailoverStateTag Then
                    m_FailoverStateTag = ps.FailoverStateTag
                    m_FailoverStateLastWritten = -1
                End If

                ' Both force-failover fields are set before UpdateForceFailoverEventTag is called
                ' near the end, which reads them after this point.
                m_ForceFailoverByTag = ps.ForceFailoverByTag
                m_ForceFailoverTag = ps.ForceFailoverTag

                m_Comm_BadCount = ps.Comm_BadCount
                m_Comm_BadCountTag = ps.Comm_BadCountTag
                m_Comm_BadReadCount = ps.Comm_BadReadCount
                m_Comm_BadReadCountTag = ps.Comm_BadReadCountTag
                m_Comm_BadTime = ps.Comm_BadTime
                m_Comm_BadTimeTag = ps.Comm_BadTimeTag
                m_Comm_BadWriteCount = ps.Comm_BadWriteCount
                m_Comm_BadWriteCountTag = ps.Comm_BadWriteCountTag
                m_Comm_GoodCount = ps.Comm_GoodCount
                m_Comm_GoodCountTag = ps.Comm_GoodCountTag
                m_Comm_GoodReadCount = ps.Comm_GoodReadCount
                m_Comm_GoodReadCountTag = ps.Comm_GoodReadCountTag
                m_Comm_GoodTime = ps.Comm_GoodTime
                m_Comm_GoodTimeTag = ps.Comm_GoodTimeTag
                m_Comm_GoodWriteCount = ps.Comm_GoodWriteCount
                m_Comm_GoodWriteCountTag = ps.Comm_GoodWriteCountTag
                ' The count-reset event tag is touched only when the reset flag or its tag
                ' changed. It is registered under 'OPCSystemsClassDriver_Comm_CountResetXXX_' plus
                ' the current name when enabled with a non-empty tag, and removed under that key
                ' otherwise. m_OPCSystemsClassDriver_Comm_CountResetXXX_Added records which of the
                ' two happened.
                Dim OldCommCountReset As Boolean
                Dim OldCommCountResetTag As String
                OldCommCountReset = m_Comm_CountReset
                OldCommCountResetTag = m_Comm_CountResetTag
                m_Comm_CountReset = ps.Comm_CountReset
                m_Comm_CountResetTag = ps.Comm_CountResetTag
                If OldCommCountReset <> m_Comm_CountReset Or OldCommCountResetTag <> m_Comm_CountResetTag Then
                    If m_Comm_CountReset = True And m_Comm_CountResetTag <> "" Then
                        OASEventTags.AddEventTag("OPCSystemsClassDriver_Comm_CountResetXXX_" & m_Name, m_Comm_CountResetTag)
                        m_OPCSystemsClassDriver_Comm_CountResetXXX_Added = True
                    Else
                        OASEventTags.RemoveEventTag("OPCSystemsClassDriver_Comm_CountResetXXX_" & m_Name)
                        m_OPCSystemsClassDriver_Comm_CountResetXXX_Added = False
                    End If
                End If

                ' When either good-time or bad-time tracking has a tag, UpdateQualityTime is
                ' registered once per instance in the shared OASTags.hashTableOfQualityTimeUpdates
                ' under 'Driver_Comm_Time_' plus the name. The SyncLock guards the check-then-add,
                ' and an existing key is overwritten instead of being added twice, which would
                ' make Add throw. m_QualityTrackTime stops re-registration on later calls; nothing
                ' here removes the entry.
                If (m_Comm_BadTime = True And m_Comm_BadTimeTag <> "") Or (m_Comm_GoodTime = True And m_Comm_GoodTimeTag <> "") Then
                    If m_QualityTrackTime = False Then
                        SyncLock OASTags.hashTableOfQualityTimeUpdates
                            If OASTags.hashTableOfQualityTimeUpdates.ContainsKey("Driver_Comm_Time_" & m_Name) Then
                                OASTags.hashTableOfQualityTimeUpdates.Item("Driver_Comm_Time_" & m_Name) = New ModuleCommon.DelegateCentralTimeUpdate(AddressOf UpdateQualityTime)
                            Else
                                OASTags.hashTableOfQualityTimeUpdates.Add("Driver_Comm_Time_" & m_Name, New ModuleCommon.DelegateCentralTimeUpdate(AddressOf UpdateQualityTime))
                            End If
                        End SyncLock
                        m_QualityTrackTime = True
                    End If
                End If

                ApplyConnProp(Me.m_Host, ps.Host)
                ApplyConnProp(Me.m_Failover_Host, ps.Failover_Host)
                Me.ApplyConnProp(Of Boolean)(Me.m_AddTagsAutomatically, ps.AddTagsAutomatically)
                ' SparkplugB filter lists are replaced only when supplied. A missing list keeps
                ' the current filters rather than clearing them.
                If ps.SpBFilterGroups IsNot Nothing Then m_SpBFilterGroups = ps.SpBFilterGroups
                If ps.SpBFilterEdgeNodes IsNot Nothing Then m_SpBFilterEdgeNodes = ps.SpBFilterEdgeNodes
                If ps.SpBFilterDevices IsNot Nothing Then m_SpBFilterDevices = ps.SpBFilterDevices
                ApplyConnProp(Me.m_Publish_SpB_Group_ID_Filter, ps.Publish_SpB_Group_ID_Filter)
                ApplyConnProp(Me.m_Publish_SpB_Edge_Node_ID_Filter, ps.Publish_SpB_Edge_Node_ID_Filter)
                Me.ApplySpBPubProp(Me.m_Publish_SpB_Device_ID_Filter, ps.Publish_SpB_Device_ID_Filter)
                ' The SparkplugB host mode comes from the legacy property of the set and goes
                ' through ApplyConnPropEnum.
                Me.ApplyConnPropEnum(Of ClassOASProperties.SpBSCADAHostModes)(Me.m_SpBSCADAHostMode, ps.SpBSCADAHostMode_Legacy)
                ApplyConnProp(Me.m_SpBSCADAHostID, ps.SpBSCADAHostID)
                ' The SparkplugB version accepts several spellings. For example, 'v2.2', 'V2_2',
                ' 'V22' and 'v2' all select V2_2. Unrecognised text keeps the current version.
                If Not String.IsNullOrEmpty(ps.SpBVersion) Then
                    Dim OldVal As ClassOASProperties.SpBVersions = m_SpBVersion
                    Dim newVal As String = ps.SpBVersion.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "V22", "V2.2", "V2_2", "V2"
                            m_SpBVersion = ClassOASProperties.SpBVersions.V2_2
                        Case "V30", "V3.0", "V3_0", "V3"
                            m_SpBVersion = ClassOASProperties.SpBVersions.V3_0
                    End Select
                    If OldVal <> m_SpBVersion Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                Me.ApplyPubProp(Me.m_Publish_Payload_Name, ps.Publish_Payload_Name)
                Me.ApplyPubProp(Me.m_Publish_Include_Payload_Timestamp, ps.Publish_Include_Payload_Timestamp)
                Me.ApplyPubProp(Me.m_Publish_Payload_Timestamp_Id, ps.Publish_Payload_Timestamp_Id)
                ' The payload timestamp type uses the same spellings as the data timestamp type
                ' but is stored in its own field, and a change flags the publish settings.
                If Not String.IsNullOrEmpty(ps.Publish_Payload_Timestamp_Type) Then
                    Dim OldVal As ClassOASProperties.TimestampTypes = m_Publish_Payload_Timestamp_Type
                    Dim newVal As String = ps.Publish_Payload_Timestamp_Type.ToUpper
                    newVal = newVal.ToUpper
                    Select Case newVal
                        Case "CUSTOM" : m_Publish_Payload_Timestamp_Type = ClassOASProperties.TimestampTypes.Custom
                        Case "ISO 8601", "ISO_X_8601", "ISO_8601" : m_Publish_Payload_Timestamp_Type = ClassOASProperties.TimestampTypes.ISO_x_8601
                        Case "TICKS" : m_Publish_Payload_Timestamp_Type = ClassOASProperties.TimestampTypes.Ticks
                        Case "UNIX" : m_Publish_Payload_Timestamp_Type = ClassOASProperties.TimestampTypes.Unix
                        Case "UNIX MS", "UNIX_X_MS", "UNIX_MS" : m_Publish_Payload_Timestamp_Type = ClassOASProperties.TimestampTypes.Unix_x_ms
                    End Select
                    If OldVal <> m_Publish_Payload_Timestamp_Type Then
                        m_OneOfPublishPropertiesHasChanged = True
                    End If
                End If
                Me.ApplyPubProp(Me.m_Publish_Payload_Timestamp_Format, ps.Publish_Payload_Timestamp_Format)
                Me.ApplyPubProp(Me.m_Publish_Include_Payload_Id, ps.Publish_Include_Payload_Id)
                Me.ApplyPubProp(Me.m_Publish_Payload_Id_Name, ps.Publish_Payload_Id_Name)
                Me.ApplyPubProp(Me.m_Publish_Payload_Id, ps.Publish_Payload_Id)
                Me.ApplyPubProp(Me.m_Publish_Values_Id, ps.Publish_Values_Id)
                ' The reorder timeout is assigned directly. The SparkplugB mode comes from the
                ' legacy property through ApplyConnPropEnum.
                Me.m_SpBReorderTimeout = ps.SpBReorderTimeout
                Me.ApplyConnPropEnum(Of ClassOASProperties.SpBModes)(Me.m_SpBMode, ps.SpBMode_Legacy)
                Me.ApplyPubProp(Me.m_Publish_On_Startup, ps.Publish_On_Startup)
                Me.ApplyConnProp(Of Boolean)(Me.m_EnableMultipleWrite, ps.EnableMultipleWrite)
                ' The schema type is matched case-sensitively, so only 'None' and 'Avro' are
                ' recognised. Other text keeps the current type.
                If Not String.IsNullOrEmpty(ps.Schema_Type) Then
                    Dim OldVal As ClassOASProperties.SchemaTypes = m_Schema_Type
                    Dim newVal As String = ps.Schema_Type
                    Select Case newVal
                        Case "None" : m_Schema_Type = ClassOASProperties.SchemaTypes.None
                        Case "Avro" : m_Schema_Type = ClassOASProperties.SchemaTypes.Avro
                    End Select
                    If OldVal <> m_Schema_Type Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ApplyConnProp(Me.m_AzureEventHubHost, ps.AzureEventHubHost)
                ApplyConnProp(Me.m_AzureTenantId, ps.AzureTenantId)
                ApplyConnProp(Me.m_AzureClientId, ps.AzureClientId)
                ApplyConnProp(Me.m_AzureClientSecret, ps.AzureClientSecret)
                ApplyConnProp(Me.m_AzureSchemaGroup, ps.AzureSchemaGroup)
                ApplyConnProp(Me.m_AzureSchemaGUID, ps.AzureSchemaGUID)

                ' The database settings are snapshotted, then copied directly, then compared in
                ' one expression. Any difference marks a connection change, and a provider change
                ' also sets m_ResetTags.
                Dim OldDBProvider As ClassOASProperties.DriverDBProviderTypes = m_DBProvider
                Dim OldDBServerName As String = m_DBServerName
                Dim OldUseTagValueForDBServerName As Boolean = m_UseTagValueForDBServerName
                Dim OldTagForDBServerName As String = m_TagForDBServerName
                Dim OldDBEnableSSL As Boolean = m_DBEnableSSL
                Dim OldDBSSLCertificate As String = m_DBSSLCertificate
                Dim OldDBSSLKey As String = m_DBSSLKey
                Dim OldMySQLSSLMode As ClassOASProperties.MySQLSSLModes = m_MySQLSSLMode
                Dim OldCassandraPort As Integer = m_CassandraPort
                Dim OldPostgreSQLPort As Integer = m_PostgreSQLPort
                Dim OldSQLServerPort As Integer = m_SQLServerPort
                Dim OldOraclePort As Integer = m_OraclePort
                Dim OldmySQLPort As Integer = m_mySQLPort
                Dim OldMariaDBPort As Integer = m_MariaDBPort
                Dim OldOracleUseTNSNamesFile As Boolean = m_OracleUseTNSNamesFile
                Dim OldOracleTNSNamesFolder As String = m_OracleTNSNamesFolder
                Dim OldDatabaseName As String = m_DatabaseName
                Dim OldUseTagValueForDatabaseName As Boolean = m_UseTagValueForDatabaseName
                Dim OldTagForDatabaseName As String = m_TagForDatabaseName
                Dim OldUseWinNTAuthentication As Boolean = m_UseWinNTAuthentication
                Dim OldDBUserName As String = m_DBUserName
                Dim OldDBPassword As String = m_DBPassword
                Dim OldTrustServerCertificate As Boolean = m_TrustServerCertificate
                Dim OldDBConnectTimeout As Integer = m_DBConnectTimeout
                Dim OldDBReconnectTime As Integer = m_DBReconnectTime
                Dim OldDBTimeout As Integer = m_DBTimeout
                '******************************************************************

                If Not String.IsNullOrEmpty(ps.DBProvider) Then
                    ' Provider names are matched exactly as given, with no upper-casing. SQL
                    ' Server, SQL Server MDSE and MS Access each accept several spellings. For
                    ' example, 'sqlite' matches nothing and keeps the current provider.
                    Select Case ps.DBProvider
                        Case "SQL Server", "SQL_x_Server"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.SQL_x_Server
                        Case "Oracle"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.Oracle
                        Case "mySQL"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.mySQL
                        Case "Cassandra"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.Cassandra
                        Case "PostgreSQL"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.PostgreSQL
                        Case "MariaDB"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.MariaDB
                        Case "SQLite"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.SQLite
                        Case "MongoDB"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.MongoDB
                        Case "InfluxDB"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.InfluxDB
                        Case "Firebase"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.Firebase
                        Case "SQL Server MDSE", "SQL_x_Server_x_MDSE", "SQLServerDesktop_MDSE"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE
                        Case "MS Access", "MS_x_Access", "MSAccess"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.MS_x_Access
                        Case "ODBC"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.ODBC
                        Case "Redshift"
                            m_DBProvider = ClassOASProperties.DriverDBProviderTypes.Redshift
                    End Select
                End If
                m_DBServerName = ps.DBServerName
                m_UseTagValueForDBServerName = ps.UseTagValueForDBServerName
                m_TagForDBServerName = ps.TagForDBServerName
                m_DBEnableSSL = ps.DBEnableSSL
                m_DBSSLCertificate = ps.DBSSLCertificate
                m_DBSSLKey = ps.DBSSLKey
                ' The MySQL SSL mode is also matched case-sensitively: 'None', 'Preferred' or
                ' 'Required'.
                If Not String.IsNullOrEmpty(ps.MySQLSSLMode) Then
                    Select Case ps.MySQLSSLMode
                        Case "None"
                            m_MySQLSSLMode = ClassOASProperties.MySQLSSLModes.None
                        Case "Preferred"
                            m_MySQLSSLMode = ClassOASProperties.MySQLSSLModes.Preferred
                        Case "Required"
                            m_MySQLSSLMode = ClassOASProperties.MySQLSSLModes.Required
                    End Select
                End If
                m_CassandraPort = ps.CassandraPort
                m_PostgreSQLPort = ps.PostgreSQLPort
                m_SQLServerPort = ps.SQLServerPort
                m_OraclePort = ps.OraclePort
                m_mySQLPort = ps.mySQLPort
                m_MariaDBPort = ps.MariaDBPort
                m_OracleUseTNSNamesFile = ps.OracleUseTNSNamesFile
                m_OracleTNSNamesFolder = ps.OracleTNSNamesFolder
                m_DatabaseName = ps.DatabaseName
                m_UseTagValueForDatabaseName = ps.UseTagValueForDatabaseName
                m_TagForDatabaseName = ps.TagForDatabaseName
                m_UseWinNTAuthentication = ps.UseWinNTAuthentication
                m_DBUserName = ps.DBUserName
                m_DBPassword = ps.DBPassword
                m_TrustServerCertificate = ps.TrustServerCertificate
                m_DBConnectTimeout = ps.DBConnectTimeout
                m_DBReconnectTime = ps.DBReconnectTime
                m_DBTimeout = ps.DBTimeout
                ' The MongoDB, InfluxDB, cloud and Redshift fields after the snapshot go through
                ' the helpers and are not part of the database comparison below.
                Me.ApplyConnProp(Of Integer)(Me.m_MongoDBPort, ps.MongoDBPort)
                Me.ApplyConnProp(Of Integer)(Me.m_InfluxDBPort, ps.InfluxDBPort)
                Me.ApplyConnPropEnum(Of ClassOASProperties.VersionTypes)(Me.m_InfluxDBVersion, ps.InfluxDBVersion)
                ApplyConnProp(Me.m_InfluxDBUrl, ps.InfluxDBUrl)
                ApplyConnProp(Me.m_InfluxDBBucket, ps.InfluxDBBucket)
                ApplyConnProp(Me.m_InfluxDBOrg, ps.InfluxDBOrg)
                ApplyConnProp(Me.m_InfluxDBToken, ps.InfluxDBToken)
                ApplyConnProp(Me.m_Url, ps.Url)
                ApplyConnProp(Me.m_SecretKey, ps.SecretKey)
                ApplyConnPropText(Me.m_AmazonRegion, ps.AmazonRegion)
                ApplyConnProp(Me.m_Cluster, ps.Cluster)
                ApplyConnProp(Me.m_AccessKey, ps.AccessKey)
                Me.ApplyConnProp(Of Integer)(Me.m_RedshiftPort, ps.RedshiftPort)
                Me.ApplyConnProp(Of Boolean)(Me.m_DisableWritingNullValues, ps.DisableWritingNullValues)
                ' AllowWrites is assigned directly and is not part of the database comparison.
                Me.m_AllowWrites = ps.AllowWrites

                '   this will detect if the DataProvider or ConnStr has changed, then redo connection with the DB
                If m_DBProvider <> OldDBProvider OrElse m_DBServerName <> OldDBServerName OrElse m_UseTagValueForDBServerName <> OldUseTagValueForDBServerName OrElse
                    m_TagForDBServerName <> OldTagForDBServerName OrElse m_DBEnableSSL <> OldDBEnableSSL OrElse m_DBSSLCertificate <> OldDBSSLCertificate OrElse
                    m_DBSSLKey <> OldDBSSLKey OrElse m_MySQLSSLMode <> OldMySQLSSLMode OrElse
                    m_CassandraPort <> OldCassandraPort OrElse m_PostgreSQLPort <> OldPostgreSQLPort OrElse m_SQLServerPort <> OldSQLServerPort OrElse
                    m_OraclePort <> OldOraclePort OrElse m_mySQLPort <> OldmySQLPort OrElse m_MariaDBPort <> OldMariaDBPort OrElse
                    m_OracleUseTNSNamesFile <> OldOracleUseTNSNamesFile OrElse m_OracleTNSNamesFolder <> OldOracleTNSNamesFolder OrElse m_DatabaseName <> OldDatabaseName OrElse
                    m_UseTagValueForDatabaseName <> OldUseTagValueForDatabaseName OrElse m_TagForDatabaseName <> OldTagForDatabaseName OrElse m_UseWinNTAuthentication <> OldUseWinNTAuthentication OrElse
                    m_DBUserName <> OldDBUserName OrElse m_DBPassword <> OldDBPassword OrElse m_TrustServerCertificate <> OldTrustServerCertificate OrElse
                    m_DBConnectTimeout <> OldDBConnectTimeout OrElse m_DBReconnectTime <> OldDBReconnectTime OrElse m_DBTimeout <> OldDBTimeout Then
                    m_OneOfTheConnectionPropertiesHasChanged = True
                End If
                ' Only a provider change, not a change of server or credentials, sets m_ResetTags.
                ' Switching from SQL Server to PostgreSQL sets both flags, while changing only the
                ' server name sets just the connection flag.
                If m_DBProvider <> OldDBProvider Then
                    m_ResetTags = True
                End If

                Me.ApplyConnProp(Me.m_RetainMessages, ps.RetainMessages)
                Me.ApplyConnProp(Me.m_OPCUADisableEndpointValidation, ps.OPCUADisableEndpointValidation)
                Me.ApplyConnProp(Me.m_SessionExpiryInterval, ps.SessionExpiryInterval)

                ' The authentication text is upper-cased once. ANONYMOUS, USERNAME and CERTIFICATE
                ' are recognised; other text keeps the current type.
                If Not String.IsNullOrEmpty(ps.OPCUAAuthenticationType) Then
                    Dim newVal As String = ps.OPCUAAuthenticationType.ToUpper
                    Dim OldVal As ClassOASProperties.OPCUAAuthenticationTypes = m_OPCUAAuthenticationType
                    Select Case newVal
                        Case "ANONYMOUS"
                            m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
                        Case "USERNAME"
                            m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
                        Case "CERTIFICATE"
                            m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Certificate
                    End Select
                    If OldVal <> m_OPCUAAuthenticationType Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ' The PFX path and password for the primary OPC UA connection go through
                ' ApplyConnPropText like the server and endpoint.
                ApplyConnPropText(m_OPCUAPFXCertificateFilePath, ps.OPCUAPFXCertificateFilePath)
                ApplyConnPropText(m_OPCUAPFXCertificatePassword, ps.OPCUAPFXCertificatePassword)

                ' The failover OPC UA authentication type is parsed the same way and has its own
                ' change check.
                If Not String.IsNullOrEmpty(ps.Failover_OPCUAAuthenticationType) Then
                    Dim newVal As String = ps.Failover_OPCUAAuthenticationType.ToUpper
                    Dim OldVal As ClassOASProperties.OPCUAAuthenticationTypes = m_Failover_OPCUAAuthenticationType
                    Select Case newVal
                        Case "ANONYMOUS"
                            m_Failover_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
                        Case "USERNAME"
                            m_Failover_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
                        Case "CERTIFICATE"
                            m_Failover_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Certificate
                    End Select
                    If OldVal <> m_Failover_OPCUAAuthenticationType Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
                ApplyConnPropText(m_Failover_OPCUAPFXCertificateFilePath, ps.Failover_OPCUAPFXCertificateFilePath)
                ApplyConnPropText(m_Failover_OPCUAPFXCertificatePassword, ps.Failover_OPCUAPFXCertificatePassword)

                ' Certificate and endpoint fields, for both primary and failover, are applied only
                ' for the AWS IoT Gateway, MQTT and SparkplugB drivers, judged by the driver
                ' parsed at the start of this call. For other drivers these fields keep their
                ' earlier values.
                If m_Driver = DriverTypes.AWSIoTGateway OrElse m_Driver = DriverTypes.MQTT OrElse m_Driver = DriverTypes.SparkplugB Then
                    Me.ApplyConnProp(Me.m_CreateCertificate, ps.CreateCertificate)
                    ApplyConnProp(Me.m_CertificateFilePath, ps.CertificateFilePath)
                    ApplyConnProp(Me.m_PrivateKeyFilePath, ps.PrivateKeyFilePath)
                    ApplyConnProp(Me.m_PFXCertificateFilePath, ps.PFXCertificateFilePath)
                    ApplyConnProp(Me.m_PFXCertificatePassword, ps.PFXCertificatePassword)
                    ApplyConnProp(Me.m_IoTEndPoint, ps.IoTEndPoint)
                    Me.ApplyConnProp(Of Integer)(Me.m_AWSBrokerPort, ps.AWSBrokerPort)
                    ApplyConnProp(Me.m_ServerCertificateFilePath, ps.ServerCertificateFilePath)
                    ApplyConnProp(Me.m_ServerPFXCertificateFilePath, ps.ServerPFXCertificateFilePath)
                    ApplyConnProp(Me.m_ServerPFXCertificatePassword, ps.ServerPFXCertificatePassword)

                    Me.ApplyConnProp(Me.m_Failover_CreateCertificate, ps.Failover_CreateCertificate)
                    ApplyConnProp(Me.m_Failover_CertificateFilePath, ps.Failover_CertificateFilePath)
                    ApplyConnProp(Me.m_Failover_PrivateKeyFilePath, ps.Failover_PrivateKeyFilePath)
                    ApplyConnProp(Me.m_Failover_PFXCertificateFilePath, ps.Failover_PFXCertificateFilePath)
                    ApplyConnProp(Me.m_Failover_PFXCertificatePassword, ps.Failover_PFXCertificatePassword)
                    ApplyConnProp(Me.m_Failover_IoTEndPoint, ps.Failover_IoTEndPoint)
                    Me.ApplyConnProp(Of Integer)(Me.m_Failover_AWSBrokerPort, ps.Failover_AWSBrokerPort)
                    ApplyConnProp(Me.m_Failover_ServerCertificateFilePath, ps.Failover_ServerCertificateFilePath)
                    ApplyConnProp(Me.m_Failover_ServerPFXCertificateFilePath, ps.Failover_ServerPFXCertificateFilePath)
                    ApplyConnProp(Me.m_Failover_ServerPFXCertificatePassword, ps.Failover_ServerPFXCertificatePassword)
                End If

                Me.ApplyConnProp(Of Boolean)(Me.m_OfflineOnError, ps.OfflineOnError)

                ' The include-tags-for-period flag and its time go through ApplyPubProp with
                ' explicit Boolean and Double types.
                Me.ApplyPubProp(Of Boolean)(Me.m_Include_Tags_For_Period, ps.Include_Tags_For_Period)
                Me.ApplyPubProp(Of Double)(Me.m_Include_Tags_Time, ps.Include_Tags_Time)

                Me.ApplyConnProp(Me.m_LastInFirstOut, ps.LastInFirstOut)
                Me.ApplyConnProp(Me.m_DisableNagle, ps.DisableNagle)

                ' The legacy override type accepts a spaced form and an _X_ form for each value
                ' after upper-casing. NONE is recognised as well, and other text keeps the current
                ' type. A change flags the publish settings, not the connection.
                If Not String.IsNullOrEmpty(ps.Override_Value_When_Bad_Type_Legacy) Then
                    Dim newVal As String = ps.Override_Value_When_Bad_Type_Legacy.ToUpper
                    Dim OldVal As ClassOASProperties.OverrideValueTypes = m_Override_Value_When_Bad_Type
                    Select Case newVal
                        Case "DO NOT SEND", "DO_X_NOT_X_SEND" : m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Do_x_Not_x_Send
                        Case "HOLD LAST VALUE", "HOLD_X_LAST_X_VALUE" : m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Last_x_Value
                        Case "NONE" : m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.None
                        Case "SET TO VALUE", "SET_X_TO_X_VALUE" : m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Set_x_To_x_Value
                        Case "HOLD THEN SET", "HOLD_X_THEN_X_SET" : m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Then_x_Set
                    End Select
                    If OldVal <> m_Override_Value_When_Bad_Type Then
                        m_OneOfPublishPropertiesHasChanged = True
                    End If
                End If

                Me.ApplyPubProp(Of Double)(Me.m_Value_When_Bad, ps.Value_When_Bad)
                Me.ApplyPubProp(Of Double)(Me.m_Override_Value_Hold_Time, ps.Override_Value_Hold_Time)

                ApplyConnProp(Me.m_SpBSubscribe, ps.SpBSubscribe)
                ' The excluded-metrics list is replaced only when supplied.
                If ps.SpBExcludeMetrics IsNot Nothing Then m_SpBExcludeMetrics = ps.SpBExcludeMetrics

                Me.ApplyPubProp(Me.m_Publish_Include_Payload_Timestamp_In_Each_Value, ps.Publish_Include_Payload_Timestamp_In_Each_Value)
                m_Publish_Include_Topic_Id = ps.Publish_Include_Topic_Id
                ' Event-tag keys in this method include m_Name. A rename therefore raises the
                ' module-wide RemoveEventTagsOfUnusedClassDrivers flag.
                If AccessTagOnlyOldName <> m_Name Then ModuleCommon.RemoveEventTagsOfUnusedClassDrivers = True
                If AccessTagOnlyOldEnable <> m_Enable OrElse AccessTagOnlyOldEnableByTag <> m_EnableByTag OrElse AccessTagOnlyOldEnableTag <> m_EnableTag Then
                    If m_EnableByTag = False OrElse m_EnableTag = "" Then
                        m_EnableToUse = m_Enable
                    End If
                End If
                ' When enable-by-tag or its tag changed, the event tag keyed
                ' 'OPCSystemsClassDriver_EnableByTagXXXXXXX_' plus the name is registered or
                ' removed. Registering forces m_EnableToUse to False, so the interface starts
                ' disabled until something else sets it, while removing restores m_Enable.
                If AccessTagOnlyOldEnableByTag <> m_EnableByTag Or AccessTagOnlyOldEnableTag <> m_EnableTag Then
                    If m_EnableByTag = True And m_EnableTag <> "" Then
                        OASEventTags.AddEventTag("OPCSystemsClassDriver_EnableByTagXXXXXXX_" & m_Name, m_EnableTag)
                        m_EnableToUse = False
                        m_OPCSystemsClassDriver_EnableByTagXXXXXXX_Added = True
                    Else
                        OASEventTags.RemoveEventTag("OPCSystemsClassDriver_EnableByTagXXXXXXX_" & m_Name)
                        m_EnableToUse = m_Enable
                        m_OPCSystemsClassDriver_EnableByTagXXXXXXX_Added = False
                    End If
                End If
                ' Called only after the force-failover fields above hold their new values.
                UpdateForceFailoverEventTag()

                ' A changed effective enable state counts as a connection change. For example,
                ' turning Enable off, or switching on enable-by-tag with a tag (which forces
                ' False), flips m_EnableToUse and raises the flag.
                If AccessTagOnlyOldEnableToUse <> m_EnableToUse Then m_OneOfTheConnectionPropertiesHasChanged = True

                If OldDriverInterfaceDriver <> m_Driver OrElse (m_Driver = DriverTypes.UDI AndAlso OldUDIType <> m_UDIType) Then m_OneOfTheConnectionPropertiesHasChanged = True
                ' The Azure IoT helper is created lazily for an enabled AzureIoT driver and given
                ' the whole set on every call. Otherwise it is shut down if the driver was
                ' AzureIoT before this call, which covers both a switch to another driver and a
                ' disabled AzureIoT interface. The object itself is kept for later reuse.
                If m_Driver = DriverTypes.AzureIoT And m_EnableToUse = True Then
                    If m_AzureIoT_45 Is Nothing Then m_AzureIoT_45 = New ClassAzureIoT_45(m_Name)
                    m_AzureIoT_45.SetProperties(ps)
                Else
                    If OldDriverInterfaceDriver = DriverTypes.AzureIoT AndAlso m_AzureIoT_45 IsNot Nothing Then
                        m_AzureIoT_45.Shutdown()
                    End If
                End If

                ' The clash needs all of these at once: the payload timestamp included and
                ' repeated in each value, the data timestamp included, and both ids equal.
                ' m_SystemError06 latches, so the error is logged once while the clash persists
                ' and OK is logged once when it clears.
                If Me.m_Publish_Include_Payload_Timestamp AndAlso m_Publish_Include_Payload_Timestamp_In_Each_Value AndAlso
                        Me.m_Publish_Include_Timestamp AndAlso m_Publish_Timestamp_Id = Me.m_Publish_Payload_Timestamp_Id AndAlso
                            Not KafkaDefaultWithRegistry() Then 'Not for Kafka Avro based compatibility with Confluent
                    If m_SystemError06 = False Then
                        m_SystemError06 = True
                        OASLogs.LogSystemError(0, True, "DriverInterface", m_Name, "System - 006", 6, "ClassDriverInterfaceRuntime: ApplyPropertySet: Payload Timestamp and Data Timestamp Ids cannot be the same.", False, False, "")
                    End If
                ElseIf m_SystemError06 = True Then
                    m_SystemError06 = False
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "System - 006", 6, "ClassDriverInterfaceRuntime: ApplyPropertySet: OK", False, False, "")
                End If

                ' A successful pass after an earlier failure logs OK for System - 002 and posts
                ' the same alarm key with False where the failure path passes True, then clears
                ' the latch.
                If Me.m_SystemError02 = True Then
                    Me.m_SystemError02 = False
                    OASLogs.LogSystemError(0, False, "DriverInterface", Me.m_Name, "System - 002", 2, "ClassDriverInterfaceRuntime: ApplyPropertySet: Main OK", False, False, "")
                    OASAlarms.PostAlarm("Modbus" & "-" & Me.m_Name & "-Config-002", "OPC", "Communications", 0, Me.m_Name & " Modbus ApplyPropertySet: OK", False, 0)
                End If
            Catch ex As Exception
                ' An exception aborts the remaining assignments. Fields before the failing step
                ' hold new values, later ones keep their old values, and flags already raised stay
                ' raised. The plain error log is written on every failure when enabled, but the
                ' system error and alarm only on the first, until a successful call clears
                ' m_SystemError02.
                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassDriverInterfaceRuntime: ApplyPropertySet: " & ex.Message)
                If Not m_SystemError02 Then
                    OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "System - 002", 2, "ClassDriverInterfaceRuntime: ApplyPropertySet: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    OASAlarms.PostAlarm("Modbus" & "-" & Me.m_Name & "-Config-002", "OPC", "Communications", 0, Me.m_Name & " Modbus ApplyPropertySet: Main Exception: " & ex.Message, True, 0)
                    m_SystemError02 = True
                End If
            End Try
        End If
    End Sub

End Class
